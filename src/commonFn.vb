Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports mpesaIntegration.ErrorHandler
Module commonFn
    Public response As String
    Public prod_name As String = Nothing
    Public IsServer As String
    Public IsOffline As String
    Public cntrName As String
    Public IsConfigEdit As String
    Public mac As String
    <System.Runtime.InteropServices.DllImport("wininet",
                                 CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
                                 SetLastError:=True)>
    Private Function InternetGetConnectedState(ByRef dwFlags As Integer, ByVal dwReserved As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' Res is a property over the response field; WriteErrorLog overwrites it with a failure JSON
    ''' whenever it logs.
    ''' </summary>
    Public Property Res As String
        Get
            Return response
        End Get
        Set(value As String)
            response = value
        End Set
    End Property

    Public Property PrdName As String
        Get
            Return prod_name
        End Get
        Set(value As String)
            prod_name = value
        End Set
    End Property

    Public mail As String
    Public phno As String
    Public ns_id As String

    Function IsInternetOn() As Boolean
        Dim flags As Integer
        ' Returns True only when the API result is exactly 1; any other return value counts as
        ' offline.
        If InternetGetConnectedState(flags, 0) = 1 Then
            IsInternetOn = True
        Else
            IsInternetOn = False
        End If
    End Function

    ''' <summary>
    ''' Parses the request JSON, fills the module's counter and product fields, loads the connection
    ''' settings and records the request in the transaction history table.
    ''' </summary>
    Public Sub init(ByVal jsonIp As String)
        Dim obj = JObject.Parse(jsonIp)

        ' SelectToken returns Nothing for a missing key, so calling ToString fails here with an
        ' exception that this method does not catch; every key read below must be present in the
        ' input.
        Dim contact = obj.SelectToken("Contact").ToString()

        mail = ""
        phno = ""
        cntrName = obj.SelectToken("CounterName").ToString()
        PrdName = obj.SelectToken("ProductName").ToString()
        IsServer = obj.SelectToken("IsServer").ToString().ToLower()
        IsOffline = obj.SelectToken("IsOffline").ToString().ToLower()

        Dim clsConn As classConnection
        Dim txnType As String = obj.SelectToken("TxnType").ToString()
        Dim amount As String = obj.SelectToken("Amount").ToString()

        ' These two calls run before classConnection is built, so the ini-derived connection
        ' settings are already loaded when the connection object is created.
        modApplicationPropertyInit_dotNet.InitApplicationPrep(PrdName)
        common_connection.initializeConnectionObject(PrdName)

        ' IsServer and IsOffline were lower-cased above, so JSON values True or TRUE match here
        ' too; only an offline non-server counter passes True as the second argument.
        If IsOffline = "true" And IsServer = "false" Then
            clsConn = New classConnection(PrdName, True)
        Else
            clsConn = New classConnection(PrdName)
        End If

        ' Each value in the text has its single quotes doubled before being placed inside SQL
        ' quotes; the whole input JSON is stored as the response text, with status 'request' and
        ' POS status 'P'.
        clsConn.ExecuteQryUHE("insert into MED_DIGITAL_TRAN_HISTORY(MDTH_VENDOR_CODE,MDTH_CTR_CODE,MDTH_TRAN_DATETIME,MDTH_PAY_TYPE,MDTH_TXNID,MDTH_REF_NO,MDTH_TRAN_AMOUNT,MDTH_TRAN_STATUS,MDTH_TRAN_RESPONSE,MDTH_POS_TRAN_STATUS,MDTH_RESPONSE_ID) values(1003,'" & Replace(cntrName, "'", "''") & "','" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "','" & Replace(txnType, "'", "''") & "','request','','" & Replace(amount, "'", "''") & "',1,'" & Replace(jsonIp, "'", "''") & "','P',1)", True)




    End Sub

    ''' <summary>
    ''' Returns the Base64 form of the SHA-256 digest of the UTF-8 bytes; the 32-byte digest always
    ''' gives a 44-character string.
    ''' </summary>
    Public Function EncryptSHA256Managed(ByVal ClearString As String) As String
        Dim bytClearString() As Byte = New UTF8Encoding().GetBytes(ClearString)
        Dim sha As New SHA256Managed()
        Dim bytHashedBytes() As Byte = sha.ComputeHash(bytClearString)

        Return Convert.ToBase64String(bytHashedBytes)
    End Function

    Public Function CurrTimeStamp() As Date
        ' Formatting to whole seconds and parsing back drops the fractional part, so 12:30:45.678
        ' UTC becomes 12:30:45. The result has Kind Unspecified.
        Dim myDateTime As DateTime = DateTime.ParseExact(DateTime.UtcNow.ToString("yyyyMMddHHmmss"), "yyyyMMddHHmmss", Nothing)
        Return myDateTime
    End Function

    Public Function WRequest(ByVal URL As String, ByVal POSTdata As String, Optional ByVal authToken As String = "", Optional ByVal RequestMethod As String = "") As String

        Try
            Dim responseData As String
            Dim hwrequest As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            If Not RequestMethod = "" Then
                hwrequest.Method = RequestMethod
            Else
                hwrequest.Method = "POST"
            End If

            ' ContentLength is set from the UTF-8 byte count rather than the character count, so
            ' "é" counts as 2 bytes.
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(POSTdata)
            hwrequest.ContentType = "application/json"
            If Not authToken = "" Then
                hwrequest.Headers("X-Mpesa-AuthToken") = authToken
            End If
            hwrequest.ContentLength = data.Length
            Dim stream As Stream = hwrequest.GetRequestStream()
            stream.Write(data, 0, data.Length)

            stream.Close()

            ' GetResponse throws for HTTP error statuses, and that exception goes to the Catch
            ' below.
            Using hwresponses As System.Net.HttpWebResponse = hwrequest.GetResponse
                stream = hwresponses.GetResponseStream()

                Dim reader As StreamReader = New StreamReader(stream)
                responseData = reader.ReadToEnd()

                reader.Close()
                stream.Close()
            End Using
            Return responseData

        Catch ex As Exception
            ' Logs with isError False, so no alert program is launched; the function then ends
            ' without a Return and yields Nothing.
            WriteErrorLog(ex.Message, False, "paymentFrm", "", True)
        End Try

    End Function

End Module

''' <summary>
''' A data holder; the constructor copies each argument into the field of the same name.
''' </summary>
Public Class Merchant
    Public sp_id As String
    Public sp_password As String
    Public req_time_stamp As String
    Public organization_short_code As String
    Public customer_id As String
    Public organization_name As String
    Public service_id As String
    Public till_name As ArrayList

    Public Sub New(ByVal customer_id As String, ByVal organization_name As String, _
                   ByVal organization_short_code As String, ByVal req_time_stamp As String, _
                   ByVal service_id As String, ByVal sp_id As String, ByVal sp_password As String, _
                                          ByVal till_name As ArrayList)
        Me.customer_id = customer_id
        Me.organization_name = organization_name
        Me.organization_short_code = organization_short_code
        Me.req_time_stamp = req_time_stamp
        Me.service_id = service_id
        Me.sp_id = sp_id
        Me.sp_password = sp_password
        Me.till_name = till_name
    End Sub

End Class
