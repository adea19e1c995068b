''' <summary>
''' Writes purchase-order lines into Brivator's table InkoopOrderRegel over ODBC.
''' </summary>
Public Class cOrder
    ''' <summary>
    ''' Opened by the first insert and then kept open across calls until Dispose closes it, so a run
    ''' of order lines shares one connection.
    ''' </summary>
    Private ocnConnection As Odbc.OdbcConnection

    ''' <summary>
    ''' Returns the row count from ExecuteNonQuery, which is 1 for a written line. If opening,
    ''' binding or the insert throws, it returns 0, and the error text goes to Voorraad.log instead
    ''' of to the caller.
    ''' </summary>
    Public Function insertInkoopOrderRegel(ByVal OrderNummer As String, ByVal Memo As String, ByVal RegelNummer As Long, ByVal Boekjaar As Short, ByVal Periode As Short, ByVal Positie As Short, ByVal Orden As Single, ByVal Bestel As Single, ByVal Levorden As Single, ByVal Verkoopsoort As Short, ByVal ArtNr As String, ByVal KredNr As String, ByVal ArtNaam As String, ByVal KredNaam As String, ByVal LaatFact As String, ByVal BTWMode As Short, ByVal BTWTarief As Short, ByVal Laagwaarde As Short, ByVal GroepsCode As Short, ByVal TariefCode As Short) As Long
        'Schrijf een orderregel en geef het aantal geschreven regels terug.
        Try
            If ocnConnection Is Nothing Then
                ocnConnection = New Odbc.OdbcConnection(dbBrivatorDatabase.sConnectionstring)
                ocnConnection.Open()
            End If
            Using ocmCommand As Odbc.OdbcCommand = ocnConnection.CreateCommand()
                ocmCommand.CommandText = "insert into InkoopOrderRegel (OrderNummer, Memo, RegelNummer, Boekjaar, Periode, Positie, Orden, Bestel, Levorden, Verkoopsoort, ArtNr, KredNr, ArtNaam, KredNaam, LaatFact, BTWMode, BTWTarief, Laagwaarde, GroepsCode, TariefCode) values (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                ' ODBC binds the "?" markers by position and not by name, so this array must keep
                ' the same order as the column list above. Each value keeps its VB type (String,
                ' Long, Short, Single) when it is bound.
                For Each oWaarde As Object In New Object() {OrderNummer, Memo, RegelNummer, Boekjaar, Periode, Positie, Orden, Bestel, Levorden, Verkoopsoort, ArtNr, KredNr, ArtNaam, KredNaam, LaatFact, BTWMode, BTWTarief, Laagwaarde, GroepsCode, TariefCode}
                    ocmCommand.Parameters.AddWithValue("", oWaarde)
                Next
                Return ocmCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Every failure ends here, including a connection that will not open.
            WriteLogLine("[insertInkoopOrderRegel] " & ex.Message)
            Return 0
        End Try
    End Function

    Public Sub Dispose()
        'Sluit de verbinding.
        If ocnConnection IsNot Nothing Then ocnConnection.Close()
    End Sub
End Class
