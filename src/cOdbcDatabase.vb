''' <summary>
''' Runs SQL over a single ODBC connection, either as statements whose results are discarded or as a
''' reader the caller consumes through the public odrDataReader. ExecuteQuery, GetDataReader and
''' StartTransaction share one preamble: close any open reader, then open or wait on the connection
''' according to its state, and give up with False unless it ends up Open. StartTransaction binds a
''' serializable transaction to the shared command so later statements run inside it until
''' CloseTransaction commits or rolls back. Exceptions are caught and turned into False; no error
''' text is kept.
''' </summary>
Public Class cOdbcDatabase
    Public sConnectionString As String
    Public odrDataReader As Odbc.OdbcDataReader

    ''' <summary>
    ''' Bound for waiting on a connecting connection: the wait loops stop once l/2 reaches this
    ''' value, so at most 30 passes if Inc raises l by one each time.
    ''' </summary>
    Private Const iTimeOut As Integer = 15
    Private ocnConnection As Odbc.OdbcConnection
    Private ocmCommand As Odbc.OdbcCommand
    Private otaTransaction As Odbc.OdbcTransaction
    ''' <summary>
    ''' True between a successful StartTransaction and CloseTransaction; while set, GetDataReader
    ''' leaves the command's connection binding alone.
    ''' </summary>
    Private bUseTransaction As Boolean
    ''' <summary>
    ''' Starts True, so the first call tries to close a reader that does not exist yet; that Close
    ''' throws, the reader is Nothing, and the flag drops to False.
    ''' </summary>
    Private bDataReaderActive As Boolean

    Public Function ExecuteQuery(ByVal sQuery As String) As Boolean
        ' An open reader has to be closed before the connection can run another command; if Close
        ' throws, the flag follows the reader's actual IsClosed state instead of assuming success.
        If bDataReaderActive Then
            Try
                odrDataReader.Close()
                bDataReaderActive = False
            Catch
                If Not IsNothing(odrDataReader) Then
                    bDataReaderActive = Not (odrDataReader.IsClosed)
                Else
                    bDataReaderActive = False
                End If
            End Try
        End If
        Dim bFoutAanwezig As Boolean
        Dim bSuccess As Boolean
        bFoutAanwezig = False
        ' Broken fails outright, Closed is reopened through OpenConnection, and the busy states
        ' only wait while still Connecting, so Executing and Fetching fall straight through to the
        ' open check.
        Select Case ocnConnection.State
            Case Data.ConnectionState.Broken
                bFoutAanwezig = True
            Case Data.ConnectionState.Closed
                bFoutAanwezig = Not (OpenConnection)
            Case Data.ConnectionState.Connecting, Data.ConnectionState.Executing, Data.ConnectionState.Fetching
                Dim l As Long = 0
                ' Polls with Sleep(500) between checks and stops as soon as the state leaves
                ' Connecting or the iTimeOut bound is reached.
                Do While ocnConnection.State = Data.ConnectionState.Connecting And (l / 2 < iTimeOut)
                    Sleep(500)
                    Inc(l, 1)
                Loop
                bFoutAanwezig = (ocnConnection.State <> Data.ConnectionState.Open)
        End Select
        ' Whatever path was taken above, nothing runs unless the connection is Open at this point.
        If ocnConnection.State <> Data.ConnectionState.Open Then bFoutAanwezig = True
        'Connector reset.
        If bUseTransaction = False And IsNothing(ocmCommand) Then
            ocmCommand.Connection = ocnConnection
        End If

        If bFoutAanwezig = False Then
            ocmCommand.CommandText = sQuery
            Try
                ' The affected-row count is ignored and any exception is swallowed, so the caller
                ' only sees False.
                ocmCommand.ExecuteNonQuery()
                bSuccess = True
            Catch err As Exception
                bSuccess = False
            End Try

        End If
        Return bSuccess
    End Function
    ''' <summary>
    ''' Same preamble as ExecuteQuery, but the result stays in odrDataReader and is marked active,
    ''' so the next call on this connection closes it first.
    ''' </summary>
    Public Function GetDataReader(ByVal sQuery As String) As Boolean
        Dim bFoutAanwezig As Boolean
        Dim bSuccess As Boolean
        If bDataReaderActive Then
            Try
                odrDataReader.Close()
                bDataReaderActive = False
            Catch
                If Not IsNothing(odrDataReader) Then
                    bDataReaderActive = Not (odrDataReader.IsClosed)
                Else
                    bDataReaderActive = False
                End If
            End Try
        End If
        Select Case ocnConnection.State
            Case Data.ConnectionState.Broken
                bFoutAanwezig = True
            Case Data.ConnectionState.Closed
                bFoutAanwezig = Not (OpenConnection)
            Case Data.ConnectionState.Connecting, Data.ConnectionState.Executing, Data.ConnectionState.Fetching
                Dim l As Long = 0
                Do While ocnConnection.State = Data.ConnectionState.Connecting And (l / 2 < iTimeOut)
                    Sleep(500)
                    Inc(l, 1)
                Loop
                bFoutAanwezig = (ocnConnection.State <> Data.ConnectionState.Open)
        End Select
        If ocnConnection.State <> Data.ConnectionState.Open Then bFoutAanwezig = True
        ' Outside a transaction the command is rebound to the connection on every call; inside one
        ' the binding made by StartTransaction stays.
        If Not bUseTransaction Then ocmCommand.Connection = ocnConnection
        If Not bFoutAanwezig Then
            ocmCommand.CommandText = sQuery
            Try
                odrDataReader = ocmCommand.ExecuteReader
                bSuccess = True
                bDataReaderActive = True
            Catch err As Exception
                bSuccess = False
            End Try

        End If
        Return bSuccess
    End Function

    ''' <summary>
    ''' The connection string is reassigned before each open, so changes to sConnectionString apply
    ''' on the next reconnect; any failure, an empty string included, returns False.
    ''' </summary>
    Public Function OpenConnection() As Boolean
        Try
            ocnConnection.ConnectionString = sConnectionString
            ocnConnection.Open()
            Return True
        Catch
            Return False
        End Try
    End Function


    Public Sub New()
        MyBase.New()
        ocnConnection = New Odbc.OdbcConnection
        ' Created from the connection, so the command is bound to it from the start.
        ocmCommand = ocnConnection.CreateCommand
        bUseTransaction = False
        bDataReaderActive = True
    End Sub
    ''' <summary>
    ''' Reader and connection close in separate Try blocks so a missing reader does not keep the
    ''' connection open; bDataReaderActive is not reset here.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            odrDataReader.Close()
        Catch
        End Try
        Try
            ocnConnection.Close()
        Catch
        End Try
    End Sub
    Public Function StartTransaction() As Boolean
        Try
            If bDataReaderActive Then
                Try
                    odrDataReader.Close()
                    bDataReaderActive = False
                Catch
                    If Not IsNothing(odrDataReader) Then
                        bDataReaderActive = Not (odrDataReader.IsClosed)
                    Else
                        bDataReaderActive = False
                    End If
                End Try
            End If
            Dim bFoutAanwezig As Boolean
            Select Case ocnConnection.State
                Case Data.ConnectionState.Broken
                    bFoutAanwezig = True
                Case Data.ConnectionState.Closed
                    bFoutAanwezig = Not (OpenConnection)
                Case Data.ConnectionState.Connecting, Data.ConnectionState.Executing, Data.ConnectionState.Fetching
                    Dim l As Long = 0
                    Do While ocnConnection.State = Data.ConnectionState.Connecting And (l / 2 < iTimeOut)
                        Sleep(500)
                        Inc(l, 1)
                    Loop
                    bFoutAanwezig = (ocnConnection.State <> Data.ConnectionState.Open)
            End Select
            If ocnConnection.State <> Data.ConnectionState.Open Then bFoutAanwezig = True

            If Not bFoutAanwezig Then
                ' Setting the command's Transaction is what makes later ExecuteQuery and
                ' GetDataReader calls run inside it, as ODBC requires commands on a connection
                ' with a pending transaction to carry that transaction.
                otaTransaction = ocnConnection.BeginTransaction(IsolationLevel.Serializable)
                ocmCommand.Transaction = otaTransaction
                StartTransaction = True
                bUseTransaction = True
            Else
                StartTransaction = False
                bUseTransaction = False
            End If
        Catch err As Exception
            StartTransaction = False
            bUseTransaction = False
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when a commit succeeds; a rollback, even a successful one, returns False.
    ''' bUseTransaction is cleared on every path, so the next GetDataReader rebinds the command to
    ''' the connection.
    ''' </summary>
    Public Function CloseTransaction(ByVal Commit As Boolean) As Boolean
        If Commit Then
            Try
                otaTransaction.Commit()
                CloseTransaction = True
                bUseTransaction = False
            Catch
                ' On a broken connection the rollback fails too.
                Try
                    otaTransaction.Rollback()
                Catch
                End Try
                CloseTransaction = False
                bUseTransaction = False
            End Try
        Else
            Try
                otaTransaction.Rollback()
                CloseTransaction = False
                bUseTransaction = False
            Catch
                CloseTransaction = False
                bUseTransaction = False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Calls the base Finalize without closing anything; CloseConnection is the method that
    ''' releases the reader and connection.
    ''' </summary>
    Public Sub destroy()
        MyBase.Finalize()
    End Sub
End Class
