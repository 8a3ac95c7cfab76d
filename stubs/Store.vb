' Stand-in for the store module (CydaVel.DNN.Modules.NB_Store), the host that loads and calls the
' gateway: it holds its data in memory, and its logging, mail and stock calls write a console line.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace Global.CydaVel.DNN.Modules.NB_Store

    Public MustInherit Class GatewayInterface
        Public MustOverride Function GetButtonHtml(ByVal PortalID As Integer, ByVal OrderID As Integer, ByVal Lang As String) As String
        Public MustOverride Function GetBankClick(ByVal PortalID As Integer, ByVal Request As System.Web.HttpRequest) As Boolean
        Public MustOverride Sub AutoResponse(ByVal PortalID As Integer, ByVal Request As System.Web.HttpRequest)
        Public MustOverride Function GetCompletedHtml(ByVal PortalID As Integer, ByVal UserID As Integer, ByVal Request As System.Web.HttpRequest) As String
    End Class

    Public Class NB_Store_SettingsInfo
        Public SettingValue As String
    End Class

    Public Class NB_Store_SettingsTextInfo
        Public SettingText As String
    End Class

    Public Class SettingsController
        ' Settings and setting texts by "portal:name:language".
        Public Shared ReadOnly Values As New Dictionary(Of String, String)

        ' A setting stored under the language "None" serves every language.
        Friend Shared Function Find(ByVal PortalID As Integer, ByVal Name As String, ByVal Lang As String) As String
            Dim value As String = Nothing
            If Not Values.TryGetValue(PortalID & ":" & Name & ":" & Lang, value) Then Values.TryGetValue(PortalID & ":" & Name & ":None", value)
            Return value
        End Function

        Public Function GetSetting(ByVal PortalID As Integer, ByVal Name As String, ByVal Lang As String) As NB_Store_SettingsInfo
            Dim value As String = Find(PortalID, Name, Lang)
            If value Is Nothing Then Return Nothing
            Return New NB_Store_SettingsInfo With {.SettingValue = value}
        End Function

        Public Function GetSettingsText(ByVal PortalID As Integer, ByVal Name As String, ByVal Lang As String) As NB_Store_SettingsTextInfo
            Dim value As String = Find(PortalID, Name, Lang)
            If value Is Nothing Then Return Nothing
            Return New NB_Store_SettingsTextInfo With {.SettingText = value}
        End Function
    End Class

    Public Class NB_Store_OrdersInfo
        Public OrderID As Integer
        Public UserID As Integer
        Public OrderDate As Date
        Public OrderNumber As String
        Public OrderIsPlaced As Boolean
        Public OrderStatusID As Integer
        Public Email As String
    End Class

    Public Class OrderController
        Public Shared ReadOnly Orders As New Dictionary(Of Integer, NB_Store_OrdersInfo)

        Public Function GetOrder(ByVal OrderID As Integer) As NB_Store_OrdersInfo
            Dim order As NB_Store_OrdersInfo = Nothing
            Orders.TryGetValue(OrderID, order)
            Return order
        End Function

        Public Sub UpdateObjOrder(ByVal objOrder As NB_Store_OrdersInfo)
            Orders(objOrder.OrderID) = objOrder
        End Sub
    End Class

    Public Class ProductController
        Public Sub UpdateStockLevel(ByVal OrderID As Integer)
            Console.WriteLine("stock updated: order " & OrderID)
        End Sub

        Public Sub RemoveModelQtyTrans(ByVal OrderID As Integer)
            Console.WriteLine("stock reversed: order " & OrderID)
        End Sub
    End Class

    Public Class NB_Store_CartInfo
        Public OrderID As Integer
    End Class

    Public Class CurrentCart
        ' The current cart by portal.
        Public Shared ReadOnly Carts As New Dictionary(Of Integer, NB_Store_CartInfo)

        Public Shared Function GetCurrentCart(ByVal PortalID As Integer) As NB_Store_CartInfo
            If Carts.ContainsKey(PortalID) Then Return Carts(PortalID)
            Return New NB_Store_CartInfo
        End Function
    End Class

    Public Class NB_Store_AddressInfo
        Public RegionCode, City, CompanyName, PostalCode, Address1 As String
    End Class

    Public Class TokenStoreReplace
        Private ReadOnly objOrder As NB_Store_OrdersInfo
        Private ReadOnly culture As CultureInfo

        Public Sub New(ByVal objOrder As NB_Store_OrdersInfo, ByVal Lang As String)
            Me.objOrder = objOrder
            Me.culture = CultureInfo.GetCultureInfo(Lang)
        End Sub

        ' Replaces each [Order:Name] with the value of that member of the order.
        Public Function DoTokenReplace(ByVal Text As String) As String
            Return Regex.Replace(Text, "\[Order:(\w+)\]", Function(m) Convert.ToString(CallByName(objOrder, m.Groups(1).Value, CallType.Get), culture))
        End Function
    End Class

    Public Module SharedFunctions
        Public Sub UpdateLog(ByVal Text As String)
            Console.WriteLine("log: " & Text)
        End Sub

        Public Function GetStoreSetting(ByVal PortalID As Integer, ByVal Name As String, ByVal Lang As String) As String
            Return If(SettingsController.Find(PortalID, Name, Lang), "")
        End Function

        ' The gateway setting holds one Key=Value a line.
        Public Function ParseGateway(ByVal SettingsParams As String) As Hashtable
            Dim settings As New Hashtable
            For Each line As String In SettingsParams.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = line.IndexOf("="c)
                If pos > 0 Then settings(line.Substring(0, pos).Trim) = line.Substring(pos + 1).Trim
            Next
            Return settings
        End Function

        Public Function GetCurrentCulture() As String
            Return Thread.CurrentThread.CurrentCulture.Name
        End Function

        Public Function GetMerchantCulture(ByVal PortalID As Integer) As String
            Return GetCurrentCulture()
        End Function

        Public Function GetClientEmail(ByVal PortalID As Integer, ByVal objOrder As NB_Store_OrdersInfo) As String
            Return objOrder.Email
        End Function

        Public Sub SendEmailToClient(ByVal PortalID As Integer, ByVal Email As String, ByVal OrderNumber As String, ByVal objOrder As NB_Store_OrdersInfo, ByVal TemplateName As String, ByVal Lang As String)
            Console.WriteLine("mail to client " & Email & ": " & TemplateName & " " & OrderNumber)
        End Sub

        Public Sub SendEmailToManager(ByVal PortalID As Integer, ByVal OrderNumber As String, ByVal objOrder As NB_Store_OrdersInfo, ByVal TemplateName As String)
            Console.WriteLine("mail to manager: " & TemplateName & " " & OrderNumber)
        End Sub

        Public Sub SendEmailToAdministrator(ByVal PortalID As Integer, ByVal Subject As String, ByVal Body As String)
            Console.WriteLine("mail to administrator: " & Subject)
        End Sub
    End Module
End Namespace
