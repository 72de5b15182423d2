' Stand-in for the maker's helper library (FunzioniComuni), which cannot be had: date helpers,
' written from their callers.
Public Class FormattaDate

    ''' <summary>
    ''' Text of a date for a stored-procedure parameter, in the ISO form that SQL Server reads
    ''' whatever its language. An unset date (Nothing, that is Date.MinValue) gives Nothing, which
    ''' GestioneDati sends as NULL.
    ''' </summary>
    Public Function Converti_to_SQL_SP(ByVal Data As Date) As String
        If Data = Date.MinValue Then Return Nothing
        Return Data.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
