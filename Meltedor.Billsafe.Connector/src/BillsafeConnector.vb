''' <summary>
''' BillsafeConnector keeps Billsafe merchant credentials in one shared CLogin and fetches
''' bank-transfer payment instructions for a transaction. ReadLoginData must run first: it replaces
''' the shared Login, which IgetPaymentInstruction reads to build each request.
''' getPaymentInstruction only delegates to that module function, which returns a CBankData. Because
''' Login is Shared, a later ReadLoginData call changes the credentials for every BillsafeConnector
''' instance. CBankData carries the payment instruction and a success flag. CLogin is a plain holder
''' for the four credential strings.
''' </summary>
Public Class BillsafeConnector
    ''' <summary>
    ''' Shared across all instances and read directly by IgetPaymentInstruction; it stays Nothing
    ''' until ReadLoginData has been called.
    ''' </summary>
    Public Shared Login As CLogin
    Public Function getPaymentInstruction(transactionId As Integer) As CBankData
        Return IgetPaymentInstruction(transactionId)

    End Function
    Public Function ReadLoginData(URL As String, MerchantID As String, MerchantLicense As String, ApplicationSignature As String) As Boolean
        ' The old Login is replaced even when the new values then fail the check below.
        Login = New CLogin
        Login.URL = URL
        Login.MerchantID = MerchantID
        Login.MerchantLicense = MerchantLicense
        Login.ApplicationSignature = ApplicationSignature

        ' VB string comparison treats Nothing as equal to "", so a Nothing argument also yields
        ' False; for example, MerchantID "" returns False but still leaves that empty value in
        ' Login.
        If Login.URL <> "" And Login.MerchantID <> "" And Login.MerchantLicense <> "" And Login.ApplicationSignature <> "" Then
            Return True
        Else
            Return False
        End If

    End Function
End Class

Public Class CBankData
    ''' <summary>
    ''' Stays False until IgetPaymentInstruction has filled every field.
    ''' </summary>
    Private _success As String = "False"
    Property success As Boolean
        Get
            Return _success
        End Get
        Set(value As Boolean)
            _success = value
        End Set
    End Property
    Private _empfaenger As String
    Public Property empfaenger() As String
        Get
            Return _empfaenger
        End Get
        Set(value As String)
            _empfaenger = value
        End Set
    End Property
    Private _IBAN As String
    Public Property IBAN() As String
        Get
            Return _IBAN
        End Get
        Set(value As String)
            _IBAN = value
        End Set
    End Property
    Private _BIC As String
    Public Property BIC() As String
        Get
            Return _BIC
        End Get
        Set(value As String)
            _BIC = value
        End Set
    End Property

    Private _Bank As String
    Public Property Bank() As String
        Get
            Return _Bank
        End Get
        Set(value As String)
            _Bank = value
        End Set
    End Property
    Private _Betrag As Decimal
    ''' <summary>
    ''' Holds the amount already rounded to two decimal places by the caller that fills it.
    ''' </summary>
    Public Property Betrag() As Decimal
        Get
            Return _Betrag
        End Get
        Set(value As Decimal)
            _Betrag = value
        End Set
    End Property
    Private _Referenz As String
    Public Property Referenz() As String
        Get
            Return _Referenz
        End Get
        Set(value As String)
            _Referenz = value
        End Set
    End Property

End Class
Public Class CLogin

    Private _URL As String

    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(value As String)
            _URL = value
        End Set
    End Property
    Private _MerchantID As String

    Public Property MerchantID() As String
        Get
            Return _MerchantID
        End Get
        Set(value As String)
            _MerchantID = value
        End Set
    End Property
    Private _MerchantLicense As String

    Public Property MerchantLicense() As String
        Get
            Return _MerchantLicense
        End Get
        Set(value As String)
            _MerchantLicense = value
        End Set
    End Property
    Private _ApplicationSignature As String

    Public Property ApplicationSignature() As String
        Get
            Return _ApplicationSignature
        End Get
        Set(value As String)
            _ApplicationSignature = value
        End Set
    End Property


End Class
