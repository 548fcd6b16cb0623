Imports System.Data.SqlClient
Imports System.Net
Imports Microsoft.Win32
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

<CollectionDefinition("POS")>
Public Class PosCollection
    Implements ICollectionFixture(Of PosFixture)
End Class

' The POS around the library, as the tests see it: its install folder with localdata.ini, the
' SQL Server and gateway stand-ins on ports of their own, and the proxy that reaches the gateway.
Public Class PosFixture
    Implements IDisposable

    Public Const MerchantId As String = "600200", SpId As String = "SP600200", SpPassword As String = "Test#Pwd1"
    Const SqlPort As Integer = 14331, GatewayPort As Integer = 18081
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "mpesa-tests-" & Process.GetCurrentProcess().Id)
    ReadOnly Settings As New Dictionary(Of String, String) From {
        {"username", "sa"}, {"pwassword", "Pos@2026"}, {"datasourcename", "127.0.0.1," & SqlPort},
        {"sqltype", "sqlserver"}, {"instype", "server"}, {"clientdatasourcename", "127.0.0.1," & SqlPort}}
    Public Shared ReadOnly Stubs As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
    ReadOnly servers As New List(Of Process)
    ReadOnly previousPath As Object

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "localdata.ini"), "[LOCAL]" & vbCrLf &
            String.Concat(Settings.Select(Function(s) s.Key & "=" & ModEncrypt.fnencrypt(s.Value, "lambent") & vbCrLf)))
        Dim key = Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        previousPath = key.GetValue("RPOS7PATH")
        key.SetValue("RPOS7PATH", Folder)
        Start(IO.Path.Combine(Stubs, "sqlserver.py"), SqlPort, Folder)
        Start(IO.Path.Combine(Stubs, "gateway.py"), GatewayPort, IO.Path.Combine(Folder, "RPOS7.db"), MerchantId, SpId, SpPassword)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & GatewayPort)
        Query("select 1")
    End Sub

    Private Sub Start(script As String, port As Integer, ParamArray args As String())
        If Listening(port) Then Throw New InvalidOperationException("port " & port & " is taken: a stand-in of an earlier run still runs?")
        servers.Add(Process.Start(New ProcessStartInfo("python3", """" & script & """ " & port & " " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}))
        For i = 1 To 50
            If Listening(port) Then Return
            Threading.Thread.Sleep(200)
        Next
    End Sub

    Private Shared Function Listening(port As Integer) As Boolean
        Try
            Using client As New Sockets.TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As Sockets.SocketException
            Return False
        End Try
    End Function

    ' Reads or writes the POS database as the POS and its other programs do.
    Public Function Query(sql As String) As DataTable
        Using con As New SqlConnection("User id=sa;password=x;Initial Catalog=RPOS7;data source=127.0.0.1," & SqlPort), adapter As New SqlDataAdapter(sql, con)
            Dim table As New DataTable
            adapter.Fill(table)
            Return table
        End Using
    End Function

    ' A clean POS: no counter configured, no licensed till, no payment queued or recorded.
    Public Sub Reset()
        For Each table In {"MPESA_INTG_DTL", "MPESA_PROCESS_QUEUE", "med_addon_lic_user_dtl", "MED_DIGITAL_TRAN_HISTORY"}
            Query("delete from " & table)
        Next
    End Sub

    ' The POS's requests, as JSON.
    Public Shared Function Request(counter As String, Optional edit As String = "0") As String
        Return New JObject From {{"IntegrationType", "MPESA"}, {"CounterName", counter}, {"MacID", "00-1A-2B-3C-4D-5E"},
            {"ProductName", "RPOS7"}, {"IsServer", "true"}, {"IsOffline", "false"}, {"IsConfigEdit", edit}}.ToString()
    End Function

    Public Shared Function Payment(counter As String, amount As String, Optional type As String = "wallet") As String
        Return New JObject From {{"TxnType", type}, {"Amount", amount}, {"CounterName", counter}, {"ProductName", "RPOS7"},
            {"IsServer", "true"}, {"IsOffline", "false"}, {"Contact", ""}}.ToString()
    End Function

    ' The shop's owner fills Terminal Configuration in and clicks Configure.
    Public Shared Sub Configure(screen As Form, Optional password As String = SpPassword)
        PosSession.Fill(screen, "txtMID", MerchantId, "txtSPID", SpId, "txtSPPWD", password)
        PosSession.Click(screen, "config")
    End Sub

    ' The cashier types the customer's phone number in the payment screen and submits it.
    Public Shared Sub Submit(screen As Form, phone As String)
        PosSession.Fill(screen, "phText", phone)
        PosSession.Click(screen, "Button1")
    End Sub

    ' A counter set up through InitPayConnect, its till licensed for the M-Pesa add-on or not.
    Public Sub ConfigureCounter(counter As String, licensed As Boolean)
        If licensed Then Query("insert into med_addon_lic_user_dtl (user_name, prod_code, active) values ('" & counter & "', 714, 1)")
        Call New PosSession().Expect("TerminalConfig", Sub(f) Configure(f)).Run(Function(p) p.InitPayConnect(Request(counter)))
    End Sub

    ' The customer approves the pending request of a phone number on the phone.
    Public Function Approve(msisdn As String, Optional delay As Integer = 0) As String
        Dim request = WebRequest.Create("http://127.0.0.1:" & GatewayPort & "/phone/approve?msisdn=" & msisdn & "&delay=" & delay)
        request.Method = "POST"
        request.Proxy = Nothing
        request.ContentLength = 0
        Using answer = request.GetResponse(), reader As New IO.StreamReader(answer.GetResponseStream())
            Return JObject.Parse(reader.ReadToEnd())("mpesa_trans_id").ToString()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each server In servers
            server.Kill()
        Next
        Dim key = Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        If previousPath Is Nothing Then key.DeleteValue("RPOS7PATH", False) Else key.SetValue("RPOS7PATH", previousPath)
        IO.Directory.Delete(Folder, True)
    End Sub
End Class
