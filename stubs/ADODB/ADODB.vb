' Stand-in for Microsoft's ADO (ADODB) and ADOX COM libraries, which cannot be had here. It holds
' only the members that Voorraad calls and hands the work on to System.Data.Odbc: a Jet (Access)
' database is an SQLite file opened through the SQLite3 ODBC driver, any other connection string
' goes to ODBC as it is, less its Provider part.
Imports System.Data.Odbc

Namespace ADODB
    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum ConnectModeEnum
        adModeUnknown = 0
        adModeRead = 1
    End Enum

    Public Enum IsolationLevelEnum
        adXactReadUncommitted = 256
    End Enum

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
    End Enum

    Friend Module mConnectionString
        ' The value of one "Key=value" part of a connection string, or Nothing.
        Function Part(ByVal sConnectionString As String, ByVal sKey As String) As String
            For Each sPart As String In sConnectionString.Split(";"c)
                Dim iIs As Integer = sPart.IndexOf("="c)
                If iIs > 0 AndAlso String.Equals(sPart.Substring(0, iIs).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then
                    Return sPart.Substring(iIs + 1).Trim()
                End If
            Next
            Return Nothing
        End Function
    End Module

    Public Class Connection
        Public ConnectionString As String
        Public Mode As ConnectModeEnum
        Public IsolationLevel As IsolationLevelEnum
        Friend ocnConnection As OdbcConnection

        ' 1 open, 0 closed.
        Public ReadOnly Property State As Integer
            Get
                If ocnConnection IsNot Nothing AndAlso ocnConnection.State = ConnectionState.Open Then Return 1
                Return 0
            End Get
        End Property

        Public Sub Open()
            Dim sProvider As String = Part(ConnectionString, "Provider")
            Dim bJet As Boolean = sProvider IsNot Nothing AndAlso sProvider.StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase)
            Dim sOdbc As String
            If bJet Then
                ' NoCreat=1: a missing file is refused, as Jet refuses it.
                sOdbc = "Driver=SQLite3;Database=" & Part(ConnectionString, "Data Source") & ";NoCreat=1"
            Else
                sOdbc = String.Join(";", Array.FindAll(ConnectionString.Split(";"c), Function(s) Part(s, "Provider") Is Nothing))
            End If
            Dim ocn As New OdbcConnection(sOdbc)
            ocn.Open()
            If Mode = ConnectModeEnum.adModeRead Then
                ' The database itself refuses writes on this connection.
                Using ocm As New OdbcCommand(If(bJet, "PRAGMA query_only = 1", "SET SESSION CHARACTERISTICS AS TRANSACTION READ ONLY"), ocn)
                    ocm.ExecuteNonQuery()
                End Using
            End If
            ocnConnection = ocn
        End Sub

        Public Sub Close()
            ocnConnection.Close()
        End Sub
    End Class

    Public Class Command
        Public ActiveConnection As Connection
        Public CommandType As CommandTypeEnum
        Public CommandText As String

        ' Runs CommandText and reads all of its rows at once.
        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Dim rsResult As New Recordset
            Using ocm As New OdbcCommand(CommandText, ActiveConnection.ocnConnection), odr As OdbcDataReader = ocm.ExecuteReader()
                Do While odr.FieldCount > 0 AndAlso odr.Read()
                    Dim oRow(odr.FieldCount - 1) As Object
                    odr.GetValues(oRow)
                    rsResult.lRows.Add(oRow)
                Loop
            End Using
            Return rsResult
        End Function

        ' Execute has finished before it returns, so there is nothing left to cancel.
        Public Sub Cancel()
        End Sub
    End Class

    Public Class Recordset
        Friend lRows As New List(Of Object())
        Friend iRow As Integer
        Public ReadOnly Fields As Fields

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return iRow >= lRows.Count
            End Get
        End Property

        Public Sub MoveNext()
            iRow += 1
        End Sub

        Public Sub Close()
            lRows.Clear()
        End Sub
    End Class

    Public Class Fields
        Private rsRecordset As Recordset

        Friend Sub New(ByVal rs As Recordset)
            rsRecordset = rs
        End Sub

        ' A field of the current row.
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Field
            Get
                Return New Field With {.Value = rsRecordset.lRows(rsRecordset.iRow)(Index)}
            End Get
        End Property
    End Class

    Public Class Field
        Public Value As Object
    End Class
End Namespace

Namespace ADOX
    Public Class Catalog
        ' Creates the empty database file that the connection string's Data Source names.
        Public Sub Create(ByVal ConnectString As String)
            Dim sFile As String = ADODB.Part(ConnectString, "Data Source")
            If IO.File.Exists(sFile) Then Throw New IO.IOException("Database '" & sFile & "' already exists.")
            Using ocn As New OdbcConnection("Driver=SQLite3;Database=" & sFile)
                ocn.Open()
            End Using
        End Sub
    End Class
End Namespace
