Imports Newtonsoft.Json.Linq

' One test for each job of the library, called as the POS calls it.
<Collection("POS")>
Public Class JobTests

    ''' <summary>
    ''' The fixture is shared by every class in the "POS" collection, and the assembly turns test
    ''' parallelization off, so these tests run one at a time against one database, one registry
    ''' path and one proxy setting.
    ''' </summary>
    ReadOnly pos As PosFixture

    Public Sub New(fixture As PosFixture)
        pos = fixture
        ' xUnit builds a new instance of this class for each test, so Reset runs before every test
        ' and each one starts with empty configuration, licence, queue and history tables.
        pos.Reset()
    End Sub

    <Fact>
    Public Sub InitPayConnectAddsTheNewCounterAndConfiguresIt()
        ' The rows are captured inside the step, before Configure is clicked, to show that the
        ' counter row exists as soon as the configuration screen is open.
        Dim rowsWhileOpen As DataTable = Nothing
        Dim answer = New PosSession().Expect("TerminalConfig",
            Sub(f)
                rowsWhileOpen = pos.Query("select MPID_COUNTER_NAME, MPID_MACID from MPESA_INTG_DTL")
                PosFixture.Configure(f)
            End Sub).Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))

        ' Single throws unless exactly one row exists, so a duplicate insert of the counter fails
        ' the test here as well.
        Assert.Equal("TILL1", rowsWhileOpen.Rows.Cast(Of DataRow).Single()(0))
        Assert.Equal("00-1A-2B-3C-4D-5E", rowsWhileOpen.Rows(0)(1))
        Assert.Equal("Configuration Successful!", JObject.Parse(answer)("message").ToString())
        ' Once configuration succeeds, the merchant ID typed into txtMID is expected to be stored
        ' as that counter's MPID_BUS_CODE.
        Assert.Equal(PosFixture.MerchantId, pos.Query("select MPID_BUS_CODE from MPESA_INTG_DTL where MPID_COUNTER_NAME = 'TILL1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TerminalConfigurationRegistersTheLicensedTillsAndSavesTheirTokens()
        ' Three tills carry the same licence code, and TILL3 has active 0; the assertions below
        ' expect rows for TILL1 and TILL2 only, even though the request names TILL1 alone.
        pos.Query("insert into med_addon_lic_user_dtl (user_name, prod_code, active) values ('TILL1', 714, 1), ('TILL2', 714, 1), ('TILL3', 714, 0)")
        ' The name of the focused control is recorded after each Enter press, to check how focus
        ' moves through the fields.
        Dim focus As New List(Of String)
        Dim answer = New PosSession().Expect("TerminalConfig",
            Sub(f)
                PosSession.Fill(f, "txtMID", PosFixture.MerchantId)
                ' Press invokes OnKeyDown through reflection, so the screen's KeyDown handlers run
                ' as they would for a real key press.
                PosSession.Press(f, "txtMID", Keys.Enter)
                focus.Add(f.ActiveControl.Name)
                PosSession.Fill(f, "txtSPID", PosFixture.SpId)
                PosSession.Press(f, "txtSPID", Keys.Enter)
                focus.Add(f.ActiveControl.Name)
                PosSession.Fill(f, "txtSPPWD", PosFixture.SpPassword)
                PosSession.Press(f, "txtSPPWD", Keys.Enter)
            End Sub).Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))

        ' Enter in txtMID is expected to move focus to txtSPID and then to txtSPPWD; Enter in
        ' txtSPPWD then submits without any click of config.
        Assert.Equal({"txtSPID", "txtSPPWD"}, focus)
        Assert.Equal("success", JObject.Parse(answer)("status").ToString())
        Dim tills = pos.Query("select MPID_COUNTER_NAME, MPID_AUTH_TOKEN, MPID_TS, MPID_HASH_PWD, MPID_SPID from MPESA_INTG_DTL order by MPID_COUNTER_NAME").Rows
        Assert.Equal({"TILL1", "TILL2"}, tills.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.All(tills.Cast(Of DataRow), Sub(r) Assert.NotEqual("", r(1).ToString()))
        ' Each licensed till gets its own token, so the two tokens must differ.
        Assert.NotEqual(tills(0)(1), tills(1)(1))
        ' The stored hash is expected to be the Base64 of SHA-256 over the UTF-8 bytes of SP ID,
        ' password and the row's MPID_TS joined with nothing between them, for example "SP600200"
        ' & "Test#Pwd1" & that timestamp.
        Assert.Equal(Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(PosFixture.SpId & PosFixture.SpPassword & tills(0)(2)))), tills(0)(3))
    End Sub

    <Fact>
    Public Sub PerformTransactionRecordsTheRequestAndOpensThePaymentScreenWithTheAmountLocked()
        ' amountEnabled starts as True, so the later check that it is False passes only if the
        ' step actually read the field.
        Dim amount As String = Nothing, amountEnabled As Boolean = True, requests As DataTable = Nothing
        ' Steps are dequeued in order: the counter has no configuration yet, so the configuration
        ' screen comes first and the payment screen second.
        Dim answer = New PosSession().Expect("TerminalConfig", Sub(f) PosFixture.Configure(f)).Expect("paymentFrm",
            Sub(f)
                amount = PosSession.Field(f, "amountText").Text
                amountEnabled = PosSession.Field(f, "amountText").Enabled
                ' Read while the payment screen is still open, which shows the request row is
                ' written before the user acts.
                requests = pos.Query("select MDTH_CTR_CODE, MDTH_PAY_TYPE, MDTH_TXNID, MDTH_TRAN_AMOUNT from MED_DIGITAL_TRAN_HISTORY")
                PosSession.Click(f, "Button2")
            End Sub).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "120")))

        Assert.Equal("120", amount)
        Assert.False(amountEnabled)
        ' The single history row holds the counter, the TxnType passed in, the literal "request"
        ' as TxnId, and the amount as text.
        Assert.Equal({"TILL1", "wallet", "request", "120"}, requests.Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("User cancelled payment", JObject.Parse(answer)("message").ToString())
    End Sub

    <Fact>
    Public Sub ApprovedPaymentAnswersThePosWithTheMpesaReceipt()
        pos.ConfigureCounter("TILL1", licensed:=True)
        Dim receipt As String = Nothing
        ' Both steps name paymentFrm; Play starts the second only after the first has finished,
        ' and only while the screen is still visible. Approve returns the gateway's
        ' mpesa_trans_id, which the test keeps as the receipt.
        Dim answer = JObject.Parse(New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000001")).Expect("paymentFrm", Sub(f) receipt = pos.Approve("254711000001")).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "250"))))

        Assert.Equal({"success", "100", "MPESA", receipt, "254711000001", "250"}, {"status", "statusCode", "PaymentType", "TxnId", "PhNo", "Amount"}.Select(Function(k) answer(k).ToString()))
        ' Sorted by pay type, the rows are the MPESA payment carrying the receipt and the wallet
        ' request, whose TxnId has changed from "request" to "req_" plus the receipt.
        Assert.Equal({"MPESA " & receipt, "wallet req_" & receipt}, pos.Query("select MDTH_PAY_TYPE || ' ' || MDTH_TXNID from MED_DIGITAL_TRAN_HISTORY order by MDTH_PAY_TYPE").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub CancelWhileWaitingCancelsThePendingRequest()
        pos.ConfigureCounter("TILL1", licensed:=True)
        Dim answer = New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000002")).Expect("paymentFrm", Sub(f) PosSession.Click(f, "Button2")).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "80")))

        Assert.Equal("payment cancelled by user", JObject.Parse(answer)("message").ToString())
        ' GetResponse throws WebException when the gateway answers with an error status, so
        ' approving after the cancel finds nothing left to approve for that phone.
        Assert.Throws(Of Net.WebException)(Sub() pos.Approve("254711000002"))
    End Sub

    <Fact>
    Public Sub UnansweredPaymentTimesOutAndIsCancelledAtTheGateway()
        pos.ConfigureCounter("TILL1", licensed:=True)
        ' With only the submit step, no one approves and the screen must end the wait on its own;
        ' Run gives the whole call 60 seconds.
        Dim answer = JObject.Parse(New PosSession().Expect("paymentFrm", Sub(f) PosFixture.Submit(f, "254711000003")).Run(Function(p) p.PerformTransaction(PosFixture.Payment("TILL1", "90"))))

        Assert.Equal({"failed", "101"}, {answer("status").ToString(), answer("statusCode").ToString()})
        Assert.Contains("pending", answer("message").ToString())
        ' The two TxnId texts are compared character for character, so any change to either
        ' wording breaks this check.
        Assert.Equal({"Server took too much time to respond", "payment cencelled"}, pos.Query("select MDTH_TXNID from MED_DIGITAL_TRAN_HISTORY order by MDTH_PAY_TYPE").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub ConfigureDeviceClearsTheConfigurationAndConfiguresTheTerminalAgain()
        pos.ConfigureCounter("TILL1", licensed:=False)
        Dim rowsWhileOpen As DataTable = Nothing
        Dim answer = New PosSession().Expect("TerminalConfig",
            Sub(f)
                ' While the screen is open the counter row remains but its MPID_BUS_CODE is empty,
                ' which shows the configuration is cleared rather than the row deleted.
                rowsWhileOpen = pos.Query("select MPID_COUNTER_NAME, MPID_BUS_CODE from MPESA_INTG_DTL")
                PosSession.Fill(f, "txtMID", PosFixture.MerchantId, "txtSPID", PosFixture.SpId, "txtSPPWD", PosFixture.SpPassword)
                ' F6 in txtMID submits the filled fields, with the same result as clicking config.
                PosSession.Press(f, "txtMID", Keys.F6)
            End Sub).Run(Function(p) p.ConfigureDevice(PosFixture.Request("TILL1")))

        Assert.Equal({"TILL1", ""}, rowsWhileOpen.Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("Configuration Successful!", JObject.Parse(answer)("message").ToString())
    End Sub

    <Fact>
    Public Sub CaughtErrorIsLoggedShownAndReturnedAsFailed()
        Dim log = IO.Path.Combine(pos.Folder, "Binn", "mpesa", "logs", "mpesaIntegration_log.txt")
        ' The old log is deleted first so the Contains check below sees only this run's text.
        If IO.File.Exists(log) Then IO.File.Delete(log)
        ' Renaming the table makes the library's queries on it fail; the Finally block renames it
        ' back so later tests find it.
        pos.Query("alter table MPESA_INTG_DTL rename to MPESA_INTG_DTL_AWAY")
        Dim session As New PosSession
        Try
            ' There are no steps here, but the session's timer still reads and closes any message
            ' box and stores its text in Messages.
            Dim answer = session.Run(Function(p) p.InitPayConnect(PosFixture.Request("TILL1")))
            Assert.Equal("failed", JObject.Parse(answer)("status").ToString())
        Finally
            pos.Query("alter table MPESA_INTG_DTL_AWAY rename to MPESA_INTG_DTL")
        End Try
        Assert.Contains("no such table: mpesa_intg_dtl", IO.File.ReadAllText(log))
        Assert.Contains(session.Messages, Function(m) m.Contains("no such table: mpesa_intg_dtl"))

        ' A request cut short: the parser's message quotes the missing delimiter, ".
        Dim truncated = PosFixture.Payment("TILL1", "50").Substring(0, 20)
        ' Cut after 20 characters, the request is no longer valid JSON; the call must still answer
        ' with a failed status instead of throwing.
        Assert.Equal("failed", JObject.Parse(New PosSession().Run(Function(p) p.PerformTransaction(truncated)))("status").ToString())
    End Sub
End Class
