' Does the store module's part: puts the store data file into the store stand-in, creates the
' gateway, hands it the request of the web server stand-in and prints what the gateway returns.
Imports CydaVel.DNN.Modules.NB_Store
Imports CydaVel.Modules.NB_Store.Gateway
Imports Stubs

Module Program
    Sub Main(ByVal args As String())
        Dim gateway As New GatewayPagSeguro
        Dim number As Integer
        If args.Length = If(args.Length > 1 AndAlso args(1) = "button", 4, 3) Then
            Load(args(0))
            Select Case args(1)
                Case "button"
                    If Integer.TryParse(args(2), number) Then Console.WriteLine(gateway.GetButtonHtml(0, number, args(3))) : Return
                Case "click"
                    Console.WriteLine(gateway.GetBankClick(0, WebServer.Request("", args(2)))) : Return
                Case "notify"
                    gateway.AutoResponse(0, WebServer.Request("", args(2))) : Return
                Case "completed"
                    If Integer.TryParse(args(2), number) Then Console.WriteLine(gateway.GetCompletedHtml(0, number, WebServer.Request("", ""))) : Return
                Case "validate"
                    WebServer.Request("", args(2))
                    Dim settings As Hashtable = gateway.createSettingsTable(GetStoreSetting(0, "PagSeguro.gateway", "None"))
                    Console.WriteLine(gateway.ValidaUOL(settings("Pagina"), settings("Token"))) : Return
            End Select
        End If
        Console.WriteLine("usage: Example.exe STORE.xml (button ORDERID LANG | click FORM | notify FORM | completed USERID | validate FORM)")
    End Sub

    ' Portal 0's settings and setting texts, orders and current cart.
    Sub Load(ByVal File As String)
        Dim store As XElement = XElement.Load(File)
        For Each setting As XElement In store.<setting>
            SettingsController.Values("0:" & setting.@name & ":" & setting.@lang) = setting.Value
        Next
        For Each order As XElement In store.<order>
            OrderController.Orders(order.@id) = New NB_Store_OrdersInfo With {.OrderID = order.@id, .UserID = order.@user, .OrderDate = order.@date, .Email = order.@email}
        Next
        CurrentCart.Carts(0) = New NB_Store_CartInfo With {.OrderID = store.<cart>.@order}
    End Sub
End Module
