Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class paymentFrm
    Dim timeout As Integer
    Private conn As classConnection
    Dim rs As DataTable = New DataTable
    Public PhNo As String
    Public authToken As String

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, for example
    ''' "O'Neil" becomes "O''Neil"; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Polls the queue once per tick for a completed callback matching the typed phone number and
    ''' the ns_id saved by Button1_Click. On success it records the payment and closes. After more
    ''' than 25 ticks without one it asks the gateway to cancel the pending request.
    ''' </summary>
    Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Try
            Dim connection As classConnection = New classConnection(PrdName)

            Dim requestTxnId As String
            ' The bar advances 5 per tick and wraps to 0 on reaching 100, so it cycles every 20
            ' ticks as a busy indicator rather than showing real progress.
            ProgressBar1.Increment(5)
            If ProgressBar1.Value = 100 Then
                ProgressBar1.Value = 0
            End If
            rs = connection.GetDataTable("select MPQ_JSON_MSG from MPESA_PROCESS_QUEUE where MPQ_STATUS = 'COMPLETED' and MPQ_MOBILE_NO = '" & SqlText(phText.Text) & "' and MPQ_NS_ID = '" & SqlText(ns_id) & "'", Nothing)
            ' With the 1000 ms interval set in Button1_Click, the cancel branch is first reached
            ' on the 26th tick without a completed row, roughly 26 seconds after polling starts.
            timeout = timeout + 1
            If rs.Rows.Count > 0 Then
                Timer1.Stop()
                ProgressBar1.Dispose()
                ProgressBar1.Visible = False
                ' Only the first matching row is used; the trans id and amount come from its JSON,
                ' and a missing key makes ToString throw into the Catch.
                Dim p_Obj As JObject = JObject.Parse(rs.Rows(0)(0).ToString())
                Dim TxnId As String = p_Obj.SelectToken("mpesa_trans_id").ToString()
                Dim RefNo As String = ""
                Dim Amount As String = p_Obj.SelectToken("trans_amount").ToString()
                Dim jsonRes As String = rs.Rows(0)(0)

                ' Writes a history row with status 1 and the raw callback JSON as the response.
                connection.ExecuteQryUHE("insert into MED_DIGITAL_TRAN_HISTORY(MDTH_VENDOR_CODE,MDTH_CTR_CODE,MDTH_TRAN_DATETIME,MDTH_PAY_TYPE,MDTH_TXNID,MDTH_REF_NO," &
                                                      "MDTH_TRAN_AMOUNT,MDTH_TRAN_STATUS,MDTH_TRAN_RESPONSE,MDTH_POS_TRAN_STATUS,MDTH_RESPONSE_ID) values(" &
                                                      "1003,'" & SqlText(cntrName) & "','" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "','MPESA','" & SqlText(TxnId) & "','" & SqlText(RefNo) & "','" &
                                                      "" & SqlText(Amount) & "',1,'" & SqlText(jsonRes) & "','P',1)", True)
                ' Any history row for this counter still holding the placeholder id 'request' is
                ' relabelled, for example TxnId "ABC123" gives "req_ABC123".
                requestTxnId = "req_" & TxnId
                connection.ExecuteQryUHE("update MED_DIGITAL_TRAN_HISTORY set MDTH_TXNID = '" & SqlText(requestTxnId) & "' where MDTH_TXNID = 'request' and MDTH_CTR_CODE = '" & SqlText(cntrName) & "'", True)


                Dim sres As ResponseToPOS = New ResponseToPOS()

                sres.status = "success"
                sres.statusCode = "100"
                sres.message = "payment success"
                sres.PaymentType = "MPESA"
                sres.TxnId = TxnId
                sres.RefNo = ""
                sres.BillNo = ""
                sres.ContactInfo = New List(Of String)
                sres.PhNo = phText.Text
                sres.ContactInfo.Add(sres.PhNo)
                sres.Mail = mail
                sres.ContactInfo.Add(sres.Mail)
                sres.Amount = amountText.Text

                ' The result is left in Res as indented JSON before the form closes; the contact
                ' list holds the phone number then the mail value.
                Res = JsonConvert.SerializeObject(sres, Newtonsoft.Json.Formatting.Indented)
                Me.Close()
            ElseIf timeout > 25 Then
                Dim cancelUrl = "https://pos-payment-qa.example/payments/mpesa/cancelTransaction"
                Dim CnclRes As String


                ' The pending request is looked up by phone number alone, and its first row
                ' supplies the id appended to the cancel URL.
                rs = connection.GetDataTable("select MPQ_NS_ID from MPESA_PROCESS_QUEUE where MPQ_STATUS = 'pending' and MPQ_MOBILE_NO = '" & SqlText(phText.Text) & "'", Nothing)
                CnclRes = WRequest(cancelUrl & "/" & rs.Rows(0)(0).ToString(), "", authToken, "DELETE")
                ' In VB, = Nothing is also true for an empty string, so an empty reply returns
                ' here with the timer still running; since timeout stays above 25, the next tick
                ' retries the cancel.
                If CnclRes = Nothing Then
                    Return
                End If
                Dim CnclRes_Obj As JObject = JObject.Parse(CnclRes)

                ' The gateway refused the cancel, so the counter restarts and polling continues
                ' for another 26 ticks before cancelling again.
                If CnclRes.ToLower.Contains("not allowed to cancel the transaction request") Then
                    timeout = 0
                    Return
                Else
                    Timer1.Stop()
                    ProgressBar1.Dispose()
                    ProgressBar1.Visible = False

                    ' The failure row has status 0, puts a fixed message in the transaction id
                    ' column and stores the cancel reply as the response.
                    connection.ExecuteQryUHE("insert into MED_DIGITAL_TRAN_HISTORY(MDTH_VENDOR_CODE,MDTH_CTR_CODE,MDTH_TRAN_DATETIME,MDTH_PAY_TYPE,MDTH_TXNID,MDTH_REF_NO," &
                                                       "MDTH_TRAN_AMOUNT,MDTH_TRAN_STATUS,MDTH_TRAN_RESPONSE,MDTH_POS_TRAN_STATUS,MDTH_RESPONSE_ID) values(" &
                                                       "1003,'" & SqlText(cntrName) & "','" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "','MPESA','Server took too much time to respond','','" & SqlText(amountText.Text) & "',0,'" & SqlText(CnclRes) & "','P',1)", True)
                    connection.ExecuteQryUHE("update MED_DIGITAL_TRAN_HISTORY set MDTH_TXNID = 'payment cencelled' where MDTH_TXNID = 'request' and MDTH_CTR_CODE = '" & SqlText(cntrName) & "' ", True)


                    Dim sres As ResponseToPOS = New ResponseToPOS()

                    sres.status = "failed"
                    sres.statusCode = "101"
                    sres.message = CnclRes_Obj.SelectToken("msg").ToString()
                    sres.PaymentType = "MPESA"
                    ' On failure the reported TxnId is the gateway's queue id, not an M-Pesa
                    ' transaction id.
                    sres.TxnId = rs.Rows(0)(0)
                    sres.RefNo = ""
                    sres.BillNo = ""
                    sres.ContactInfo = New List(Of String)
                    sres.PhNo = phText.Text
                    sres.ContactInfo.Add(sres.PhNo)
                    sres.Mail = mail
                    sres.ContactInfo.Add(sres.Mail)
                    sres.Amount = amountText.Text

                    Res = JsonConvert.SerializeObject(sres, Newtonsoft.Json.Formatting.Indented)
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a parse error or an empty lookup, stops polling and closes
            ' the form without setting Res here.
            Timer1.Stop()
            WriteErrorLog(ex.Message, False, "paymentFrm", "", True)
            Me.Close()
        End Try

    End Sub

    Sub paymentFrm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The waiting text is prepared but hidden; Button1_Click appends the mobile number and
        ' amount and shows it once the request is accepted.
        Label1.Text = "Please wait..." & vbNewLine & "We are processing your payment request" & vbNewLine & vbNewLine
        Label1.Visible = False
        Button1.Text = "Submit"
        Button1.Visible = True
        Button2.Visible = True

        phText.Select()
    End Sub


    Sub initTimer()
        ProgressBar1.Visible = True
        Button2.Visible = True

        InitApplicationPrep(PrdName)
        initializeConnectionObject(PrdName)

        conn = New classConnection(PrdName)

        ' Both lookups read the first row only; an empty table throws on Rows(0).
        Dim busCode As String = conn.GetDataTable("select * from MPESA_INTG_DTL", Nothing).Rows(0)(1).ToString()

        Dim customerId As String = conn.GetDataTable("select MSM_CUSTOMERID from med_shop_mast", Nothing).Rows(0)(0).ToString()

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Dim connection As classConnection
        Dim dtb As DataTable = New DataTable
        Dim resObj As JObject = New JObject()

        Try
            'Store transaction entry

            InitApplicationPrep(PrdName)
            initializeConnectionObject(PrdName)

            connection = New classConnection(PrdName)
            Dim requestUrl = "https://pos-payment-qa.example/payments/mpesa/requestTransaction"
            dtb = connection.GetDataTable("select MSM_CUSTOMERID from med_shop_mast", Nothing)
            ' The customer id comes from the first shop row, and the token from the row for this
            ' counter.
            Dim customerId As String = dtb.Rows(0)(0)
            Dim mobileNo As String = phText.Text
            Dim tran_amount As String = amountText.Text
            Dim Txnstatus As String

            Dim payload As JObject = New JObject()

            payload("customer_id") = customerId
            payload("msisdn") = mobileNo
            payload("till_name") = "SERVE"
            payload("trans_amount") = tran_amount
            dtb.Rows.Clear()
            dtb = connection.GetDataTable("select MPID_AUTH_TOKEN from mpesa_intg_dtl where MPID_COUNTER_NAME = '" & SqlText(cntrName) & "'", Nothing)
            ' Kept in the field so Timer1_Tick and Button2_Click can authorise their cancel calls
            ' with the same token.
            authToken = dtb.Rows(0)("MPID_AUTH_TOKEN")
            Dim res1 = WRequest(requestUrl, payload.ToString(), authToken, "")
            ' No reply at all ends the payment as failed at once; polling never starts.
            If res1 Is Nothing Then
                resObj("status") = "failed"
                resObj("message") = "payment failed"

                Res = resObj.ToString()
                Me.Close()
                Return
            End If
            Dim jObj As JObject = JObject.Parse(res1)
            ' The request details are nested under transaction_dtl and parsed as their own object,
            ' used in both branches.
            Dim resContent As JObject = JObject.Parse(jObj.SelectToken("transaction_dtl").ToString())
            'req success -> request gone success to mpesa
            'req failed -> some error on request to mpesa
            'if res is success
            If jObj.SelectToken("code").ToString() = "0" Then
                ' ns_id is the shared key that Timer1_Tick filters the queue on, so it must be set
                ' before the timer starts.
                ns_id = resContent.SelectToken("id").ToString()
                Txnstatus = resContent.SelectToken("transaction_status")
                ' The queue row stores the msisdn echoed by the gateway, while the polling queries
                ' match on phText.Text, so the two must agree for a match.
                mobileNo = resContent.SelectToken("msisdn")
                ' Values are positional, so they depend on the queue table's column order.
                connection.ExecuteQryUHE("insert into MPESA_PROCESS_QUEUE values('" & SqlText(ns_id) & "','" & SqlText(mobileNo) & "','','" & SqlText(Txnstatus) & "')", True)

                phLbl.Visible = False
                phText.Visible = False
                amountLbl.Visible = False
                amountText.Visible = False
                Button1.Visible = False
                Button2.Visible = True
                ' Input controls are hidden and Button2 stays visible, which is the state
                ' Button2_Click checks to decide whether a gateway cancel is needed.
                Label1.Text = Label1.Text & "Mobile No : " & phText.Text & vbNewLine & "Amount : " & amountText.Text
                Label1.Visible = True

                ProgressBar1.Visible = True

            Else
                resObj("status") = "failed"
                resObj("message") = resContent.SelectToken("message").ToString()
                Res = resObj.ToString()
                Me.Close()
                Return
            End If

            ' Only the accepted path reaches here. An exception in this handler is just logged and
            ' the form stays open.
            Timer1.Interval = 1000
            Timer1.Start()
        Catch ex As Exception
            WriteErrorLog(ex.Message, False, "paymentFrm", "", True)
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles Button2.Click
        Dim resObj As JObject = New JObject()
        'If progressBar is visible then mpesa packet not completed.. So cancel the transaction
        InitApplicationPrep(PrdName)
        initializeConnectionObject(PrdName)
        Dim ds As DataTable = New DataTable

        ' A visible bar with Submit hidden means a request was accepted and is being polled, so
        ' cancelling must go through the gateway.
        If ProgressBar1.Visible And Not Button1.Visible Then
            Dim cancelUrl = "https://pos-payment-qa.example/payments/mpesa/cancelTransaction"
            Dim connection As classConnection
            Dim CnclRes As String

            connection = New classConnection(PrdName)
            ds = connection.GetDataTable("select MPQ_NS_ID from MPESA_PROCESS_QUEUE where MPQ_STATUS = 'pending' and MPQ_MOBILE_NO = '" & SqlText(phText.Text) & "'", Nothing)
            ' No request pending: the gateway's callback has come, and the next tick takes it.
            If ds.Rows.Count = 0 Then
                Return
            End If
            CnclRes = WRequest(cancelUrl & "/" & ds.Rows(0)(0), "", authToken, "DELETE")
            If CnclRes = Nothing Then
                Return
            End If
            Dim CnclRes_Obj As JObject = JObject.Parse(CnclRes)

            ' Once the gateway reports approval the cancel is refused; the form stays open and the
            ' timer keeps polling for the completed callback.
            If CnclRes.ToLower.Contains("validation approved") Then
                MsgBox("Your payment is approved. You can't cancel the payment now!")
                Return
            ElseIf CnclRes.ToLower.Contains("pending") Then
                resObj("status") = "failed"
                resObj("message") = "payment cancelled by user"

                Res = resObj.ToString()
                Me.Close()
            Else
                resObj("status") = "failed"
                resObj("message") = CnclRes_Obj.SelectToken("msg").ToString()

                Res = resObj.ToString()
                Me.Close()
            End If
        Else
            ' Nothing was sent to the gateway yet, so closing with a failed result is enough.
            resObj("status") = "failed"
            resObj("message") = "User cancelled payment"

            Res = resObj.ToString()
            Me.Close()
        End If
    End Sub
End Class
