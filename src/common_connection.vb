Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Holds SQL settings read from localdata.ini. initializeConnectionObject must run first, because
''' getConnection and getConnectionString build their connection strings from these module fields.
''' </summary>
Module common_connection

    Private iniPath As String
    Private sql_username As String
    Private sql_password As String
    Private sql_datasource_name As String
    Private sql_type As String
    Private installation_type As String
    Private connection_string As String
    Private Client_datasource_name As String

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' con is late-bound and is replaced with a new connection. When offline is True, the client
    ''' data source is used instead of the server one.
    ''' </summary>
    Public Function getConnection(ByVal dbName As String, ByRef con As Object, Optional ByVal offline As Boolean = False, Optional ByVal ApplicationName As String = "") As Boolean
        Try
            Dim dsn As String
            If offline Then
                dsn = Client_datasource_name
            Else
                dsn = sql_datasource_name
            End If
            con = Nothing
            ' When sql_type has not been loaded, ToLower throws here, so the call is logged and
            ' returns False.
            If sql_type.ToLower = "localdb" Then
                con = New OleDb.OleDbConnection
                ' The localdb branch uses integrated security, so it ignores both dsn and the
                ' stored credentials.
                con.connectionString = "Provider=SQLNCLI11;Data Source=(localdb)\alrevio;Initial Catalog=" & dbName & ";Integrated Security=SSPI"
            Else
                con = New SqlClient.SqlConnection
                ' The Application Name segment is appended only when a name was passed.
                If ApplicationName = "" Then
                    con.connectionstring = "User id=" & sql_username & ";" & "password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & dsn & ""
                Else
                    con.connectionstring = "User id=" & sql_username & ";" & "password=" & sql_password & ";Initial Catalog=" & dbName & ";data source=" & dsn & ";Application Name=" & ApplicationName & ""
                End If
            End If
            If Not con Is Nothing Then
                con.open()
            End If
            getConnection = True
        Catch ex As Exception
            ' isError True makes WriteErrorLog try to launch the alert program; con may still
            ' refer to the connection that failed to open.
            WriteErrorLog(ex.Message, True, "common_connection", "getConnection", True)
            getConnection = False
        End Try
    End Function

    Public Function getConnectionString(ByVal DB_name As String, Optional ByVal env As String = "VB") As String
        Try
            Dim sqlconnstr As String
            ' env is compared after Trim and UCase, so "vb.net" also selects the SqlClient-style
            ' string.
            If Trim(UCase(env)) = "VB.NET" Then
                sqlconnstr = "User ID=" & sql_username & "; Password=" & sql_password & ";Initial Catalog=" & DB_name & ";Data Source=" & sql_datasource_name & ""
            ElseIf Trim(UCase(env)) = "VB" Then
                If sql_type = "localdb" Then
                    sqlconnstr = "Provider=SQLNCLI11;Data Source=(localdb)\alrevio;Integrated Security=SSPI;Initial Catalog=" & DB_name
                Else
                    sqlconnstr = "Provider=sqloledb.1;Persist Security Info=true; User id=" & sql_username & ";password=" & sql_password & ";Initial Catalog=" & DB_name & ";data source=" & sql_datasource_name & ""
                End If
            Else
                ' For any other env, this returns message text rather than a connection string, so
                ' callers cannot assume the result is usable.
                sqlconnstr = "environment variable is not valid"
            End If
            getConnectionString = sqlconnstr
        Catch ex As Exception
            MsgBox(ex.Message)
            getConnectionString = ""
        End Try
    End Function

    Public Function initializeConnectionObject(Optional ByVal pname As String = "") As Boolean
        Dim regkey As RegistryKey
        Dim companyName As String

        ' objAP is read here, so it must already be initialised; init calls InitApplicationPrep
        ' just before this method.
        If objAP.isMarketingPartner Or objAP.IsDealerShipProgram Then
            companyName = Trim(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).CompanyName)
        Else
            companyName = "Evvevo"
        End If


        ' An empty pname uses the ini next to the executable. Known names are matched after Trim
        ' and UCase, and "DE" and "DE6" share one registry value. An unmatched name leaves iniPath
        ' at whatever an earlier call set.
        If pname = "" Then
            iniPath = My.Application.Info.DirectoryPath & "\localdata.ini"
        ElseIf Trim(UCase(pname)) = "RPOS7" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\" + companyName, True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("RPOS7PATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "RPOS6" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\" + companyName, True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("RPOSPATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "NT" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("NTPATH") & "\localdata.ini"
            End If
        ElseIf Trim(UCase(pname)) = "DE" Or Trim(UCase(pname)) = "DE6" Then
            regkey = Registry.CurrentUser.OpenSubKey("Software\Evvevo", True)
            If Not regkey Is Nothing Then
                iniPath = regkey.GetValue("DEPATH") & "\localdata.ini"
            End If
        End If
        If Not regkey Is Nothing Then regkey.Close()

        If IO.File.Exists(iniPath) Then
            ' Each stored value is passed through fndecrypt with its default key; a missing key
            ' reads as "", which fndecrypt returns unchanged.
            sql_username = fndecrypt(readIniValue(iniPath, "LOCAL", "username"))
            sql_password = fndecrypt(readIniValue(iniPath, "LOCAL", "password"))
            sql_datasource_name = fndecrypt(readIniValue(iniPath, "LOCAL", "datasourcename"))
            sql_type = fndecrypt(readIniValue(iniPath, "LOCAL", "sqltype"))
            installation_type = fndecrypt(readIniValue(iniPath, "LOCAL", "instype"))
            Client_datasource_name = fndecrypt(readIniValue(iniPath, "LOCAL", "clientdatasourcename"))
            initializeConnectionObject = True
        Else
            ' On a missing file, the earlier field values stay in place and the method returns
            ' False.
            MsgBox("Product license information not available!")
            initializeConnectionObject = False
        End If
    End Function

    Public Function getLocalData(ByVal key As String, Optional ByVal section As String = "LOCAL") As Object
        Try
            ' Reads from the iniPath set by the last initializeConnectionObject call, and returns
            ' the value without decrypting it.
            getLocalData = readIniValue(iniPath, section, key)
        Catch ex As Exception
            MsgBox(ex.Message)
            getLocalData = Nothing
        End Try
    End Function

    Public Function readIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim value As StringBuilder
        Dim lSize As Integer
        ' The 255-character buffer limits each value read; Trim removes the padding and
        ' surrounding spaces.
        value = New StringBuilder(255)
        value.Append(Space(255))
        lSize = value.Capacity
        ' A key named PASSWORD, in any case, is looked up under the literal key name "pwassword"
        ' instead.
        If key.ToUpper() = "PASSWORD" Then
            key = "pwassword"
        End If
        GetPrivateProfileString(section, key, "", value, lSize, iniPath)
        readIniValue = Trim(Left(value.ToString(), lSize))
    End Function

    Public Function writeIniValue(ByVal iniPath As String, ByVal section As String, ByVal key As String, ByVal value As String) As String
        ' Writes to the path given by the caller, not to the stored iniPath.
        WritePrivateProfileString(section, key, value, iniPath)
    End Function

    Public Function setLocalData(ByVal key As String, ByVal value As String, Optional ByVal section As String = "LOCAL") As Boolean
        ' The API's Integer result converts to Boolean, so any nonzero result gives True.
        setLocalData = WritePrivateProfileString(section, key, value, iniPath)
    End Function

    ''' <summary>
    ''' Changes only the server data source used by later getConnection calls without offline set
    ''' and by getConnectionString; a later initializeConnectionObject call overwrites it.
    ''' </summary>
    Public Sub OverrideDatasourceName(ByVal insname As String)
        sql_datasource_name = insname
    End Sub

End Module
