Imports System.Data.SqlClient

Public Class clsDatabase

    ''' <summary>
    ''' Primary connection string, set by Init and used by every command method;
    ''' Execute_non_Query_Async always uses it, whatever proxy string is set.
    ''' </summary>
    Private Shared _connectionString As String
    ''' <summary>
    ''' Secondary connection string; when it is empty, every USE_PROXY request falls back to the
    ''' primary string.
    ''' </summary>
    Private Shared _ProxyconnectionString As String
    ''' <summary>
    ''' When True, the synchronous command helpers show a message box on failure as well as logging
    ''' it; Init does not read this flag.
    ''' </summary>
    Public Shared GUI As Boolean = False
    ''' <summary>
    ''' Reflects only the outcome of the last Init call; the command methods neither read nor update
    ''' it.
    ''' </summary>
    Public Shared DB_Connected As Boolean = False

    ''' <summary>
    ''' Stores both strings before testing them, so they are kept even when a test fails. Opens and
    ''' closes one connection per supplied string and returns a Boolean as Object, True only if each
    ''' supplied string could be opened.
    ''' </summary>
    Public Shared Function Init(MyConnectionString As String, Optional MyProxyConnectionString As String = "") As Object
        Try
            _connectionString = MyConnectionString
            _ProxyconnectionString = MyProxyConnectionString

            ' One connection object serves both tests; its string can be changed because it is
            ' closed after the first test.
            Dim TestCon As New SqlConnection
            TestCon.ConnectionString = _connectionString
            TestCon.Open()
            TestCon.Close()

            ' With an empty proxy string, only the primary test decides the result.
            If MyProxyConnectionString <> String.Empty Then
                Try
                    TestCon.ConnectionString = _ProxyconnectionString
                    TestCon.Open()
                    TestCon.Close()
                Catch ex As Exception
                    ' A proxy failure yields False even though the primary connection opened
                    ' successfully.
                    Call clsLogger.Add("Error in DatabaseInit - ProxyServer: " & ex.Message, True)
                    DB_Connected = False
                    Return False
                End Try
                DB_Connected = True
                Return True
            End If
            DB_Connected = True
            Return True
        Catch ex As Exception
            Call clsLogger.Add("Error in DatabaseInit: " & ex.Message, True)
            DB_Connected = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a fresh connection per call and fills a new DataTable from the query. On any failure
    ''' it logs, optionally shows a message and returns Nothing, so callers must check for Nothing
    ''' instead of catching exceptions.
    ''' </summary>
    Public Shared Function Return_Datatable(Select_anweisung As String, Optional USE_PROXY As Boolean = False)
        Dim mycon As New SqlConnection
        Try
            Dim da As SqlDataAdapter
            Dim dt As DataTable
            Dim sqlcmd As SqlCommand

            ' For example, USE_PROXY set to True with an empty proxy string still runs against the
            ' primary connection.
            If USE_PROXY And _ProxyconnectionString <> String.Empty Then
                mycon.ConnectionString = _ProxyconnectionString
            Else
                mycon.ConnectionString = _connectionString
            End If
            mycon.Open()
            sqlcmd = mycon.CreateCommand
            sqlcmd.CommandText = Select_anweisung
            da = New SqlDataAdapter(sqlcmd)
            dt = New DataTable
            ' Fill reads every row into memory before the connection is closed.
            da.Fill(dt)
            mycon.Close()
            Return dt
        Catch ex As Exception
            Call clsLogger.Add("Error in Return_Datatable: " & ex.Message, True)
            If GUI = True Then
                MsgBox("Unexpected Error in Return_Datatable: " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            End If
            Return Nothing
        Finally
            ' Runs on both paths; closing an already closed SqlConnection raises no error, so the
            ' earlier Close in the Try is harmless.
            mycon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True once ExecuteNonQuery completes, ignoring the affected row count, or False after
    ''' logging on any exception.
    ''' </summary>
    Public Shared Function Execute_non_Query(ExecuteCMD As String, Optional USE_PROXY As Boolean = False)
        Dim mycon As New SqlConnection
        Try
            Dim sqlcmd As SqlCommand

            If USE_PROXY And _ProxyconnectionString <> String.Empty Then
                mycon.ConnectionString = _ProxyconnectionString
            Else
                mycon.ConnectionString = _connectionString
            End If

            mycon.Open()
            sqlcmd = mycon.CreateCommand
            sqlcmd.CommandText = ExecuteCMD
            sqlcmd.ExecuteNonQuery()
            sqlcmd.Dispose()
            mycon.Close()
            Return True
        Catch ex As Exception
            Call clsLogger.Add("Error in Execute_non_Query: " & ex.Message, True)
            ' The failing statement text is logged after the message, with False as second
            ' argument unlike the line above.
            Call clsLogger.Add("SQL: " & ExecuteCMD, False)
            If GUI = True Then
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Unexpected Error in Execute_non_Query:")
            End If
            Return False
        Finally
            mycon.Close()
        End Try
    End Function

    ''' <summary>
    ''' Starts the command and returns at once; the primary connection is always used and the
    ''' outcome is reported only through the log, from the callback.
    ''' </summary>
    Public Shared Sub Execute_non_Query_Async(ExecuteCMD As String)
        Dim sqlcmd As SqlCommand = Nothing
        Dim mycon As New SqlConnection
        ' The command itself is passed as the state object, so the callback can end it and reach
        ' its connection.
        Dim asyncCallback As New AsyncCallback(AddressOf Execute_non_Query_Async_Callback)

        Try
            mycon.ConnectionString = _connectionString
            mycon.Open()
            sqlcmd = mycon.CreateCommand
            sqlcmd.CommandText = ExecuteCMD
            ' Once this call succeeds, closing the connection and disposing the command is left to
            ' the callback.
            sqlcmd.BeginExecuteNonQuery(asyncCallback, sqlcmd)
        Catch ex As Exception
            Call clsLogger.Add("Error in Execute_non_Query_Async: " & ex.Message, True)
            Call clsLogger.Add("SQL: " & ExecuteCMD, False)
            ' The command is still Nothing if opening the connection failed, so it is disposed
            ' only when it was created.
            If sqlcmd IsNot Nothing Then
                sqlcmd.Dispose()
            End If
            mycon.Close()
        End Try
    End Sub

    ' The command and its connection stay open until the command has finished here.
    Private Shared Sub Execute_non_Query_Async_Callback(result As IAsyncResult)
        Dim cmd = CType(result.AsyncState, SqlCommand)
        Try
            ' EndExecuteNonQuery rethrows any error raised by the statement, so such failures
            ' reach the Catch below.
            cmd.EndExecuteNonQuery(result)
            Call clsLogger.Add(String.Format("Finished executing Async database operation: {0}", cmd.CommandText), False)
        Catch ex As Exception
            Call clsLogger.Add("Error in Execute_non_Query_Async: " & ex.Message, True)
            Call clsLogger.Add("SQL: " & cmd.CommandText, False)
        Finally
            ' Runs on success and failure alike, releasing the connection opened in
            ' Execute_non_Query_Async.
            cmd.Connection.Close()
            cmd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows or
    ''' fails, so those two cases cannot be told apart from the result alone.
    ''' </summary>
    Public Shared Function Execute_Scalar(cmdscalar As String, Optional USE_PROXY As Boolean = False)
        Dim mycon As New SqlConnection
        Try
            Dim sqlcmd As SqlCommand
            Dim result As Object

            If USE_PROXY And _ProxyconnectionString <> String.Empty Then
                mycon.ConnectionString = _ProxyconnectionString
            Else
                mycon.ConnectionString = _connectionString
            End If

            mycon.Open()
            sqlcmd = mycon.CreateCommand
            sqlcmd.CommandText = cmdscalar
            result = sqlcmd.ExecuteScalar
            sqlcmd.Dispose()
            mycon.Close()
            Return result
        Catch ex As Exception
            Call clsLogger.Add("Error in Execute_Scalar: " & ex.Message, True)
            Call clsLogger.Add("SQL: " & cmdscalar, False)
            If GUI = True Then
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Unexpected Error in Execute_non_Query:")
            End If
            Return Nothing
        Finally
            mycon.Close()
        End Try
    End Function

End Class
