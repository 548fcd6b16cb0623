' Reads product settings from INI files and the registry, creates a late-bound
' application-property object per product, and runs the M-Pesa counter setup and payment flow.
' InitApplicationPrep must run before OverRideDealerinfo, which calls into objAP. InitPayConnect
' fills the shared commonFn state (counter name, MAC, product, server and offline flags) that
' PerformTransaction and ExecuteScripts later read. Both public entry points register the counter
' when its table is empty, show the configuration dialog, and return commonFn.Res as the dialogs
' leave it.
Imports System.Data
Imports System.Net.NetworkInformation
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Module modApplicationPropertyInit_dotNet
    ''' <summary>
    ''' Holds whichever COM object InitApplicationPrep last created; OverRideDealerinfo calls into
    ''' it late-bound, so it stays Nothing until a recognised product name is passed.
    ''' </summary>
    Public objAP As Object
    Private regKey As RegistryKey

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" _
    (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As Text.StringBuilder, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' The buffer is filled with 255 spaces, and the result is cut to that size and trimmed. A
    ''' missing key therefore yields an empty string, because the default passed is "".
    ''' </summary>
    Private Function readIniValue(iniPath As String, ByVal section As String, ByVal key As String) As String
        Dim ret As New StringBuilder(255)
        ret.Append(Space(255))
        Dim size As Integer = ret.Capacity
        ' Any casing of PASSWORD is looked up under the key pwassword instead.
        If key.ToUpper = "PASSWORD" Then
            key = "pwassword"
        End If
        Dim def As String = ""
        GetPrivateProfileString(section, key, def, ret, size, iniPath)
        Return Trim(Left(ret.ToString(), size))
    End Function

    ''' <summary>
    ''' Drops the last five characters of the base directory, so "C:\App\Bin\" becomes "C:\App". The
    ''' INI and auth.cfg paths are built on this parent folder.
    ''' </summary>
    Private prodpath As String = AppDomain.CurrentDomain.BaseDirectory.Substring(0, AppDomain.CurrentDomain.BaseDirectory.Length - 5)
    ''' <summary>
    ''' Names outside the listed cases create nothing and leave objAP as it was.
    ''' </summary>
    Public Sub InitApplicationPrep(propProdName As Object)
        Select Case propProdName
            Case "RPOS7"
                objAP = CreateObject("RPOS7.ApplicationProperty")
            Case "RPOS6", "RPOS6.5", "RPOS"
                objAP = CreateObject("RPOS6.ApplicationProperty")
            Case "DE", "DE6"
                objAP = CreateObject("DE.ApplicationProperty")
        End Select
    End Sub


    Public Sub DestroyApplicationPrep()
        objAP = Nothing
    End Sub
    Public Function GetPrdName_AppProperty() As String
        Dim prdName As String = readIniValue(prodpath & "\localdata.ini", "LOCAL", "ProductName")
        Return prdName
    End Function

    ''' <summary>
    ''' An empty pname reads auth.cfg beside the product folder. RPOS7, RPOS6, NT and DE take the
    ''' folder from that product's value under HKCU\Software\&lt;assembly company name&gt;.
    ''' </summary>
    Public Sub OverRideDealerinfo(ByVal pname As String)
        Dim authFilePath As String = ""
        Dim DealerId, DealerName, ContactNumber, ContactMailId, Website, HelpDocumentLink, ShortName As String
        Dim companyname As String = Trim(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).CompanyName)
        If pname = "" Then
            authFilePath = prodpath & "\auth.cfg"
        ElseIf pname = "RPOS7" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If regKey IsNot Nothing Then
                authFilePath = regKey.GetValue("RPOS7PATH") & "\auth.cfg"
            End If
        ElseIf pname = "RPOS6" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If regKey IsNot Nothing Then
                authFilePath = regKey.GetValue("RPOSPATH") & "\auth.cfg"
            End If
        ElseIf pname = "NT" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If regKey IsNot Nothing Then
                authFilePath = regKey.GetValue("NTPATH") & "\auth.cfg"
            End If
        ElseIf pname = "DE" Then
            regKey = Registry.CurrentUser.OpenSubKey("Software\" & companyname, True)
            If regKey IsNot Nothing Then
                authFilePath = regKey.GetValue("DEPATH") & "\auth.cfg"
            End If
        End If
        ' regKey is module-level, so it is closed here once, after whichever branch opened it.
        If regKey IsNot Nothing Then regKey.Close()

        ' When no branch matched, authFilePath stays "" and this test fails, so no dealer data is
        ' pushed.
        If System.IO.File.Exists(authFilePath) Then
            DealerId = readIniValue(authFilePath, "DEALER", "DealerId")
            DealerName = readIniValue(authFilePath, "DEALER", "DealerName")
            ContactNumber = readIniValue(authFilePath, "DEALER", "ContactNumber")
            ContactMailId = readIniValue(authFilePath, "DEALER", "ContactMailId")
            Website = readIniValue(authFilePath, "DEALER", "Website")
            HelpDocumentLink = readIniValue(authFilePath, "DEALER", "HelpDocumentLink")
            ShortName = readIniValue(authFilePath, "DEALER", "ShortName")
            ' Throws if objAP was never created by InitApplicationPrep; the exception is not
            ' caught here.
            objAP.OverRideDealerContactInfo(DealerId, DealerName, ContactNumber, ContactMailId, Website, HelpDocumentLink, ShortName)
        End If
    End Sub

End Module
Public Class mpesaIntegrationClass

    Public response As String
    Public server As String
    Public offline As String

    Private type As String
    Private CounterName As String
    Private MacId As String

    ''' <summary>
    ''' Only a TxnType of "wallet" does anything. Any other type returns the empty result set just
    ''' above.
    ''' </summary>
    Public Function PerformTransaction(ByVal jsonIp As String) As String

        commonFn.Res = ""

        Try

            Dim request = JObject.Parse(jsonIp)
            commonFn.init(jsonIp)
            Dim conc As classConnection
            If request.SelectToken("TxnType") = "wallet" Then
                ' Flags are compared as exact lowercase text: a non-server counter that is offline
                ' uses the connection built with the extra True argument.
                If commonFn.IsServer = "false" And commonFn.IsOffline = "true" Then
                    conc = New classConnection(commonFn.PrdName, True)
                Else
                    conc = New classConnection(commonFn.PrdName)
                End If
                ' An empty config table means this counter was never registered, so its row is
                ' inserted before the configuration dialog opens.
                If conc.GetDataTable("select * from mpesa_intg_dtl", Nothing).Rows.Count = 0 Then
                    ExecuteScripts(commonFn.PrdName, True)
                    Dim frm As New TerminalConfig
                    frm.ShowDialog()
                    If commonFn.Res.ToLower.Contains("failed") Then
                        PerformTransaction = commonFn.Res
                        Exit Function
                    End If
                End If
                Dim pmtfrm As New paymentFrm
                ' The amount comes from the request and is locked so the payment form cannot
                ' change it.
                pmtfrm.amountText.Text = request.SelectToken("Amount")
                pmtfrm.amountText.Enabled = False
                pmtfrm.ShowDialog()

            End If

        Catch exp As Exception
            ' Errors are logged and swallowed, and the caller still gets whatever commonFn.Res
            ' holds.
            ErrorHandler.WriteErrorLog(exp.Message, False, "mpesaIntegrationClass", "", True)
        End Try

        Return commonFn.Res


    End Function
    ''' <summary>
    ''' The commonFn values stored here are what PerformTransaction and ExecuteScripts rely on, so
    ''' this must run first for a session.
    ''' </summary>
    Public Function InitPayConnect(ByVal RequestPhrase As String) As String

        commonFn.Res = ""

        Try
            Dim obj As JObject = JObject.Parse(RequestPhrase)
            type = obj.SelectToken("IntegrationType")
            CounterName = obj.SelectToken("CounterName")
            commonFn.cntrName = CounterName
            MacId = obj.SelectToken("MacID")
            commonFn.mac = MacId
            commonFn.PrdName = obj.SelectToken("ProductName")
            server = obj.SelectToken("IsServer")
            offline = obj.SelectToken("IsOffline")
            commonFn.IsServer = obj.SelectToken("IsServer")
            commonFn.IsOffline = obj.SelectToken("IsOffline")
            commonFn.IsConfigEdit = obj.SelectToken("IsConfigEdit")
            ' The application object and connection settings are initialised for the product
            ' before any classConnection is built.
            modApplicationPropertyInit_dotNet.InitApplicationPrep(commonFn.PrdName)
            common_connection.initializeConnectionObject(commonFn.PrdName)
            Dim conc As classConnection
            If commonFn.IsServer = "false" And commonFn.IsOffline = "true" Then
                conc = New classConnection(commonFn.PrdName, True)
            Else
                conc = New classConnection(commonFn.PrdName)
            End If

            ' With IsConfigEdit "1", all saved rows are deleted, so the row check below finds none
            ' and reruns registration and the dialog.
            If commonFn.IsConfigEdit = "1" Then
                'execute query for deletion
                conc.ExecuteQryUHE("delete from mpesa_intg_dtl", True)

            End If
            Dim dt As DataTable = conc.GetDataTable("select * from sys.tables where name = 'MPESA_INTG_DTL'", Nothing)

            Dim connCheck As classConnection

            If commonFn.IsServer = "false" And commonFn.IsOffline = "true" Then
                connCheck = New classConnection(commonFn.PrdName, True)
            Else
                connCheck = New classConnection(commonFn.PrdName)
            End If

            Dim dtQuery As DataTable = connCheck.GetDataTable("select * from mpesa_intg_dtl", Nothing)

            If dtQuery.Rows.Count = 0 Then

                ExecuteScripts(commonFn.PrdName, True)
                Dim frm As New TerminalConfig
                frm.ShowDialog()
            End If
            ' A dialog outcome containing "failed" in any case is returned at once.
            If commonFn.Res.ToLower.Contains("failed") Then
                InitPayConnect = commonFn.Res
                Exit Function
            End If

        Catch exp As Exception

            ErrorHandler.WriteErrorLog(exp.Message, False, "mpesaIntegrationClass", "", False)
        End Try

        Return commonFn.Res

    End Function
    Public Function ConfigureDevice(ByVal RequestPhrase As String) As String
        ' The counter's device is its M-Pesa terminal: configuring it again is InitPayConnect with
        ' the saved configuration cleared.
        Dim obj As JObject = JObject.Parse(RequestPhrase)
        ' Set as the string "1" because InitPayConnect compares it as text.
        obj("IsConfigEdit") = "1"
        Return InitPayConnect(obj.ToString())
    End Function


    Private Sub ExecuteScripts(ByVal DbName As String, ByVal isTableCreated As Boolean)
        Try
            initializeConnectionObject(DbName)
            Dim conc As classConnection, conCount As classConnection
            If commonFn.IsServer = "false" And commonFn.IsOffline = "true" Then
                conc = New classConnection(DbName, True)
                conCount = New classConnection(DbName, True)
            Else
                conc = New classConnection(DbName)
                conCount = New classConnection(DbName)
            End If

            ' Single quotes in the counter name and MAC are doubled, so O'Brien is stored as
            ' O''Brien inside the SQL literal.
            conCount.ExecuteQryUHE("insert into MPESA_INTG_DTL(MPID_COUNTER_NAME,MPID_MACID) values('" & Replace(commonFn.cntrName, "'", "''") & "','" & Replace(commonFn.mac, "'", "''") & "')", True)
            conc.closeConnection()
            conCount.closeConnection()

        Catch exp As Exception

            ' Failures are only logged, so callers go on to show the configuration dialog even
            ' when the insert failed.
            ErrorHandler.WriteErrorLog(exp.Message, False, "mpesaIntegrationClass", "", False)
        End Try

    End Sub

 
End Class
