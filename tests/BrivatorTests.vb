''' <summary>
''' Checks how cVoorraad merges Brivator's articles into the temporary table Voorraad and how it
''' books stock corrections as purchase-order lines. The set-up empties both databases and scans A1
''' four times. Results are read back over separate ODBC connections as values joined by "|".
''' </summary>
Public Class BrivatorTests
    Private oVoorraad As New cVoorraad
    Private lbFound As New Label, lbCount As New Label

    ' Scanned A1 and, in Brivator, A1, C1 (no stock without consignment) and B1.
    Private Sub ZetArtikelenKlaar()
        NieuweTempDatabase()
        NieuweBrivator()
        BrivatorRijen("insert into Artikel (ArtCodeVerk, ArtNaam1, ArtNaam2) values ('A1', 'Een  ', 'x'), ('C1', 'Drie', ''), ('B1', 'Twee', '')")
        BrivatorRijen("insert into ArtikelOmzet values ('A1', 5, 1, 2, 1), ('C1', 1, 0, 1, 0), ('B1', 3, 0, 1, 0)")
        oVoorraad.HoogScanOp("A1", 4)
    End Sub

    Private Function VoorraadRijen() As String()
        Return TempRijen("select Artikelnr, Naam1, Naam2, ScanAantal, Voorraad, BeginVoorraad, TechnVoorraad, ConsigVoorraad, GeresVoorraad, Gevonden from Voorraad order by Artikelnr")
    End Function

    <Fact>
    Public Sub LeesPervasiveArtikelenFillsScannedAndAddsArticlesWithStock()
        ZetArtikelenKlaar()
        oVoorraad.LeesPervasiveArtikelen(False, False, lbFound, lbCount)
        Assert.Equal({"3", "2"}, {Trim(lbCount.Text), Trim(lbFound.Text)})
        ' Three Brivator articles are read. A1 and B1 are written with Gevonden 1. C1 is left out
        ' because its stock comes to 0 without consignment. A1's name loses its trailing spaces.
        Assert.Equal({"A1|Een|x|4|4|5|1|2|1|1", "B1|Twee||0|2|3|0|1|0|1"}, VoorraadRijen())

        ' With consignment C1 has stock, but only known articles are written.
        ZetArtikelenKlaar()
        lbFound.Text = "" : lbCount.Text = ""
        oVoorraad.LeesPervasiveArtikelen(True, True, lbFound, lbCount)
        Assert.Equal({"3", "1"}, {Trim(lbCount.Text), Trim(lbFound.Text)})
        ' Counting consignment raises A1's Voorraad from 4 to 6, the rise being its ConsigVoorraad
        ' of 2. The second flag keeps the unscanned B1 and C1 out.
        Assert.Equal({"A1|Een|x|4|6|5|1|2|1|1"}, VoorraadRijen())
    End Sub

    <Fact>
    Public Sub LeesPervasiveArtikelenWithWhereReadsOnlyMatchesThenTheScanned()
        ZetArtikelenKlaar()
        oVoorraad.LeesPervasiveArtikelen(False, False, lbFound, lbCount, True, "Artikel.ArtCodeVerk = 'B1'")
        Assert.Equal({"1", "1"}, {Trim(lbCount.Text), Trim(lbFound.Text)})
        ' The where clause narrows the read to B1. A1 is still filled afterwards as a scanned row,
        ' but it keeps Gevonden 0.
        Assert.Equal({"A1|Een|x|4|4|5|1|2|1|0", "B1|Twee||0|2|3|0|1|0|1"}, VoorraadRijen())
    End Sub

    <Fact>
    Public Sub GetExtraDescriptionsFillsScannedArticlesThatBrivatorKnows()
        ZetArtikelenKlaar()
        oVoorraad.HoogScanOp("X9", 1)
        oVoorraad.GetExtraDescriptions(True)
        Assert.Equal({"A1|Een|x|4|6|5|1|2|1|0", "X9|||1|0|0|0|0|0|0"}, VoorraadRijen())
    End Sub

    <Fact>
    Public Sub CorrectProductBooksAnOrderLineAndAddsToTheTotals()
        NieuweBrivator()
        BrivatorRijen("insert into Artikel values ('A0', 'K1', 'Naam', 'Twee', 2.5, 'Lev', 1, 0, 3, 4, 5, 'st'), ('A1', 'K1', '', '', 2.5, '', 1, 1, 0, 0, 0, ''), ('A2', 'K1', '', '', 2.5, '', 1, 2, 0, 0, 0, '')")
        fKdTotBTWgeen = 0 : fKdTotBTWLaag = 0 : fKdBrBTWLaag = 0 : fKdTotBTWHoog = 0 : fKdBrBTWHoog = 0 : fKdBrFactTot = 0
        Assert.Equal(1L, oVoorraad.CorrectProduct("O1", "A0", 3, 7, 2026, 12))
        ' Orden is 3 × 2.5 = 7.5, and the two names are joined by a space.
        Assert.Equal({"O1|VOORRAAD|7|2026|12|4|7.5|3|3|99|A0|K1|Naam Twee|Lev|st|1|0|3|4|5"}, BrivatorRijen("select * from InkoopOrderRegel"))
        oVoorraad.CorrectProduct("O1", "A1", 3, 8, 2026, 12)
        oVoorraad.CorrectProduct("O1", "A2", 3, 9, 2026, 12)
        ' BTWTarief 0, 1 and 2 send each 7.5 to the no-VAT, low and high totals. The low part is
        ' split as 7.5 / 1.06 plus that times 0.06, and the high part likewise with 1.19 and 0.19.
        ' fKdBrFactTot sums all three lines to 22.5.
        Assert.Equal({7.5, 7.5 / 1.06, 7.5 / 1.06 * 0.06, 7.5 / 1.19, 7.5 / 1.19 * 0.19, 22.5}, {fKdTotBTWgeen, fKdTotBTWLaag, fKdBrBTWLaag, fKdTotBTWHoog, fKdBrBTWHoog, fKdBrFactTot})

        ' An unknown article returns 0, writes no line and leaves the totals unchanged.
        Assert.Equal(0L, oVoorraad.CorrectProduct("O1", "Z9", 3, 10, 2026, 12))
        Assert.Equal(3, BrivatorRijen("select * from InkoopOrderRegel").Length)
        Assert.Equal(22.5, fKdBrFactTot)
    End Sub
End Class
