' Checks that OrariConfigurazione saves its table and reads it back as a list. Load with no
' options returns only the stored codes. ShowEmpty, ShowSumOfAll and GetOrarioTotale add the
' entries -1, -99 and 999999999 around them, described by texts 908 and 860.
Imports Xunit

Public Class OrariConfigurazioneTests

    <Fact>
    Public Sub OrariConfigurazione_SalvaCaricaCerca()
        Dim cs = NuovaConfigurazione()
        Dim Orari As New OrariConfigurazione With {.ConfigurazioniSoftware = cs}
        Assert.Empty(Orari.Load())
        Orari.dtArchivio.Rows.Add(0, "Ordinario", "White", "Black")
        ' Rows fill their fields by position, so short rows leave the later flags empty.
        Orari.dtArchivio.Rows.Add(2, "Straordinario", Nothing, Nothing, Nothing, Nothing, True)
        Orari.dtArchivio.Rows.Add(1, "Ferie", Nothing, Nothing, Nothing, True, True)
        Orari.SaveTable()

        Orari = New OrariConfigurazione With {.ConfigurazioniSoftware = cs}
        Dim Tutti = Orari.Load(ShowEmpty:=True, ShowSumOfAll:=True, GetOrarioTotale:=True)
        Assert.Equal({-1, -99, 0, 1, 2, 999999999}, Tutti.Select(Function(o) o.Codice))
        Assert.Equal(cs.DescrizioniInLingua(908), Tutti(1).Descrizione)
        Assert.Equal(cs.DescrizioniInLingua(860), Tutti(5).Descrizione)
        ' Flags missing from the file: only code 0 is the default.
        Assert.Equal({True, False, False}, Tutti.Skip(2).Take(3).Select(Function(o) o.HasDefault))
        Assert.Equal("White", Tutti(2).ColoreSfondo)
        Assert.Equal(5, Orari.OrariConfigura_List.Count)
        ' Limited to entries with a residue and sorted by Descrizione, so Ferie comes before
        ' Straordinario.
        Assert.Equal({"Ferie", "Straordinario"}, Orari.Load("Descrizione", OnlyWithResiduo:=True).Select(Function(o) o.Descrizione))

        Assert.True(Orari.GetOrarioConfigura_ByID(1).HasGiorniDefinition)
        ' The unknown code 7 falls back to the entry with code 0.
        Assert.Equal(0, Orari.GetOrarioConfigura_ByID(7).Codice)
        ' Codes 0, 1 and 2 are taken, so 3 is the first free one.
        Assert.Equal(3, Orari.GetFreeNumber)
        Orari.GetOrarioConfiguraRow(2)("Descrizione") = "Extra"
        Orari.SaveTable()
        Assert.Equal("Extra", New OrariConfigurazione With {.ConfigurazioniSoftware = cs}.GetOrarioConfigura_ByID(2).Descrizione)
        Assert.Equal("Extra", New OrariConfigurazione With {.ConfigurazioniSoftware = cs}.GetOrarioConfiguraRow(2)("Descrizione"))
        Orari.dtArchivio = Nothing
        ' With the table cleared, Load reads the file again and returns just the three stored
        ' codes.
        Assert.Equal(3, Orari.Load().Count)
    End Sub

End Class
