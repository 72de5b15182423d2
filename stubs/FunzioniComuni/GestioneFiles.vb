' Stand-in for the maker's helper library (FunzioniComuni), which cannot be had: file and folder
' helpers, written from their callers.
Public Class GestioneFiles

    Public ReadOnly Property File As New FunzioniFile
    Public ReadOnly Property Directory As New FunzioniDirectory

    Public Class FunzioniFile

        Public Function TestaEsistenza(ByVal NomeFile As String) As Boolean
            Return IO.File.Exists(NomeFile)
        End Function

        ''' <summary>
        ''' Deletes the file when it exists; a missing file is not an error.
        ''' </summary>
        Public Sub Delete(ByVal NomeFile As String)
            If IO.File.Exists(NomeFile) Then IO.File.Delete(NomeFile)
        End Sub

        ''' <summary>
        ''' Gives the file's last-write and last-access times its creation time, so that its dates
        ''' do not show when it was last written.
        ''' </summary>
        Public Sub ChangeFileDates(ByVal NomeFile As String)
            Dim Creazione As Date = IO.File.GetCreationTime(NomeFile)
            IO.File.SetLastWriteTime(NomeFile, Creazione)
            IO.File.SetLastAccessTime(NomeFile, Creazione)
        End Sub

    End Class

    Public Class FunzioniDirectory

        ''' <summary>
        ''' Creates the folder and any missing parent; an existing folder is left as it is.
        ''' </summary>
        Public Sub Create(ByVal Percorso As String)
            IO.Directory.CreateDirectory(Percorso)
        End Sub

    End Class

End Class
