''' <summary>
''' Holds the fields of a payment response as plain get/set properties, each backed by its own
''' private field, with no validation or conversion. Amount, PhNo and every other value except
''' ContactInfo is kept as a string exactly as assigned, so any parsing or formatting is left to
''' whoever reads or fills the object.
''' </summary>
Public Class ResponseToPOS

    Public Property status() As String
        Set(value As String)
            _status = value
        End Set
        Get
            Return _status
        End Get
    End Property
    Dim _status As String
    Public Property statusCode() As String
        Set(value As String)
            _statusCode = value
        End Set
        Get
            Return _statusCode
        End Get
    End Property
    Dim _statusCode As String
    ''' <summary>
    ''' ContactInfo is Nothing until a list is assigned. The getter hands back the same list
    ''' reference the setter received, so changes made to that list elsewhere show through this
    ''' property.
    ''' </summary>
    Public Property ContactInfo() As List(Of String)
        Set(value As List(Of String))
            _contactInfo = value
        End Set
        Get
            Return _contactInfo
        End Get
    End Property
    Dim _contactInfo As List(Of String)
    Public Property message() As String
        Set(value As String)
            _message = value
        End Set
        Get
            Return _message
        End Get
    End Property
    Dim _message As String
    Public Property PaymentType() As String
        Set(value As String)
            _paymentType = value
        End Set
        Get
            Return _paymentType
        End Get
    End Property
    Dim _paymentType As String
    Public Property TxnId() As String
        Set(value As String)
            _txnId = value
        End Set
        Get
            Return _txnId
        End Get
    End Property
    Dim _txnId As String
    Public Property RefNo() As String
        Set(value As String)
            _refNo = value
        End Set
        Get
            Return _refNo
        End Get
    End Property
    Dim _refNo As String
    Public Property BillNo() As String
        Set(value As String)
            _billNo = value
        End Set
        Get
            Return _billNo
        End Get
    End Property
    Dim _billNo As String
    Public Property Amount() As String
        Set(value As String)
            _amount = value
        End Set
        Get
            Return _amount
        End Get
    End Property
    Dim _amount As String
    Public Property PhNo() As String
        Set(value As String)
            _phno = value
        End Set
        Get
            Return _phno
        End Get
    End Property
    Dim _phno As String
    Public Property Mail() As String
        Set(value As String)
            _mail = value
        End Set
        Get
            Return _mail
        End Get
    End Property
    Dim _mail As String

End Class
