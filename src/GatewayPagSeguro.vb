' Connects the PagSeguro payment service to the store's gateway interface, using the portal's
' "PagSeguro.gateway" setting string, parsed into a Hashtable by createSettingsTable, for both the
' button and the notification handler. GetButtonHtml renders an image input, and GetBankClick
' detects its submission by the field browsers post for a clicked image input. AutoResponse
' handles PagSeguro's notification: it builds credentials from the setting, fetches the
' transaction by notification code, maps its status to an order status, and then either places the
' order or reverses its stock. GetCompletedHtml picks the return-page text from the current cart's
' order. ValidaUOL, createUOLAddress and createUOLSender are helpers that build request data for
' the PagSeguro library or post form data to a page.
Imports CydaVel.DNN.Modules.NB_Store
Imports DotNetNuke.Services.Exceptions
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.HttpUtility
Imports system.Web
Imports Uol.PagSeguro

Public Class GatewayPagSeguro
    Inherits GatewayInterface

    ''' <summary>
    ''' Returns an empty string when the portal has no setting for this language, so no button is
    ''' rendered; the input name must stay PAGSEGUROGATEWAY because GetBankClick looks for it.
    ''' </summary>
    Public Overrides Function GetButtonHtml(ByVal PortalID As Integer, ByVal OrderID As Integer, ByVal Lang As String) As String
        Dim SourceButton As String = ""
        Dim objSettings As New SettingsController
        Dim setting As NB_Store_SettingsInfo = objSettings.GetSetting(PortalID, "PagSeguro.gateway", Lang)
        If setting IsNot Nothing Then
            Dim settings As Hashtable = createSettingsTable(setting.SettingValue)
            ' A missing ButtonImageURL key reads as Nothing from the Hashtable, which VB
            ' concatenates as an empty string, leaving the src empty rather than failing.
            SourceButton = "<INPUT TYPE=IMAGE NAME=PAGSEGUROGATEWAY BORDER=0 SRC=""" & settings("ButtonImageURL") & _
                """name=""" & "submit" & """" & " alt=""" & "Pague com PagSeguro - é rápido, grátis e seguro!" & """" & " />"
        End If
        Return SourceButton
    End Function

    ''' <summary>
    ''' A clicked image input posts its click coordinates as NAME.x and NAME.y, so the presence of
    ''' "PAGSEGUROGATEWAY.x" shows that this gateway's button submitted the form.
    ''' </summary>
    Public Overrides Function GetBankClick(ByVal PortalID As Integer, ByVal Request As System.Web.HttpRequest) As Boolean
        If Not Request.Form("PAGSEGUROGATEWAY.x") Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Two nested handlers log and email the administrator, so no exception reaches the caller: the
    ''' outer one covers logging and settings, the inner one the PagSeguro lookup and the order
    ''' update.
    ''' </summary>
    Public Overrides Sub AutoResponse(ByVal PortalID As Integer, ByVal Request As System.Web.HttpRequest)
        Try
            Dim strToken As String = String.Empty
            Dim strEmailCobranca As String = String.Empty
            Dim strPagina As String = String.Empty
            Dim strGatewaySettings As String = String.Empty
            Dim settings As Hashtable
            Dim objSettingsController As New SettingsController
            Dim objOrderController As New OrderController
            Dim objProductsController As New ProductController

            UpdateLog("AutoResponse HttpMethod: " & Request.HttpMethod)
            For Each Key As String In Request.Form
                UpdateLog("AutoResponse Key: " & Key & " Value: " & Request.Form(Key))
            Next

            UpdateLog("AutoResponse QueryString")
            For Each Key In Request.QueryString
                UpdateLog("AutoResponse Key: " & Key & " Value: " & Request.QueryString.Item(Key))
            Next

            ' When the setting string is empty, the token, page and email stay empty and the
            ' credentials below are built from empty values.
            strGatewaySettings = GetStoreSetting(PortalID, "PagSeguro.gateway", "None")
            If strGatewaySettings <> "" Then
                settings = createSettingsTable(strGatewaySettings)
                strToken = settings("Token")
                strPagina = settings("Pagina")
                strEmailCobranca = settings("Email_Cobranca")
            End If

            Try

                Dim objUOLAccount As New AccountCredentials(strEmailCobranca, strToken)
                'Verificando se a notificação para uma transação
                Dim notificationCode = Request.Form("notificationCode")
                UpdateLog("PagSeguroID " & strEmailCobranca)
                UpdateLog("notificationCode " & notificationCode)
                ' Only whether the token is present is logged, never its value.
                UpdateLog("Token " & If(String.IsNullOrEmpty(strToken), "(empty)", "(set)"))

                ' Requests without a notificationCode form field are only logged; nothing is
                ' looked up or changed.
                If Not String.IsNullOrEmpty(notificationCode) Then
                    Dim transaction = NotificationService.CheckTransaction(objUOLAccount, notificationCode)
                    UpdateLog("transaction status " & transaction.TransactionStatus.ToString)
                    Dim orderId As Integer
                    Dim orderStatusID As Integer

                    ' The transaction reference is treated as the store OrderID; a non-numeric
                    ' reference makes Convert.ToInt32 throw, and the inner Catch handles it.
                    orderId = Convert.ToInt32(transaction.Reference)
                    ' Only status 7 maps to 30; every other status, including unknown ones, maps
                    ' to 45. For example, status 3 gives 45 and status 7 gives 30.
                    If transaction.TransactionStatus = 1 Then '(1)Aguardando pagamento: o comprador iniciou a transação, mas até o momento o PagSeguro não recebeu nenhuma informação sobre o pagamento;
                        orderStatusID = 45
                    ElseIf transaction.TransactionStatus = 2 Then ' (2)Em análise: o comprador optou por pagar com um cartão de crédito e o PagSeguro está analisando o risco da transação.
                        orderStatusID = 45
                    ElseIf transaction.TransactionStatus = 3 Then '(3)Aprovado: a transação foi paga pelo comprador e o PagSeguro já recebeu uma confirmação da instituição financeira responsável pelo processamento.
                        orderStatusID = 45 ' Confirmada
                    ElseIf transaction.TransactionStatus = 4 Then '(4)Disponível: a transação foi paga e chegou ao final de seu prazo de liberação sem ter sido retornada e sem que haja nenhuma disputa aberta.
                        orderStatusID = 45
                    ElseIf transaction.TransactionStatus = 7 Then '(7)Devolvida: o valor da transação foi devolvido para o comprador.
                        orderStatusID = 30
                    Else
                        orderStatusID = 45
                    End If

                    Dim ObjOrder As NB_Store_OrdersInfo = objOrderController.GetOrder(orderId)

                    'Send the customer notification that the order is complete
                    If Not ObjOrder Is Nothing Then
                        ' An unplaced order is placed only for status 3 or 4. Statuses 1 and 2
                        ' leave it untouched, so a later notification with 3 or 4 can still place
                        ' it, and OrderIsPlaced stops a repeated notification from decrementing
                        ' stock twice.
                        If Not ObjOrder.OrderIsPlaced Then
                            If transaction.TransactionStatus = 3 OrElse transaction.TransactionStatus = 4 Then
                                objProductsController.UpdateStockLevel(ObjOrder.OrderID)
                                ObjOrder.OrderStatusID = orderStatusID

                                Dim userID As Integer = ObjOrder.UserID
                                ' Anonymous orders carry UserID -1, which is shown as 0 in the
                                ' order number.
                                If userID = -1 Then userID = 0
                                ' For PortalID 0, userID 12 and OrderID 345, the pattern gives
                                ' "00-00012-00345-" followed by the order date as yyyyMMdd.
                                ObjOrder.OrderNumber = Format(PortalID, "00") & "-" & userID.ToString("0000#") & "-" & ObjOrder.OrderID.ToString("0000#") & "-" & ObjOrder.OrderDate.ToString("yyyyMMdd")
                                ObjOrder.OrderIsPlaced = True
                                ' The order is saved before the emails go out, so a failing email,
                                ' caught by the inner handler, does not undo the placement.
                                objOrderController.UpdateObjOrder(ObjOrder)

                                'email client
                                SharedFunctions.SendEmailToClient(PortalID, SharedFunctions.GetClientEmail(PortalID, ObjOrder), ObjOrder.OrderNumber, ObjOrder, "paymentOK.email", "pt")
                                'email manager
                                SharedFunctions.SendEmailToManager(PortalID, ObjOrder.OrderNumber, ObjOrder, "paymentOK.email")
                            End If
                        Else
                            ' A later notification for an order that is already placed reverses
                            ' its stock only when the status maps to 30; the check against 30 keeps
                            ' the stock reversal from running more than once.
                            If ObjOrder.OrderStatusID <> 30 AndAlso orderStatusID = 30 Then
                                ' The status is set to 30 and saved only after the stock call,
                                ' which is what the guard above relies on when a notification
                                ' repeats.
                                objProductsController.RemoveModelQtyTrans(ObjOrder.OrderID)
                                ObjOrder.OrderStatusID = 30 ' Voltando a recuperar o EstoqueEsto estático agora...
                                objOrderController.UpdateObjOrder(ObjOrder)
                            End If
                        End If
                    End If

                End If

            Catch e As Exception
                ' Reached on failures of CheckTransaction, the reference conversion, the order
                ' updates or the emails; the administrator email here uses portal 0 rather than
                ' PortalID.
                LogException(e)
                SharedFunctions.SendEmailToAdministrator(0, "createUOLAddress ERROR", e.ToString)
            End Try
        Catch exception As Exception
            LogException(exception)
            SharedFunctions.SendEmailToAdministrator(PortalID, "PagSeguro AutoReturn ERROR", exception.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the paymentSECURITY text by default; it switches to the token-replaced paymentOK text
    ''' only when the cart's order exists and its UserID equals the UserID passed in.
    ''' </summary>
    Public Overrides Function GetCompletedHtml(ByVal PortalID As Integer, ByVal UserID As Integer, ByVal Request As System.Web.HttpRequest) As String
        Dim objCart As NB_Store_CartInfo
        Dim objSettings As New SettingsController
        Dim objOrderController As New OrderController
        Dim objOrder As NB_Store_OrdersInfo
        Dim settingText As NB_Store_SettingsTextInfo
        Dim orderid As Integer = -1
        Dim ack As String = ""
        UpdateLog("GetCompletedHtml HttpMethod: " & Request.HttpMethod)
        For Each Key As String In Request.Form
            UpdateLog("Key: " & Key & " Value: " & Request.Form(Key))
        Next

        UpdateLog("GetCompletedHtml QueryString")
        For Each Key In Request.QueryString
            UpdateLog("GetCompletedHtml Key: " & Key & " Value: " & Request.QueryString.Item(Key))
        Next

        objCart = CurrentCart.GetCurrentCart(PortalID)
        orderid = objCart.OrderID
        settingText = objSettings.GetSettingsText(PortalID, "paymentSECURITY.text", GetCurrentCulture)
        ack = settingText.SettingText
        If IsNumeric(orderid) Then
            objOrder = objOrderController.GetOrder(orderid)
            'load users or anonymous cart
            If Not objOrder Is Nothing Then
                ' This ownership check keeps one user's order details out of another user's
                ' completion page.
                If objOrder.UserID = UserID Then
                    settingText = objSettings.GetSettingsText(PortalID, "paymentOK.text", GetCurrentCulture)
                    ack = settingText.SettingText
                    Dim tokens As New TokenStoreReplace(objOrder, GetMerchantCulture(PortalID))
                    ack = tokens.DoTokenReplace(ack)
                End If
            End If
        End If

        Return ack
    End Function

    ''' <summary>
    ''' Missing keys in the returned Hashtable read as Nothing, and callers index it without
    ''' checking.
    ''' </summary>
    Function createSettingsTable(ByVal SettingsParams As String) As Hashtable
        Dim settings As Hashtable
        settings = ParseGateway(SettingsParams)
        Return settings
    End Function

    ''' <summary>
    ''' Posts the current request's form fields back to Pagina with Comando=validar and the token
    ''' appended, and returns the response body; any error is logged and yields an empty string.
    ''' </summary>
    Public Function ValidaUOL(ByVal Pagina As String, ByVal Token As String) As String
        Dim result As String = String.Empty
        Try
            Dim _PostData As String = HttpContext.Current.Request.Form.ToString + "&Comando=validar&Token=" + Token
            Dim webReq As HttpWebRequest
            webReq = CType(WebRequest.Create(Pagina), HttpWebRequest)
            webReq.Method = "POST"
            ' ContentLength is the character count, which matches the byte count only because
            ' ISO-8859-1 writes one byte per character.
            webReq.ContentLength = _PostData.Length
            webReq.ContentType = "application/x-www-form-urlencoded"
            Using myWriter As System.IO.StreamWriter = _
                                New System.IO.StreamWriter(webReq.GetRequestStream(), System.Text.Encoding.GetEncoding("ISO-8859-1"))
                myWriter.Write(_PostData)
            End Using
            Using webResp As WebResponse = webReq.GetResponse(), sr As System.IO.StreamReader = _
                                New System.IO.StreamReader(webResp.GetResponseStream(), System.Text.Encoding.GetEncoding("ISO-8859-1"))
                result = sr.ReadToEnd()
            End Using
        Catch ex As Exception
            UpdateLog("AutoResponse ValidaUOL ERROR: " & ex.Message)
        Finally
            ' Assigning in Finally makes the function return whatever result holds, an empty
            ' string when the request failed before the response was read.
            ValidaUOL = result
        End Try

    End Function

    ''' <summary>
    ''' The country is fixed to "BRA", CompanyName fills the field the log labels Bairro, and the
    ''' number and complement are fixed to "1" and empty; on failure it logs, emails the
    ''' administrator and returns Nothing.
    ''' </summary>
    Private Function createUOLAddress(ByVal objAInfo As NB_Store_AddressInfo) As Address
        Try
            Dim myAddress As Address
            UpdateLog("createUOLAddress Pais: " & "BRA")
            UpdateLog("createUOLAddress Estado: " & objAInfo.RegionCode)
            UpdateLog("createUOLAddress Cidade: " & objAInfo.City)
            UpdateLog("createUOLAddress Bairro: " & objAInfo.CompanyName)
            UpdateLog("createUOLAddress CEP: " & objAInfo.PostalCode)
            UpdateLog("createUOLAddress Endereco: " & objAInfo.Address1)
            myAddress = New Address( _
            "BRA", _
                    objAInfo.RegionCode, _
                    objAInfo.City, _
                    objAInfo.CompanyName, _
                    objAInfo.PostalCode, _
            objAInfo.Address1, _
            "1", _
            "")

            Return myAddress
        Catch e As Exception
            LogException(e)
            SharedFunctions.SendEmailToAdministrator(0, "createUOLAddress ERROR", e.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The phone argument is overwritten before use, so every sender gets area code "11" and the
    ''' same fixed number; on failure it returns Nothing after logging and emailing.
    ''' </summary>
    Private Function createUOLSender(ByVal pAdressName As String, ByVal pEmail As String, ByVal pPhone As String) As Sender
        Try
            Dim mySender As Sender
            UpdateLog("createUOLSender Nome_Cliente: " & pAdressName)
            UpdateLog("createUOLSender Email: " & pEmail)
            pPhone = "99999999"
            UpdateLog("createUOLSender Fone: " & pPhone)
            mySender = New Sender(pAdressName, pEmail, _
                                  New Phone("11", pPhone))
            Return mySender
        Catch e As Exception
            LogException(e)
            SharedFunctions.SendEmailToAdministrator(0, "createUOLSender ERROR", e.ToString)
            Return Nothing
        End Try
    End Function
End Class
