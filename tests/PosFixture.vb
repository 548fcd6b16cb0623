Imports System.Data.SqlClient
Imports System.Net
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The POS around the library, as the tests see it: its install folder with localdata.ini, the
' SQL Server and gateway stand-ins on ports of their own, and the proxy that reaches the gateway.
Public Class PosFixture
    Implements IDisposable

    Public Const MerchantId As String = "600200", SpId As String = "SP600200", SpPassword As String = "Test#Pwd1"
    Const SqlPort As Integer = 14331, GatewayPort As Integer = 18081
    Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "mpesa-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly Settings As New Dictionary(Of String, String) From {
        {"username", "sa"}, {"pwassword", "Pos@2026"}, {"datasourcename", "127.0.0.1," & SqlPort},
        {"sqltype", "sqlserver"}, {"instype", "server"}, {"clientdatasourcename", "127.0.0.1," & SqlPort}}
    ReadOnly servers As New List(Of Process)
    ReadOnly previousPath As Object

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "localdata.ini"), "[LOCAL]" & vbCrLf &
            String.Concat(Settings.Select(Function(s) s.Key & "=" & ModEncrypt.fnencrypt(s.Value, "lambent") & vbCrLf)))
        Dim key = Registry.CurrentUser.CreateSubKey("Software\Evvevo")
        previousPath = key.GetValue("RPOS7PATH")
        key.SetValue("RPOS7PATH", Folder)
        Dim stubs = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs"))
        Start(IO.Path.Combine(stubs, "sqlserver.py"), SqlPort, Folder)
        Start(IO.Path.Combine(stubs, "gateway.py"), GatewayPort, IO.Path.Combine(Folder, "RPOS7.db"), MerchantId, SpId, SpPassword)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & GatewayPort)
        Query("select 1")
    End Sub

    Private Sub Start(script As String, port As Integer, ParamArray args As String())
        servers.Add(Process.Start(New ProcessStartInfo("python3", """" & script & """ " & port & " " & String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False}))
        For i = 1 To 50
            Try
                Using client As New Sockets.TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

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

    ' The customer approves the pending request of a phone number on the phone.
    Public Function Approve(msisdn As String, Optional delay As Integer = 0) As String
        Dim request = WebRequest.Create("http://127.0.0.1:" & GatewayPort & "/phone/approve?msisdn=" & msisdn & "&delay=" & delay)
        request.Method = "POST"
        request.Proxy = Nothing
        request.ContentLength = 0
        Using answer = request.GetResponse(), reader As New IO.StreamReader(answer.GetResponseStream())
            Return Newtonsoft.Json.Linq.JObject.Parse(reader.ReadToEnd())("mpesa_trans_id").ToString()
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
