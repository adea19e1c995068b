''' <summary>
''' Checks how cVoorraad fills the temporary table Voorraad. HoogScanOp adds scanned counts,
''' LeesDataFile reads a scanner file and reports line counts in labels, ArtikelVanPervasive merges
''' one Brivator article, and VerwijderGelijken keeps only the rows that differ.
''' </summary>
Public Class ScanTests
    Private oVoorraad As New cVoorraad

    <Fact>
    Public Sub HoogScanOpInsertsThenRaisesTheCount()
        NieuweTempDatabase()
        Assert.True(oVoorraad.HoogScanOp("A1", 2))
        ' The first scan inserts a row with Gevonden 0, and the next scan adds to its count.
        Assert.Equal({"A1|2|0"}, TempRijen("select Artikelnr, ScanAantal, Gevonden from Voorraad"))
        Assert.True(oVoorraad.HoogScanOp("A1", 3))
        Assert.Equal({"A1|5|0"}, TempRijen("select Artikelnr, ScanAantal, Gevonden from Voorraad"))
    End Sub

    <Fact>
    Public Sub LeesDataFileCountsScannedLines()
        NieuweTempDatabase()
        Dim sScanBestand As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(sScanBestand, {"A1 (3)", "B 2", "", "+4", "A1", "-2"})
        Dim lbLineCount As New Label, lbAdjusted As New Label, lbEmpty As New Label, lbError As New Label
        oVoorraad.LeesDataFile(sScanBestand, lbLineCount, lbAdjusted, lbEmpty, lbError, 0)
        ' "B 2" is stored as B2. "+4" and "-2" change counts and create no rows of their own. Of
        ' the six lines, five are counted as adjusted and one as empty, and the error label stays
        ' blank.
        Assert.Equal({"A1|2", "B2|5"}, TempRijen("select Artikelnr, ScanAantal from Voorraad order by Artikelnr"))
        Assert.Equal({" 6", "Aangepast: 5", "Leeg: 1", ""}, {lbLineCount.Text, lbAdjusted.Text, lbEmpty.Text, lbError.Text})

        ' A temporary database that cannot be opened makes every line an error.
        dbTempDatabase.sConnectionstring &= ".ontbreekt"
        oVoorraad.LeesDataFile(sScanBestand, lbLineCount, lbAdjusted, lbEmpty, lbError, 0)
        ' With the database unreachable, each of the five non-empty lines counts as an error.
        Assert.Equal("Fouten: 5", lbError.Text)
    End Sub

    <Fact>
    Public Sub ArtikelVanPervasiveFillsKnownAndAddsOnlyUnknownWithStock()
        NieuweTempDatabase()
        oVoorraad.HoogScanOp("A1", 2)
        Assert.True(oVoorraad.ArtikelVanPervasive("A1", "Naam", "Twee", 5, 1, 4, 2, 1))
        oVoorraad.ArtikelVanPervasive("B1", "Nieuw", "", 3, 0, 3, 0, 0)
        oVoorraad.ArtikelVanPervasive("C1", "Geen voorraad", "", 0, 0, 0, 0, 0)
        oVoorraad.ArtikelVanPervasive("D1", "Onbekend", "", 3, 0, 3, 0, 0, True)
        Assert.False(oVoorraad.ArtikelVanPervasive("", "Leeg", "", 3, 0, 3, 0, 0))
        ' The scanned A1 gets Brivator's values but keeps ScanAantal 2. B1 is added because it has
        ' stock. C1, which has none, and D1, which has the last flag set, are not added. An empty
        ' code returns False.
        Assert.Equal({"A1|Naam|Twee|5|1|4|2|1|2|0", "B1|Nieuw||3|0|3|0|0|0|0"}, TempRijen("select Artikelnr, Naam1, Naam2, Voorraad, GeresVoorraad, BeginVoorraad, TechnVoorraad, ConsigVoorraad, ScanAantal, Gevonden from Voorraad order by Artikelnr"))
    End Sub

    <Fact>
    Public Sub VerwijderGelijkenKeepsOnlyDifferences()
        NieuweTempDatabase()
        TempRijen("insert into Voorraad (Artikelnr, ScanAantal, Voorraad) values ('A1', 2, 2), ('B1', 1, 2)")
        Assert.True(oVoorraad.VerwijderGelijken())
        ' A1's scan equals its stock, so it is removed.
        Assert.Equal({"B1"}, TempRijen("select Artikelnr from Voorraad"))
    End Sub
End Class
