Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CydaVel.DNN.Modules.NB_Store
Imports CydaVel.Modules.NB_Store.Gateway
Imports Stubs
Imports Uol.PagSeguro
Imports Xunit

' The store module's part: it creates the gateway and calls it with the request of the web server.
Public Class GatewayTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets a fresh order object, while
    ''' the Shared store dictionaries keep their entries between tests and the constructor
    ''' overwrites the keys the tests read.
    ''' </summary>
    Private ReadOnly gateway As New GatewayPagSeguro
    ''' <summary>
    ''' UserID -1 is the owner that the completed-page test passes, and OrderID 7 with this date is
    ''' what the expected order number "00-00000-00007-20261201" is built from.
    ''' </summary>
    Private ReadOnly order As New NB_Store_OrdersInfo With {.OrderID = 7, .UserID = -1, .OrderDate = #12/1/2026#, .Email = "client@example.com"}

    Public Sub New()
        ' Stored under language "None", this serves every language, and its lines split on vbLf
        ' become the keys ButtonImageURL, Email_Cobranca and Token. Portal 1 has no such setting,
        ' which is why its button is expected to be empty.
        SettingsController.Values("0:PagSeguro.gateway:None") = "ButtonImageURL=http://img/pay.gif" & vbLf & "Email_Cobranca=shop@example.com" & vbLf & "Token=T0K"
        ' The store's token replacement turns [Order:OrderID] into 7, so the completed page reads
        ' "Paid 7.".
        SettingsController.Values("0:paymentOK.text:None") = "Paid [Order:OrderID]."
        SettingsController.Values("0:paymentSECURITY.text:None") = "Not your order."
        OrderController.Orders(7) = order
        CurrentCart.Carts(0) = New NB_Store_CartInfo With {.OrderID = 7}
    End Sub

    ' Runs the call and returns what the store and the gateway wrote to the console.
    Private Function Output(ByVal action As Action) As String
        ' Console output is captured while the action runs, and Finally restores the previous
        ' writer even if the action throws.
        Dim writer As New StringWriter
        Dim previous As TextWriter = Console.Out
        Console.SetOut(writer)
        Try
            action()
        Finally
            Console.SetOut(previous)
        End Try
        Return writer.ToString
    End Function

    Private Function Notify(ByVal Code As String, ByVal Status As Integer, ByVal Reference As String) As String
        ' The held credentials match Email_Cobranca and Token from the gateway setting, so the
        ' stub's CheckTransaction returns this transaction instead of refusing it.
        NotificationService.Hold(New AccountCredentials("shop@example.com", "T0K"), Code, New Transaction With {.TransactionStatus = Status, .Reference = Reference})
        Return Output(Sub() gateway.AutoResponse(0, WebServer.Request("", "notificationCode=" & Code)))
    End Function

    Private Function Count(ByVal Text As String, ByVal Part As String) As Integer
        ' Splitting on Part gives one piece more than there are occurrences, so "x-x-" split on
        ' "x" gives 3 pieces, which counts 2.
        Return Text.Split({Part}, StringSplitOptions.None).Length - 1
    End Function

    <Fact>
    Public Sub ButtonShowsTheImageOfTheGatewaySettingOrNothing()
        Dim html As String = gateway.GetButtonHtml(0, 7, "pt-BR")
        Assert.StartsWith("<INPUT TYPE=IMAGE NAME=PAGSEGUROGATEWAY BORDER=0 SRC=""http://img/pay.gif""", html)
        Assert.Equal("", gateway.GetButtonHtml(1, 7, "pt-BR"))
    End Sub

    <Fact>
    Public Sub ClickIsTheImageInputPosted()
        ' An image input posts its name with ".x" and ".y", and the second call puts that name
        ' only in the query string, so the click is expected to count only from the posted form.
        Assert.True(gateway.GetBankClick(0, WebServer.Request("", "PAGSEGUROGATEWAY.x=3&PAGSEGUROGATEWAY.y=4")))
        Assert.False(gateway.GetBankClick(0, WebServer.Request("PAGSEGUROGATEWAY.x=3", "other=1")))
    End Sub

    <Fact>
    Public Sub PaidNotificationPlacesTheOrderThenARefundReversesItOnce()
        ' With reference "7", status 3 places the order, status 4 leaves it at 45 with no
        ' reversal, and a repeated status 7 is expected to reverse the stock just once.
        Dim log As String = Notify("PAID", 3, "7")
        Assert.True(order.OrderIsPlaced)
        Assert.Equal(45, order.OrderStatusID)
        Assert.Equal("00-00000-00007-20261201", order.OrderNumber)
        Assert.Contains("mail to client client@example.com: paymentOK.email 00-00000-00007-20261201", log)
        Assert.Contains("mail to manager: paymentOK.email", log)
        log &= Notify("AVAILABLE", 4, "7")
        Assert.Equal(45, order.OrderStatusID)
        Assert.DoesNotContain("stock reversed", log)
        log &= Notify("REFUNDED", 7, "7") & Notify("REFUNDED", 7, "7")
        Assert.Equal(30, order.OrderStatusID)
        Assert.Equal(1, Count(log, "stock updated: order 7"))
        Assert.Equal(1, Count(log, "stock reversed: order 7"))
    End Sub

    <Fact>
    Public Sub UnpaidOrMissingNotificationChangesNothing()
        ' The second call carries the code in the query string, not the form, and is expected to
        ' change nothing as well.
        Dim log As String = Notify("WAITING", 1, "7") & Output(Sub() gateway.AutoResponse(0, WebServer.Request("notificationCode=WAITING", "")))
        Assert.False(order.OrderIsPlaced)
        Assert.Equal(0, order.OrderStatusID)
        Assert.DoesNotContain("stock", log)
        Assert.DoesNotContain("mail", log)
    End Sub

    <Fact>
    Public Sub FailedNotificationIsLoggedAndMailedNeverThrown()
        ' The unknown code makes the stub throw, and the reference "seven" is not an order id.
        ' Each of these is expected to give one administrator mail, not an exception.
        Dim log As String = Output(Sub() gateway.AutoResponse(0, WebServer.Request("", "notificationCode=UNKNOWN")))
        log &= Notify("TEXT", 3, "seven")
        Assert.Equal(2, Count(log, "mail to administrator:"))
        Assert.False(order.OrderIsPlaced)
    End Sub

    <Fact>
    Public Sub CompletedPageThanksTheOwnerOfTheCartOrderOnly()
        Assert.Equal("Paid 7.", gateway.GetCompletedHtml(0, -1, WebServer.Request("", "")))
        ' User 5 is not the order's owner (-1), so the security text is shown instead.
        Assert.Equal("Not your order.", gateway.GetCompletedHtml(0, 5, WebServer.Request("", "")))
    End Sub

    <Fact>
    Public Sub ValidationPostsTheFormWithCommandAndTokenAndReturnsTheAnswer()
        ' The listener answers with "VERIFICADO" followed by the exact body it received, so the
        ' assertion shows what ValidaUOL posted.
        Dim url As String = "http://127.0.0.1:" & FreePort() & "/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(url)
        listener.Start()
        Dim answer = listener.GetContextAsync().ContinueWith(
            Sub(t)
                Dim posted As String = New StreamReader(t.Result.Request.InputStream).ReadToEnd
                Dim reply As Byte() = Text.Encoding.ASCII.GetBytes("VERIFICADO " & posted)
                t.Result.Response.OutputStream.Write(reply, 0, reply.Length)
                t.Result.Response.Close()
            End Sub)
        ' ValidaUOL takes no request, so this form is expected to reach it through the current
        ' HttpContext that Request sets.
        WebServer.Request("", "a=1&b=2")
        Assert.Equal("VERIFICADO a=1&b=2&Comando=validar&Token=T0K", gateway.ValidaUOL(url, "T0K"))
        answer.Wait()
        listener.Stop()
        ' Nothing listens on a newly probed port, so the failed post is expected to give an empty
        ' string.
        Assert.Equal("", gateway.ValidaUOL("http://127.0.0.1:" & FreePort() & "/", "T0K"))
    End Sub

    Private Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' Port 0 lets the system pick a free port, which is read back before the probe releases
        ' it.
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function
End Class
