''' <summary>
''' Set-up shared by the tests: a new temporary database, the Brivator stand-in, and rows read
''' straight over ODBC, beside the code under test.
''' </summary>
Module mTestHulp
    Public sTempBestand As String
    ' The ODBC connection string of the Brivator stand-in in PostgreSQL.
    Public ReadOnly sBrivatorOdbc As String = Environment.GetEnvironmentVariable("BRIVATOR_ODBC")

    ' Points dbTempDatabase at a new database with table Voorraad, as a caller sets it up.
    Public Sub NieuweTempDatabase()
        sTempBestand = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".mdb")
        dbTempDatabase.CloseConnection()
        dbTempDatabase.sConnectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sTempBestand
        Assert.True(dbTempDatabase.MakeAccessDB(sTempBestand, 5), dbTempDatabase.sErrorMessage)
        Assert.True(dbTempDatabase.ExecuteQuery(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voorraad.sql"))), dbTempDatabase.sErrorMessage)
    End Sub

    ' Points dbBrivatorDatabase at the Brivator stand-in and empties its tables.
    Public Sub NieuweBrivator()
        dbBrivatorDatabase.CloseConnection()
        dbBrivatorDatabase.sConnectionstring = sBrivatorOdbc
        BrivatorRijen("delete from Artikel; delete from ArtikelOmzet; delete from InkoopOrderRegel")
    End Sub

    Public Function TempRijen(ByVal sSql As String) As String()
        Return Rijen("Driver=SQLite3;Database=" & sTempBestand, sSql)
    End Function

    Public Function BrivatorRijen(ByVal sSql As String) As String()
        Return Rijen(sBrivatorOdbc, sSql)
    End Function

    ' Runs sSql and gives each row as its values joined by "|".
    Private Function Rijen(ByVal sOdbc As String, ByVal sSql As String) As String()
        Dim lRijen As New List(Of String)
        Using ocn As New Odbc.OdbcConnection(sOdbc)
            ocn.Open()
            Using odr As Odbc.OdbcDataReader = New Odbc.OdbcCommand(sSql, ocn).ExecuteReader()
                Do While odr.FieldCount > 0 AndAlso odr.Read()
                    Dim oRij(odr.FieldCount - 1) As Object
                    odr.GetValues(oRij)
                    lRijen.Add(String.Join("|", oRij))
                Loop
            End Using
        End Using
        Return lRijen.ToArray()
    End Function
End Module
