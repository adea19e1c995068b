' Wraps one ADO connection, command and recordset for running SQL text against sConnectionstring,
' and can create an empty Access database through an ADOX catalog. ExecuteQuery opens the
' connection on demand and leaves each statement's result in the public rsRecordset, closing the
' previous one first. OpenConnection and OpenReadOnly open the same connection object and differ
' in the mode and isolation they set. Failures return False and leave their text in sErrorMessage;
' the connection and query paths also pass it to WriteLogLine.
Imports ADODB
Imports ADOX
Imports ADODB.CursorTypeEnum
Imports System.Data.Odbc

Public Class cDatabase
    Public rsRecordset As Recordset
    Private cnConnection As Connection
    Private cmCommand As Command
    Public sConnectionstring As String
    ''' <summary>
    ''' Only OpenReadOnly fills this, from Err.Number; other failures leave it unchanged.
    ''' </summary>
    Public iErrorCode As Long
    Public sErrorMessage As String

    Public Function ExecuteQuery(ByVal sQuery As String) As Boolean
        'Executes a SQL statement.
        If cnConnection.State = 0 Then OpenConnection()
        ' State 0 and 1 are ADO's closed and open states; any other state after the open attempt,
        ' such as a failed open, returns False before the command is touched.
        If cnConnection.State <> 1 Then Return False
        cmCommand.ActiveConnection = cnConnection
        cmCommand.CommandType = CommandTypeEnum.adCmdText
        cmCommand.CommandText = sQuery
        Try
            ' Each call closes rsRecordset and replaces it with the result of this statement.
            CloseRecordSet()
            rsRecordset = cmCommand.Execute(, , -1)
            Return True
        Catch ex As Exception
            ' The statement is prefixed in brackets, so a failing "SELECT x" is logged as "[SELECT
            ' x] " followed by the provider's message, and rsRecordset stays closed.
            sErrorMessage = "[" & sQuery & "] " & ex.Message
            WriteLogLine(sErrorMessage)
            Return False
        End Try

    End Function

    Public Function OpenConnection() As Boolean
        'Leggen van een database verbinding (ADODB).
        If cnConnection.State <> 1 Then
            If sConnectionstring <> "" Then
                ' Not the read-only mode that OpenReadOnly may have left.
                cnConnection.Mode = ConnectModeEnum.adModeUnknown
                cnConnection.ConnectionString = sConnectionstring
                Try
                    cnConnection.Open()
                Catch ex As Exception
                    OpenConnection = False
                    sErrorMessage = ex.Message
                    Call WriteLogLine(sErrorMessage)

                End Try
                ' Success is judged by the resulting state, not by the absence of an exception.
                If cnConnection.State = 1 Then
                    OpenConnection = True
                Else
                    OpenConnection = False
                End If
            Else
                OpenConnection = False
            End If
        Else
            Return True
        End If
    End Function

    Public Function OpenReadOnly() As Boolean
        'Leggen van een database verbinding (ADODB).
        CloseConnection()
        If cnConnection.State <> 1 Then

            cnConnection.Mode = ConnectModeEnum.adModeRead
            cnConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted

            If sConnectionstring <> "" Then
                cnConnection.ConnectionString = sConnectionstring
                Try
                    cnConnection.Open()
                Catch
                    iErrorCode = Err.Number
                    sErrorMessage = Err.Description
                    WriteLogLine(sErrorMessage)
                    Err.Clear()
                    OpenReadOnly = False
                End Try
                If cnConnection.State = 1 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Public Sub CloseConnection()
        'Verbreek de database verbindingen.
        Try
            CloseRecordSet()
        Catch
        Finally
            ' Each step has its own Try, so a failure in one, such as cancelling a command that is
            ' not running, still lets the connection close.
            Try
                cmCommand.Cancel()
            Catch
            End Try
            Try
                cnConnection.Close()
            Catch
            End Try
        End Try
    End Sub

    Public Function MakeAccessDB(ByVal sPath As String, ByVal iVersion As Short) As Boolean
        'Functie om een Access Database te maken. Mits de ADOX DLL aanwezig is.
        Dim cat As New Catalog
        Try

            ' Str(5) gives " 5" with a leading sign space, so Trim turns the engine type into "5"
            ' in the connection string.
            cat.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sPath & ";Jet OLEDB:Engine Type=" & Trim(Str(iVersion)) & ";")

            Return True
        Catch err As Exception
            sErrorMessage = err.Message
            Return False
        End Try

    End Function

    Public Function CloseRecordSet() As Boolean
        'Verwijder een recordset.
        Try
            ' Close throws when the recordset is already closed or was never opened, which comes
            ' back as False instead of an exception.
            rsRecordset.Close()
            Return True
        Catch
            Return False
        End Try
    End Function
    Public Sub New()
        'Initialisatie.
        rsRecordset = New Recordset
        cnConnection = New Connection
        cmCommand = New Command
    End Sub

    Public Sub Dispose()
        'Sluit de verbinding en vernietig de initialisatie.
        CloseConnection()
        Me.Finalize()
    End Sub
End Class
