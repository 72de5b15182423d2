' The library's start: opens the working folder given on the command line, checks the licence and,
' unless the program is disabled, lists the months and what is on file.
Imports Configurazioni

Module Program

    Function Main(ByVal Argomenti() As String) As Integer
        Dim cs As New ConfigurazioniSoftware(If(Argomenti.Length > 0, Argomenti(0), Nothing))
        Dim GestioneLicenza As New Licenza With {.ConfigurazioniSoftware = cs}
        GestioneLicenza.ControllaLicenza()

        With cs.CurrentUser.Trial
            Console.WriteLine("Licence: " & .Validita.ToString & ", days left: " & .GiorniUtilizzoResiduo)
            If .Validita = ControlloTrialResult.Disabled Then Return 1
        End With

        For Each Mese In New GlobalCollections With {.ConfigurazioniSoftware = cs}.LoadMesi
            Console.WriteLine("Month " & Mese.ID & ": " & Mese.Descrizione)
        Next
        For Each Dipendente In New Dipendenti With {.ConfigurazioniSoftware = cs}.Load("Cognome, Nome")
            Console.WriteLine("Employee " & Dipendente.Codice & ": " & Dipendente.Cognome & " " & Dipendente.Nome)
        Next
        For Each Commessa In New Commesse With {.ConfigurazioniSoftware = cs}.Load()
            Console.WriteLine("Job " & Commessa.Codice & ": " & Commessa.Descrizione)
        Next
        Return 0
    End Function

End Module
