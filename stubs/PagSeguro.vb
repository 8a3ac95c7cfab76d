' Stand-in for the PagSeguro client library (Uol.PagSeguro) and its payment service: it answers
' unpaid, holding no transaction unless a test's own call gives it one.
Namespace Global.Uol.PagSeguro
    Public Class AccountCredentials
        Public ReadOnly Email As String
        Public ReadOnly Token As String

        Public Sub New(ByVal Email As String, ByVal Token As String)
            Me.Email = Email
            Me.Token = Token
        End Sub
    End Class

    Public Class Transaction
        Public TransactionStatus As Integer
        Public Reference As String
    End Class

    Public Class NotificationService
        Private Shared ReadOnly held As New Dictionary(Of String, Tuple(Of AccountCredentials, Transaction))

        ' Only a test calls this: the transaction that the notification code stands for, on that account.
        Public Shared Sub Hold(ByVal Account As AccountCredentials, ByVal NotificationCode As String, ByVal Transaction As Transaction)
            held(NotificationCode) = Tuple.Create(Account, Transaction)
        End Sub

        Public Shared Function CheckTransaction(ByVal Credentials As AccountCredentials, ByVal NotificationCode As String) As Transaction
            Dim entry As Tuple(Of AccountCredentials, Transaction) = Nothing
            If Not held.TryGetValue(NotificationCode, entry) Then Throw New ArgumentException("unknown notification code")
            If entry.Item1.Email <> Credentials.Email OrElse entry.Item1.Token <> Credentials.Token Then Throw New UnauthorizedAccessException("credentials refused")
            Return entry.Item2
        End Function
    End Class

    Public Class Address
        Public Sub New(ByVal Country As String, ByVal State As String, ByVal City As String, ByVal District As String, ByVal PostalCode As String, ByVal Street As String, ByVal Number As String, ByVal Complement As String)
        End Sub
    End Class

    Public Class Phone
        Public Sub New(ByVal AreaCode As String, ByVal Number As String)
        End Sub
    End Class

    Public Class Sender
        Public Sub New(ByVal Name As String, ByVal Email As String, ByVal Phone As Phone)
        End Sub
    End Class
End Namespace
