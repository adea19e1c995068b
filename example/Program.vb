''' <summary>
''' Example: a stock-take run as a caller does it. Arguments: the scanner file, the temporary
''' database's file and the Brivator ODBC connection string.
''' </summary>
Module Program
    Sub Main(ByVal sArgs() As String)
        Dim sTempBestand As String = sArgs(1)
        dbTempDatabase.sConnectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sTempBestand
        If Not IO.File.Exists(sTempBestand) Then
            'Nieuwe tijdelijke database met tabel Voorraad.
            dbTempDatabase.MakeAccessDB(sTempBestand, 5)
            dbTempDatabase.ExecuteQuery(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voorraad.sql")))
        End If
        dbBrivatorDatabase.sConnectionstring = sArgs(2)

        Dim oVoorraad As New cVoorraad
        Dim lbLineCount As New Label, lbAdjusted As New Label, lbEmpty As New Label, lbError As New Label
        Dim lbFound As New Label, lbCount As New Label
        oVoorraad.LeesDataFile(sArgs(0), lbLineCount, lbAdjusted, lbEmpty, lbError, 0)
        oVoorraad.LeesPervasiveArtikelen(False, False, lbFound, lbCount)
        oVoorraad.VerwijderGelijken()
        Console.WriteLine("Regels:" & lbLineCount.Text & "  " & lbAdjusted.Text & "  " & lbEmpty.Text & "  " & lbError.Text)
        Console.WriteLine("Brivator-artikelen:" & lbCount.Text & "  Gevonden:" & lbFound.Text)

        'De verschillen: Artikelnr, Naam1, Voorraad, ScanAantal.
        If dbTempDatabase.ExecuteQuery("select Artikelnr, Naam1, Voorraad, ScanAantal from Voorraad order by Artikelnr") Then
            While Not dbTempDatabase.rsRecordset.EOF
                With dbTempDatabase.rsRecordset.Fields
                    Console.WriteLine("{0}" & vbTab & "{1}" & vbTab & "{2}" & vbTab & "{3}", .Item(0).Value, .Item(1).Value, .Item(2).Value, .Item(3).Value)
                End With
                dbTempDatabase.rsRecordset.MoveNext()
            End While
        End If
        dbTempDatabase.CloseConnection()
    End Sub
End Module
