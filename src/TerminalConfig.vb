Imports Newtonsoft.Json.Linq

Public Class TerminalConfig

    ''' <summary>
    ''' Runs the whole configuration: it hashes the entered credentials, posts a registration
    ''' request, and when the reply code is "0" syncs each returned till's token into
    ''' mpesa_intg_dtl. A null reply or any other code deletes every row of that table instead.
    ''' Exceptions are logged, and the Finally block closes the form on every path.
    ''' </summary>
    Private Sub config_Click(sender As Object, e As EventArgs) Handles config.Click
        Dim dtRes As New DataTable
        Dim user As New ArrayList
        modApplicationPropertyInit_dotNet.InitApplicationPrep(commonFn.PrdName)
        common_connection.initializeConnectionObject(commonFn.PrdName)
        Dim authToken As String
        Try
            Dim mId As String = txtMID.Text
            Dim spid As String = txtSPID.Text
            Dim sppwd As String = txtSPPWD.Text
            ' The same timestamp string is appended to spid and password before hashing and is
            ' later stored as MPID_TS, so the stored hash and timestamp belong together.
            Dim ts As String = String.Format("{0:yyyyMMddhhmmss}", DateTime.UtcNow)
            Dim sha As String = commonFn.EncryptSHA256Managed(spid + sppwd + ts)

            Dim constring As New classConnection(commonFn.PrdName)
            ' The names of active licence users become the user list passed to Merchant.
            dtRes = constring.GetDataTable("select user_name from med_addon_lic_user_dtl where prod_code = 714 and active = 1", Nothing)
            For Each dr As DataRow In dtRes.Rows
                user.Add(dr("user_name").ToString())
            Next
            dtRes.Rows.Clear()
            ' Only the first row's customer id is used. If med_shop_mast is empty, Rows(0) throws
            ' and the Catch logs the error.
            dtRes = constring.GetDataTable("select MSM_CUSTOMERID from med_shop_mast", Nothing)
            Dim mpesaRegisterObj As New Merchant(dtRes.Rows(0)(0).ToString(), "EvveVo", mId, ts, "", spid, sha, user)
            Dim jsonBody As New JObject
            Dim outer As JObject = JObject.FromObject(mpesaRegisterObj)

            Dim functionUrl As String = "https://pos-payment-qa.example/payments/mpesa/register"
            Dim constring1 As New classConnection(commonFn.PrdName)

            ' A Nothing reply is treated as a failure: all rows in mpesa_intg_dtl are removed and
            ' the method returns before any parsing.
            Dim responseStr As String = commonFn.WRequest(functionUrl, outer.ToString, "", "")
            If responseStr Is Nothing Then
                jsonBody("status") = "failed"
                jsonBody("message") = "Configuration Failed!"
                commonFn.Res = jsonBody.ToString()
                MsgBox(commonFn.Res)
                constring1.ExecuteQryUHE("delete from mpesa_intg_dtl", True)
                Me.Close()
                Return
            End If
            Dim response As JObject = JObject.Parse(responseStr)
            ' If till_names is absent, an empty array is used, so the loop does nothing and the
            ' reply still counts as a success when its code is "0".
            Dim terminal As JArray = JArray.Parse(If(response.SelectToken("till_names"), New JArray).ToString)

            dtRes.Rows.Clear()
            ' Existing counter names are reloaded here so each returned till can be sorted into
            ' update or insert.
            dtRes = constring.GetDataTable("select MPID_COUNTER_NAME as user_name from mpesa_intg_dtl", Nothing)

            If CStr(response.SelectToken("code")) = "0" Then
                For i = 0 To terminal.Count - 1
                    Dim till = terminal(i)
                    ' Till names are compared case-insensitively with this counter's name. If
                    ' several tills match, the last token wins, and it is saved only by the final
                    ' update.
                    If till("till_name").ToString.ToUpper = commonFn.cntrName.ToUpper Then
                        authToken = till("auth_token").ToString
                    End If

                    ' A till other than this counter gets its token updated when its name already
                    ' exists in the table, again compared case-insensitively. Otherwise it gets a
                    ' new row holding the entered credentials and a blank MPID_MACID. This
                    ' counter's own till is never inserted here.
                    If (From s In dtRes Select New With {.Name = s.Field(Of String)("user_name")}).Any(Function(s) UCase(s.Name) = till("till_name").ToString.ToUpper) And till("till_name").ToString.ToUpper <> commonFn.cntrName.ToUpper Then
                        constring1.ExecuteQryUHE("update MPESA_INTG_DTL set MPID_AUTH_TOKEN = '" + SqlText(till("auth_token").ToString) + "' where MPID_COUNTER_NAME = '" + SqlText(till("till_name").ToString) + "'", True)
                    Else
                        If (till("till_name").ToString.ToUpper <> commonFn.cntrName.ToUpper) Then
                            constring1.ExecuteQryUHE("insert into MPESA_INTG_DTL(MPID_MACID,MPID_BUS_CODE,MPID_SPID,MPID_SPPWD,MPID_HASH_PWD,MPID_COUNTER_NAME,MPID_AUTH_TOKEN) values('','" + SqlText(mId) + "','" + SqlText(spid) + "','" + SqlText(sppwd) + "','" + SqlText(sha) + "','" + SqlText(till("till_name").ToString) + "','" + SqlText(till("auth_token").ToString) + "')", True)
                        End If
                    End If
                Next
                jsonBody("status") = "success"
                jsonBody("message") = "Configuration Successful!"
                commonFn.Res = jsonBody.ToString
                ' This updates only an existing row for the current counter. If no such row
                ' exists, nothing is written, even though the result already says success.
                constring1.ExecuteQryUHE("update mpesa_intg_dtl set MPID_BUS_CODE = '" + SqlText(mId) + "', MPID_SPID = '" + SqlText(spid) + "', MPID_SPPWD = '" + SqlText(sppwd) + "', MPID_TS = '" + SqlText(ts) + "', MPID_HASH_PWD = '" + SqlText(sha) + "',MPID_AUTH_TOKEN='" + SqlText(authToken) + "' where MPID_COUNTER_NAME = '" + SqlText(commonFn.cntrName) + "'", True)
            Else
                jsonBody("status") = "failed"
                jsonBody("message") = "Configuration Failed!"
                commonFn.Res = jsonBody.ToString()
                MsgBox(commonFn.Res)
                constring1.ExecuteQryUHE("delete from mpesa_intg_dtl", True)
            End If
            Me.Close()
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, False, "TerminalConfigFrm", "", True)
        Finally
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a SQL string literal, so a'b becomes a''b.
    ''' Nothing becomes an empty string, which avoids a NullReferenceException when a till field or
    ''' token is missing.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reports the cancel as a success to the caller, then deletes all configuration rows. The
    ''' second constructor argument is used only when offline and not acting as server.
    ''' </summary>
    Private Sub cancel_Click(sender As Object, e As EventArgs) Handles cancel.Click
        Dim dtRes As New DataTable
        Dim resStr As New JObject
        resStr("status") = "success"
        resStr("message") = "Action cancelled by user!"
        commonFn.Res = resStr.ToString()
        Dim constring As classConnection
        If commonFn.IsOffline = "true" And commonFn.IsServer = "false" Then
            constring = New classConnection(commonFn.PrdName, True)
        Else
            constring = New classConnection(commonFn.PrdName)
        End If

        constring.ExecuteQryUHE("delete from mpesa_intg_dtl", True)
        Me.Close()
    End Sub

    ''' <summary>
    ''' In all three boxes, F6 submits and F7 cancels. Enter moves focus from MID to SPID and from
    ''' SPID to the password box, where Enter submits.
    ''' </summary>
    Private Sub txtMID_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMID.KeyDown
        If e.KeyCode = Keys.Enter Then
            txtSPID.Select()
        End If
        If e.KeyCode = Keys.F6 Then
            config_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F7 Then
            cancel_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtSPID_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSPID.KeyDown
        If e.KeyCode = Keys.Enter Then
            txtSPPWD.Select()
        End If
        If e.KeyCode = Keys.F6 Then
            config_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F7 Then
            cancel_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub txtSPPWD_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSPPWD.KeyDown
        If e.KeyCode = Keys.Enter Then
            config_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F6 Then
            config_Click(Nothing, Nothing)
        End If
        If e.KeyCode = Keys.F7 Then
            cancel_Click(Nothing, Nothing)
        End If
    End Sub
End Class
