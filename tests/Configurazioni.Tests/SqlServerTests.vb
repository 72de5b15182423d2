' Runs the data-access code against a SQL Server on a local port opened by StandIn. Each test
' points the configuration's connection options at that port and calls the program's save and load
' methods. It then checks the results through those same methods, or by calling a stored procedure
' directly. The employee test saves the current user first, so its company record exists before
' any employee is written.
Imports System.Data.SqlClient
Imports Xunit

Public Class SqlServerTests

    Private Shared Function ConfigurazioneSql(Server As StandIn) As ConfigurazioniSoftware
        Dim cs = NuovaConfigurazione()
        cs.CurrentOptions.ConnessioneTipo = ConnectionTypeClass.SqlServer
        ' Encryption is turned off for this local server, and a company name is set so User.Save
        ' has something to store.
        cs.CurrentOptions.ConnessioneString = "Data Source=127.0.0.1," & Server.Porta & ";User ID=sa;Password=standin;Encrypt=false"
        cs.CurrentUser.RagioneSociale = "Rossi S.r.l."
        Return cs
    End Function

    ''' <summary>
    ''' Counts the rows the stored procedure returns for code SEDE and master type AS, which shows
    ''' how many such records the saves left behind.
    ''' </summary>
    Private Shared Function ContaSedi(cs As ConfigurazioniSoftware) As Integer
        Using Connessione As New SqlConnection(cs.CurrentOptions.ConnessioneString)
            Connessione.Open()
            Dim Comando As New SqlCommand("usp_aCompagnie_SelectByCodice", Connessione) With {.CommandType = CommandType.StoredProcedure}
            Comando.Parameters.AddWithValue("@Codice", "SEDE")
            Comando.Parameters.AddWithValue("@TipoMaster", "AS")
            Dim Sedi As Integer = 0
            Using Righe = Comando.ExecuteReader()
                Do While Righe.Read
                    Sedi += 1
                Loop
            End Using
            Return Sedi
        End Using
    End Function

    <Fact>
    Public Sub User_Save_InserisceLaSedeUnaVolta()
        Using Server As New StandIn("SqlServerStandIn")
            Dim cs = ConfigurazioneSql(Server)
            Assert.Equal("OK", cs.CurrentUser.Save(cs.CurrentUser))
            ' A second save of the same user must not add another record, so the count stays 1.
            Assert.Equal("OK", cs.CurrentUser.Save(cs.CurrentUser))
            Assert.Equal(1, ContaSedi(cs))
        End Using
    End Sub

    <Fact>
    Public Sub Dipendenti_SaveOne_InserisceAggiornaRilegge()
        Using Server As New StandIn("SqlServerStandIn")
            Dim cs = ConfigurazioneSql(Server)
            cs.CurrentUser.Save(cs.CurrentUser)
            ' The apostrophe in the surname must survive the trip to the server and back
            ' unchanged.
            Dim Nuovo As New DipendenteClass With {.Cognome = "D'Angelo", .Nome = "Anna", .DataNascita = New Date(1985, 4, 12),
                .DataAssunzione = New Date(2024, 9, 1), .TipoAssunzione = DipendenteTipoAssunzione.Determinato, .Qualifica = "Impiegata", .Matricola = "A7"}
            Assert.Equal("OK", New Dipendenti With {.ConfigurazioniSoftware = cs}.SaveOne(Nuovo))

            Dim Letto = New Dipendenti With {.ConfigurazioniSoftware = cs}.Load().Single
            Assert.Equal("D'Angelo", Letto.Cognome)
            Assert.Equal(New Date(1985, 4, 12), Letto.DataNascita)
            Assert.Equal(New Date(2024, 9, 1), Letto.DataAssunzione)
            ' Never set, so it comes back as Date.MinValue.
            Assert.Equal(Date.MinValue, Letto.DataLicenziamento)
            ' TipoAssunzione is read back as an integer, so the enum is compared by its value.
            Assert.Equal(CInt(DipendenteTipoAssunzione.Determinato), Letto.TipoAssunzione)
            Assert.Equal("Impiegata", Letto.Qualifica)

            ' With its code the record is updated.
            Letto.DataLicenziamento = New Date(2026, 6, 30)
            Letto.Qualifica = "Capo squadra"
            Assert.Equal("OK", New Dipendenti With {.ConfigurazioniSoftware = cs}.SaveOne(Letto))
            Dim Riletto = New Dipendenti With {.ConfigurazioniSoftware = cs}.GetDipendente_ByID(Letto.Codice)
            Assert.Equal(New Date(2026, 6, 30), Riletto.DataLicenziamento)
            Assert.Equal("Capo squadra", Riletto.Qualifica)

            ' Without it, a person of the same name is found and updated, not added.
            Dim Omonimo As New DipendenteClass With {.Cognome = "D'Angelo", .Nome = "Anna", .Matricola = "B9"}
            Assert.Equal("OK", New Dipendenti With {.ConfigurazioniSoftware = cs}.SaveOne(Omonimo))
            ' SaveOne writes the code of the matched record into the object passed in.
            Assert.Equal(Letto.Codice, Omonimo.Codice)
            Assert.Equal("B9", New Dipendenti With {.ConfigurazioniSoftware = cs}.GetDipendente_ByID(Letto.Codice).Matricola)
            Assert.Single(New Dipendenti With {.ConfigurazioniSoftware = cs}.Load())
        End Using
    End Sub

    <Fact>
    Public Sub Dipendenti_Qualifiche_CodiciESalvataggio()
        Using Server As New StandIn("SqlServerStandIn")
            Dim cs = ConfigurazioneSql(Server)
            Dim Archivio As New Dipendenti With {.ConfigurazioniSoftware = cs}
            ' Codes are four digits padded with zeros, and an empty table gives 0001.
            Assert.Equal("0001", Archivio.QualificaGetCodiceLibero)
            Assert.Equal("OK", Archivio.QualificaSave(String.Empty, "Operaio"))
            Assert.Equal("OK", Archivio.QualificaSave(String.Empty, "Autista"))
            ' A description already there is not stored again.
            Assert.Equal("OK", Archivio.QualificaSave(String.Empty, "operaio"))

            ' Returned in the order they were inserted.
            Assert.Equal({"Operaio", "Autista"}, Archivio.GetQualifiche.Cast(Of String))
            Assert.Equal("0002", Archivio.QualificaGetCodice("Autista"))
            ' An unknown description gives an empty code rather than an error.
            Assert.Equal(String.Empty, Archivio.QualificaGetCodice("Gruista"))
            Assert.Equal("0003", Archivio.QualificaGetCodiceLibero)
        End Using
    End Sub

End Class
