''' <summary>
''' Checks cDatabase against a new temporary database: reading rows through rsRecordset, reporting
''' bad SQL as False with a message, opening read-only, and creating the database file only once.
''' </summary>
Public Class DatabaseTests
    <Fact>
    Public Sub ExecuteQueryReadsRowsAndReportsBadSql()
        NieuweTempDatabase()
        TempRijen("insert into Voorraad (Artikelnr, ScanAantal) values ('A1', 4)")
        Assert.True(dbTempDatabase.ExecuteQuery("select Artikelnr, ScanAantal, Naam1 from Voorraad"))
        Assert.Equal("A1", dbTempDatabase.rsRecordset.Fields.Item(0).Value)
        Assert.Equal(4, CInt(dbTempDatabase.rsRecordset.Fields.Item(1).Value))
        ' A NULL column comes back as DBNull.
        Assert.IsType(Of DBNull)(dbTempDatabase.rsRecordset.Fields.Item(2).Value)
        dbTempDatabase.rsRecordset.MoveNext()
        Assert.True(dbTempDatabase.rsRecordset.EOF)

        Assert.False(dbTempDatabase.ExecuteQuery("select Onbekend from Voorraad"))
        Assert.StartsWith("[select Onbekend from Voorraad] ", dbTempDatabase.sErrorMessage)
        ' The bracketed statement fills indexes 0 to 30 of the message. Searching from index 30
        ' therefore finds "Onbekend" only in the driver's own error text.
        Assert.Contains("Onbekend", dbTempDatabase.sErrorMessage.Substring(30))
    End Sub

    <Fact>
    Public Sub OpenReadOnlyReadsButRefusesWrites()
        NieuweTempDatabase()
        Dim db As New cDatabase With {.sConnectionstring = dbTempDatabase.sConnectionstring}
        Assert.True(db.OpenReadOnly())
        Assert.True(db.ExecuteQuery("select count(*) from Voorraad"))
        ' On the read-only connection, the database itself refuses the insert.
        Assert.False(db.ExecuteQuery("insert into Voorraad (Artikelnr) values ('A1')"))
        ' Closed and opened again as usual, it writes.
        db.CloseConnection()
        ' ExecuteQuery opens the closed connection again in the normal mode.
        Assert.True(db.ExecuteQuery("insert into Voorraad (Artikelnr) values ('B1')"))
        db.Dispose()
        Assert.Equal({"B1"}, TempRijen("select Artikelnr from Voorraad"))
    End Sub

    <Fact>
    Public Sub MakeAccessDBCreatesOnlyANewDatabase()
        Dim sBestand As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".mdb")
        Dim db As New cDatabase With {.sConnectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sBestand}
        ' Before the file exists, opening fails instead of creating an empty database.
        Assert.False(db.OpenConnection())
        Assert.True(db.MakeAccessDB(sBestand, 5))
        Assert.True(db.OpenConnection())
        db.Dispose()
        ' A second MakeAccessDB on an existing file fails, and the message names the file.
        Assert.False(db.MakeAccessDB(sBestand, 5))
        Assert.Contains(sBestand, db.sErrorMessage)
    End Sub
End Class
