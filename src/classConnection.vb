' Wraps one database connection and runs queries, commands, stored procedures and transactions on
' it, against either an OLE DB or a SQL Server provider. Each data method reads the encrypted
' local "sqltype" setting through fndecrypt and getLocalData, and builds an OleDb command when it
' reads "localdb" (any case) or a SqlClient command otherwise. All methods share the late-bound
' SQLCONN field, which the DB property fills through getConnection. Most methods open the
' connection when it is closed and close it afterwards. Callers keep it open across calls by
' passing boolClosecon False or a transaction from BeginTransaction, then finishing with
' CommitTransaction or RollbackTransaction and closeConnection.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb

Class classConnection

    ''' <summary>
    ''' Late-bound connection shared by every method, so it holds whichever provider's connection
    ''' getConnection supplies; calls such as state, open and begintransaction on it are resolved at
    ''' run time.
    ''' </summary>
    Private SQLCONN
    Dim _dbName As String
    Dim IsOffline As Boolean = False
    Dim ApplicationName As String = ""
    Public Sub New(ByVal DBNAME As String)
        DB = DBNAME
    End Sub

    Public Sub New(ByVal DBNAME As String, ByVal offline As Boolean)
        ' IsOffline and ApplicationName are set before DB because the DB setter reads both when it
        ' calls getConnection; reversing the order would pass the default values instead.
        IsOffline = offline
        DB = DBNAME
    End Sub

    Public Sub New(ByVal DBNAME As String, ByVal offline As Boolean, ByVal AppName As String)
        IsOffline = offline
        ApplicationName = AppName
        DB = DBNAME
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing after a failure. With a transaction
    ''' the error is shown and rethrown so the caller can roll back; without one it is shown, logged
    ''' and the connection is closed.
    ''' </summary>
    Friend Function GetValueFromTbl(ByVal strQry As String, Optional ByVal boolClosecon As Boolean = True, Optional ByRef trans As Object = Nothing, Optional ByVal commandTimeout As Integer = 30) As Object
        Dim output As Object = Nothing
        Try
            If SQLCONN.State = ConnectionState.Closed Then SQLCONN.Open()
            Dim SQLCOM
            If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
                SQLCOM = New OleDbCommand(strQry, SQLCONN)
            Else
                SQLCOM = New SqlCommand(strQry, SQLCONN)
            End If
            If trans IsNot Nothing Then
                ' The transaction is attached before execution so the command runs inside it on
                ' the shared connection.
                SQLCOM.transaction = trans
            End If
            SQLCOM.CommandTimeout = commandTimeout
            output = SQLCOM.ExecuteScalar
            If boolClosecon = True Then
                SQLCONN.Close()
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "ModCommon", "GetValueFromTbl", True)
            MsgBox(ex.Message)
            If trans IsNot Nothing Then
                Throw ex
            Else
                SQLCONN.Close()
            End If
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Errors are logged and never rethrown, so a caller cannot tell success from failure. A
    ''' SqlException's log entry also carries the query text.
    ''' </summary>
    Friend Sub ExecuteQry(ByVal strQry As String, Optional ByVal boolClosecon As Boolean = True, Optional ByRef trans As Object = Nothing, Optional ByVal commandTimeout As Integer = 30000)

        Try
            If SQLCONN.State = ConnectionState.Closed Then SQLCONN.Open()
            Dim SQLCOM
            If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
                SQLCOM = New OleDbCommand(strQry, SQLCONN)
            Else
                SQLCOM = New SqlCommand(strQry, SQLCONN)
            End If
            SQLCOM.CommandTimeout = commandTimeout
            If trans IsNot Nothing Then
                SQLCOM.transaction = trans
            End If
            SQLCOM.ExecuteNonQuery()
            If boolClosecon = True Then
                SQLCONN.Close()
            End If
        Catch ex As SqlException
            WriteErrorLog(ex.Message + vbCrLf + "Query : " + strQry, True, "ModCommon", "ExecuteQry", True)
        Catch ex2 As Exception
            WriteErrorLog(ex2.Message, True, "ModCommon", "ExecuteQry", True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a command with no transaction and the provider's default timeout; on any error the
    ''' connection is closed before the error is logged.
    ''' </summary>
    Friend Sub ExecuteQryUHE(ByVal strQry As String, Optional ByVal boolClosecon As Boolean = True)
        Try
            If SQLCONN.State = ConnectionState.Closed Then SQLCONN.Open()
            Dim SQLCOM
            If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
                SQLCOM = New OleDbCommand(strQry, SQLCONN)
            Else
                SQLCOM = New SqlCommand(strQry, SQLCONN)
            End If
            SQLCOM.ExecuteNonQuery()
            If boolClosecon = True Then
                SQLCONN.Close()
            End If
        Catch ex2 As Exception
            SQLCONN.Close()
            WriteErrorLog(ex2.Message, True, "ModCommon", "ExecuteQry", True)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a view over the table from GetDataTable, so it shares that method's open and close
    ''' handling and its timeout.
    ''' </summary>
    Friend Function GetDataView(ByVal strQry As String) As DataView
        Dim ds As DataView
        Try
            ds = New DataView(GetDataTable(strQry))
            Return ds
        Catch ex As Exception
            MsgBox("GetDataTable : " + ex.Message)
            If SQLCONN.state = ConnectionState.Open Then
                SQLCONN.Close()
            End If
            WriteErrorLog(ex.Message, True, "ModCommon", "GetDataTable", True)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' On success the connection is closed, unless a transaction is passed. Returns Nothing on
    ''' failure, so callers must check before using the table.
    ''' </summary>
    Friend Function GetDataTable(ByVal strQry As String, Optional ByVal trans As Object = Nothing) As DataTable
        Dim dt As DataTable
        Dim SQLCMD As Object
        Dim SQLDA As Object = Nothing
        Try
            If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
                If SQLCONN.State = ConnectionState.Closed Then
                    SQLCONN.Open()
                End If
                SQLCMD = New OleDbCommand(strQry, SQLCONN)
                SQLDA = New OleDbDataAdapter()
            Else
                If SQLCONN.State = ConnectionState.Closed Then
                    SQLCONN.Open()
                End If
                SQLCMD = New SqlCommand(strQry, SQLCONN)
                ' Only the SQL Server branch gets this long timeout; the OleDb command keeps its
                ' provider default.
                SQLCMD.CommandTimeout = 150000
                SQLDA = New SqlDataAdapter()
            End If
            ' Assigned even when trans is Nothing, which leaves the command outside any
            ' transaction.
            SQLCMD.transaction = trans
            dt = New DataTable
            SQLDA.SelectCommand = SQLCMD
            SQLDA.Fill(dt)
            ' With a transaction the connection stays open so the transaction remains usable for
            ' later calls.
            If trans Is Nothing Then SQLCONN.Close()
            Return dt
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsConnection", "GetDataTable Function", True)
            SQLCONN.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls the procedure named Spname and writes its output parameters back into the same
    ''' dictionary entries. On any failure every output entry is set to a message starting with
    ''' "2##", for example "2##Stored Procedure Execution Failed : spSave. Please check the
    ''' datalayer error log."
    ''' </summary>
    Friend Sub ExecuteStoredProcedure(ByVal Spname As String, ByVal param As Dictionary(Of String, String), ByRef output As Dictionary(Of String, String), Optional ByVal commandTimeout As Integer = 1000000)
        Try
            If SQLCONN.State = ConnectionState.Closed Then SQLCONN.Open()
            Dim SQLCOM
            If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
                SQLCOM = New OleDbCommand("", SQLCONN)
            Else
                SQLCOM = New SqlCommand()
                SQLCOM.Connection = SQLCONN
            End If
            SQLCOM.CommandType = CommandType.StoredProcedure
            SQLCOM.CommandText = Spname
            SQLCOM.CommandTimeout = commandTimeout
            ' The keys are copied first because the loop after execution reassigns values in
            ' output, and enumerating a copy keeps that reassignment away from the dictionary's
            ' own key collection.
            Dim PropertyNames As List(Of [String]) = New List(Of [String])(output.Keys)
            For Each pair As KeyValuePair(Of String, String) In param
                ' Every input value is sent as an Int32 (SqlDbType.Int), so each string must convert to
                ' an integer.
                SQLCOM.Parameters.AddWithValue(pair.Key, pair.Value).DbType = DbType.Int32
            Next

            For Each pair As KeyValuePair(Of String, String) In output
                ' Each output parameter is a string of up to 200 characters (NVarChar(200)).
                Dim parm = SQLCOM.CreateParameter()
                parm.ParameterName = pair.Key
                parm.DbType = DbType.String
                parm.Size = 200
                parm.Direction = ParameterDirection.Output
                SQLCOM.Parameters.Add(parm)
            Next
            SQLCOM.ExecuteNonQuery()

            For Each PropertyName As [String] In PropertyNames
                output(PropertyName) = SQLCOM.Parameters.Item(PropertyName).Value
            Next

            Exit Sub
        Catch ex As SqlException
            WriteErrorLog(ex.Message, True, "ModCommon", "ExecuteStoredProcedure", False)
            Dim PropertyNames As List(Of [String]) = New List(Of [String])(output.Keys)
            For Each PropertyName As [String] In PropertyNames
                output(PropertyName) = "2##Stored Procedure Execution Failed : " + Spname + ". Please check the datalayer error log."
            Next
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "ModCommon", "ExecuteStoredProcedure", False)
            Dim PropertyNames As List(Of [String]) = New List(Of [String])(output.Keys)
            For Each PropertyName As [String] In PropertyNames
                output(PropertyName) = "2##Stored Procedure Execution Failed : " + Spname + ". Please check the datalayer error log."
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Always uses an OleDb command regardless of the "sqltype" setting. The connection must stay
    ''' open while the returned reader is read, so it is closed only on failure.
    ''' </summary>
    Friend Function GetDatareader(ByVal strQry As String, Optional ByVal trans As Object = Nothing) As OleDbDataReader
        Dim ds As OleDbDataReader
        Try
            If SQLCONN.State = ConnectionState.Closed Then
                SQLCONN.Open()
            End If
            ds = New OleDbCommand(strQry, SQLCONN).ExecuteReader
            Return ds
        Catch ex As Exception
            WriteErrorLog(ex.Message, True, "clsConnection", "GetDataTable Function", True)
            SQLCONN.Close()
            Return Nothing
        End Try
    End Function

    Public Declare Function GetExitCodeProcess Lib "kernel32" (
            ByVal hProcess As Int64, ByVal lpExitCode As Int64) _
        As Int64

    Const PROCESS_QUERY_INFORMATION As Int32 = 1024
    ''' <summary>
    ''' Starts the file in a hidden window and returns True once the process is launched; returns
    ''' False when the path does not exist, and rethrows any start-up exception.
    ''' </summary>
    Public Function ShellAndWait(
            ByVal ExeFullPath As String,
            Optional ByVal TimeOutValue As Long = 0) As Boolean
        Try
            If File.Exists(ExeFullPath) Then
                Dim PInfo As ProcessStartInfo = New ProcessStartInfo(ExeFullPath)
                PInfo.WindowStyle = ProcessWindowStyle.Hidden
                Process.Start(PInfo)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Joins the first column of every row, each followed by a comma: rows 5 and 7 give "5,7,", and
    ''' no rows give "".
    ''' </summary>
    Friend Function QryArrValues(Qry As String) As String
        Dim ReturnVal As String = ""
        Dim dt As DataTable = GetDataTable(Qry)
        For i = 0 To dt.Rows.Count - 1
            ReturnVal = ReturnVal + Convert.ToString(dt.Rows(i)(0)) + ","
        Next
        Return ReturnVal
    End Function

    ''' <summary>
    ''' Opens the connection if needed and returns the provider's transaction object; pass it as
    ''' trans to the other methods and finish it with CommitTransaction or RollbackTransaction.
    ''' </summary>
    Friend Function BeginTransaction()
        If SQLCONN.state = ConnectionState.Closed Then
            SQLCONN.open()
        End If
        Return SQLCONN.begintransaction
    End Function

    Function closeConnection()
        If SQLCONN.state = ConnectionState.Open Then
            SQLCONN.close()
        End If
    End Function
    Friend Sub CommitTransaction(ByRef TransactionObj As Object)
        TransactionObj.commit()
    End Sub


    Friend Sub RollbackTransaction(ByRef TransactionObj As Object)
        TransactionObj.rollback()
    End Sub

    ''' <summary>
    ''' Returns an empty command of the configured provider bound to the shared connection; the
    ''' caller sets its text and parameters and manages opening the connection.
    ''' </summary>
    Function getCommand() As Object
        Dim SQLCMD As Object
        If fndecrypt(getLocalData("sqltype", "LOCAL")).ToString.ToLower = "localdb" Then
            SQLCMD = New OleDbCommand
        Else
            SQLCMD = New SqlCommand
        End If
        SQLCMD.Connection = SQLCONN
        Return SQLCMD
    End Function

    Friend Property DB() As String
        Get
            Return _dbName
        End Get
        Set(ByVal value As String)
            ' getConnection runs only when the name changes, so setting the same name again keeps
            ' the current connection.
            If value <> DB Then
                _dbName = value
                If IsOffline = False Then
                    getConnection(DB, SQLCONN, False, ApplicationName)
                Else
                    getConnection(DB, SQLCONN, True, ApplicationName)
                End If
            End If
        End Set
    End Property
End Class
