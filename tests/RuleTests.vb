Imports Newtonsoft.Json.Linq

' The rules, branches and error paths that the jobs rest on.
<Collection("POS")>
Public Class RuleTests

    ReadOnly pos As PosFixture

    Public Sub New(fixture As PosFixture)
        pos = fixture
        pos.Reset()
    End Sub

    ''' <summary>
    ''' Counts every row of MPESA_INTG_DTL whatever the counter, so 0 means no counter row survived.
    ''' </summary>
    Private Function Counters() As Integer
        Return pos.Query("select * from MPESA_INTG_DTL").Rows.Count
    End Function

    <Fact>
    Public Sub RefusedOrCancelledConfigurationClearsTheCounters()
        Dim refused As New PosSession
        ' A wrong password makes the gateway refuse the configuration.
        Dim answer = refused.Expect("TerminalConfig", Sub(f) PosFixture.Configure(f, "wrong")).Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))
        Assert.Equal("Configuration Failed!", JObject.Parse(answer)("message").ToString())
        ' The message box shows exactly the JSON that is returned, and it is the only box.
        Assert.Equal(answer, refused.Messages.Single())
        ' The row written when the screen opened is removed again after the failure.
        Assert.Equal(0, Counters())

        ' F7 in the password field closes the screen without configuring.
        answer = New PosSession().Expect("TerminalConfig", Sub(f) PosSession.Press(f, "txtSPPWD", Keys.F7)).Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))
        Assert.Equal("Action cancelled by user!", JObject.Parse(answer)("message").ToString())
        Assert.Equal(0, Counters())

        ' The gateway does not answer.
        Dim proxy = Net.WebRequest.DefaultWebProxy
        ' Nothing listens on port 1, so every request through the default proxy fails to connect.
        ' The proxy setting is process-wide, so it is restored in Finally before any later test
        ' needs the gateway.
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:1")
        Try
            answer = New PosSession().Expect("TerminalConfig", Sub(f) PosFixture.Configure(f)).Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))
        Finally
            Net.WebRequest.DefaultWebProxy = proxy
        End Try
        Assert.Equal("Configuration Failed!", JObject.Parse(answer)("message").ToString())
        Assert.Equal(0, Counters())
    End Sub

    <Fact>
    Public Sub OtherTransactionTypesAreOnlyRecorded()
        ' For a type other than wallet no screen opens and the answer is an empty string, not
        ' JSON.
        Dim answer = New PosSession().Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "40", "card")))
        Assert.Equal("", answer)
        Assert.Equal("card", pos.Query("select MDTH_PAY_TYPE from MED_DIGITAL_TRAN_HISTORY").Rows.Cast(Of DataRow).Single()(0))
        ' The payment is recorded in history, but no counter row is created.
        Assert.Equal(0, Counters())
    End Sub

    <Fact>
    Public Sub GatewayRefusesThePaymentsOfAnUnlicensedTill()
        ' An unlicensed till can still be configured; the refusal comes only when it asks for a
        ' payment.
        pos.ConfigureCounter("TILL1", licensed:=False)
        Dim answer = JObject.Parse(New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000004")).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "60"))))
        Assert.Equal("failed", answer("status").ToString())
        Assert.Equal("Invalid auth token for this merchant", answer("message").ToString())
        ' A refused request leaves nothing in the process queue.
        Assert.Equal(0, pos.Query("select * from MPESA_PROCESS_QUEUE").Rows.Count)
    End Sub

    <Fact>
    Public Sub ApprovedPaymentCannotBeCancelledAndTheWaitGoesOn()
        pos.ConfigureCounter("TILL1", licensed:=True)
        Dim receipt As String = Nothing
        Dim session As New PosSession
        Dim answer = JObject.Parse(session.Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000005")).Expect("paymentFrm",
            Sub(f)
                ' Approve is called with delay 3 and Cancel is clicked right after; the
                ' expectation is one refusal box, and the wait then ends in success.
                receipt = pos.Approve("254711000005", delay:=3)
                PosSession.Click(f, "Button2")
            End Sub).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "70"))))
        Assert.Equal("Your payment is approved. You can't cancel the payment now!", session.Messages.Single())
        Assert.Equal({"success", receipt}, {answer("status").ToString(), answer("TxnId").ToString()})

        ' Cancel once the callback has come, before the screen's next poll has seen it.
        session = New PosSession
        answer = JObject.Parse(session.Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000007")).Expect("paymentFrm",
            Sub(f)
                receipt = pos.Approve("254711000007")
                ' Polls the queue every 50 ms until this phone's row is COMPLETED, so the cancel
                ' click lands after the callback has arrived. In that case no box is expected at
                ' all.
                While pos.Query("select * from MPESA_PROCESS_QUEUE where MPQ_STATUS = 'COMPLETED' and MPQ_MOBILE_NO = '254711000007'").Rows.Count = 0
                    Threading.Thread.Sleep(50)
                End While
                PosSession.Click(f, "Button2")
            End Sub).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "70"))))
        Assert.Empty(session.Messages)
        Assert.Equal({"success", receipt}, {answer("status").ToString(), answer("TxnId").ToString()})
    End Sub

    <Fact>
    Public Sub TimeOutKeepsWaitingWhenTheGatewayMayNotCancel()
        pos.ConfigureCounter("TILL1", licensed:=True)
        Dim receipt As String = Nothing
        ' The second step approves with delay 30; unlike the unanswered case in JobTests, the
        ' answer must be success with that receipt.
        Dim answer = JObject.Parse(New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000006")).Expect("paymentFrm", Sub(f) receipt = pos.Approve("254711000006", delay:=30)).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "75"))))
        Assert.Equal({"success", receipt}, {answer("status").ToString(), answer("TxnId").ToString()})
    End Sub

    <Fact>
    Public Sub PaymentCompletedJustAfterTheLastPollIsTaken()
        pos.ConfigureCounter("TILL1", licensed:=True)
        Dim receipt As String = Nothing
        Dim answer = JObject.Parse(New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000008")).Expect("paymentFrm",
            Sub(f) Threading.Tasks.Task.Run(
                Sub()
                    ' Inside Task.Run the step returns at once and the screen's thread keeps
                    ' running. The task reads the screen's private timeout field through
                    ' reflection and approves only once that field reaches 25.
                    Dim polls = f.GetType().GetField("timeout", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                    While CInt(polls.GetValue(f)) < 25
                        Threading.Thread.Sleep(50)
                    End While
                    receipt = pos.Approve("254711000008")
                End Sub)).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "85"))))
        Assert.Equal({"success", receipt}, {answer("status").ToString(), answer("TxnId").ToString()})
    End Sub

    <Fact>
    Public Sub SettingsDecipherToWhatThePosWrote()
        ' This reads the localdata.ini kept under stubs/pos, not the one the fixture writes, after
        ' turning slashes into backslashes.
        Dim ini = IO.Path.Combine(PosFixture.Stubs, "pos", "localdata.ini").Replace("/", "\")
        Dim read = Function(key As String) ModEncrypt.fndecrypt(common_connection.readIniValue(ini, "LOCAL", key)).ToString()
        ' The expected values belong to that file, with port 14330, which is not the fixture's
        ' SqlPort.
        Assert.Equal({"sa", "Pos@2026", "127.0.0.1,14330", "sqlserver", "server", "127.0.0.1,14330"},
                     {"username", "password", "datasourcename", "sqltype", "instype", "clientdatasourcename"}.Select(read))
        ' A key absent from the file deciphers to an empty string.
        Assert.Equal("", read("missing"))
    End Sub
End Class
