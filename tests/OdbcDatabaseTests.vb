Public Class OdbcDatabaseTests
    Private db As New cOdbcDatabase With {.sConnectionString = sBrivatorOdbc}

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with empty Brivator tables.
    ''' </summary>
    Public Sub New()
        NieuweBrivator()
    End Sub

    <Fact>
    Public Sub ExecuteQueryOpensTheConnectionAndRuns()
        Assert.True(db.ExecuteQuery("insert into Artikel (ArtCodeVerk) values ('A1')"))
        Assert.Equal({"A1"}, BrivatorRijen("select ArtCodeVerk from Artikel"))
        Assert.False(db.ExecuteQuery("insert into Onbekend values (1)"))
        Dim dbFout As New cOdbcDatabase With {.sConnectionString = "Driver=Onbekend"}
        ' An unknown driver makes ExecuteQuery return False instead of throwing.
        Assert.False(dbFout.ExecuteQuery("select 1"))
    End Sub

    <Fact>
    Public Sub GetDataReaderClosesTheEarlierReader()
        BrivatorRijen("insert into Artikel (ArtCodeVerk) values ('A1'), ('B1')")
        Assert.True(db.GetDataReader("select ArtCodeVerk from Artikel order by ArtCodeVerk"))
        Dim odrEerste As Odbc.OdbcDataReader = db.odrDataReader
        Assert.True(odrEerste.Read())
        Assert.Equal("A1", odrEerste(0))
        Assert.True(db.GetDataReader("select count(*) from Artikel"))
        ' Opening a second reader closes the first one.
        Assert.True(odrEerste.IsClosed)
        Assert.True(db.odrDataReader.Read())
        Assert.Equal(2, CInt(db.odrDataReader(0)))
    End Sub

    <Fact>
    Public Sub CloseTransactionCommitsOrRollsBack()
        Assert.True(db.StartTransaction())
        db.ExecuteQuery("insert into Artikel (ArtCodeVerk) values ('A1')")
        Assert.True(db.CloseTransaction(True))
        Assert.True(db.StartTransaction())
        db.ExecuteQuery("insert into Artikel (ArtCodeVerk) values ('B1')")
        ' Rolling back returns False, and B1 is discarded.
        Assert.False(db.CloseTransaction(False))

        ' Outside a transaction each statement stands on its own again.
        Assert.True(db.ExecuteQuery("insert into Artikel (ArtCodeVerk) values ('C1')"))
        Assert.True(db.GetDataReader("select ArtCodeVerk from Artikel"))
        Assert.Equal({"A1", "C1"}, BrivatorRijen("select ArtCodeVerk from Artikel order by ArtCodeVerk"))

        ' A commit on a broken connection fails as False.
        Assert.True(db.StartTransaction())
        db.GetDataReader("select pg_backend_pid()")
        db.odrDataReader.Read()
        ' The backend process of db's own connection is ended from a separate connection. The
        ' pending commit then has no server to reach.
        BrivatorRijen("select pg_terminate_backend(" & db.odrDataReader(0) & ")")
        Assert.False(db.CloseTransaction(True))
    End Sub

    <Fact>
    Public Sub CloseConnectionClosesAndTheNextQueryReopens()
        Assert.True(db.GetDataReader("select 1"))
        db.CloseConnection()
        ' CloseConnection also closes the reader that is still open.
        Assert.True(db.odrDataReader.IsClosed)
        Assert.True(db.ExecuteQuery("insert into Artikel (ArtCodeVerk) values ('A1')"))
        Assert.Equal({"A1"}, BrivatorRijen("select ArtCodeVerk from Artikel"))
    End Sub
End Class
