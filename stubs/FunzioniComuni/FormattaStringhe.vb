' Stand-in for the maker's helper library (FunzioniComuni), which cannot be had: string helpers,
' written from their callers.
Public Class FormattaStringhe

    ''' <summary>
    ''' The last Lunghezza characters of Testo, or the whole text when it is shorter.
    ''' </summary>
    Public Function Stringa_Destra(ByVal Testo As String, ByVal Lunghezza As Integer) As String
        If Testo Is Nothing Then Return String.Empty
        If Testo.Length <= Lunghezza Then Return Testo
        Return Testo.Substring(Testo.Length - Lunghezza)
    End Function

    ''' <summary>
    ''' Prepares a text for a stored-procedure parameter: Nothing becomes an empty string and the
    ''' surrounding blanks are removed. The value travels as a parameter, so nothing is escaped.
    ''' </summary>
    Public Function Stringa_to_SQL(ByVal Testo As String) As String
        If Testo Is Nothing Then Return String.Empty
        Return Testo.Trim
    End Function

End Class
