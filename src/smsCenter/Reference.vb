' Acts as a client proxy for a remote SOAP web service that sends SMS messages. Each public
' operation packs its arguments into an object array in signature order and passes it, with the
' operation name, to the base SoapHttpClientProtocol. The base class serializes the request, posts
' it to Url and returns the deserialized reply at index 0. Each operation also has an Async pair
' that caches a completion delegate in a field and raises a typed Completed event built from the
' InvokeCompletedEventArgs. The constructor reads the endpoint from application settings, and the
' shadowed Url and UseDefaultCredentials properties track whether default credentials were chosen
' by the caller or were only switched on because the endpoint is a localhost port.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace smsCenter
    
    ''' <summary>
    ''' Proxy for the binding named SendSMSSoap. The XmlInclude of Object() lets the XmlSerializer
    ''' write the Object() arrays passed as SendToPhoneNumbers and CCToEmails. Inheriting
    ''' SoapHttpClientProtocol supplies Invoke, InvokeAsync, CancelAsync, Url and the credential
    ''' handling that the members below build on.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SendSMSSoap", [Namespace]:="http://www.smscenter.co.il/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Object()))>  _
    Public Class SendSMS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegates, one per operation, created on the first Async call of that
        ''' operation and reused afterwards. A Nothing value means no asynchronous call of that
        ''' operation has started yet on this instance.
        ''' </summary>
        Private SendMessageOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendMessageWithPriceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendMessagesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendMessagesWithPriceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendMessagesV2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendMessagesReturenMessageIDOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the constructor found a
        ''' non-local endpoint. While it is False, moving Url from a localhost endpoint to another
        ''' host turns default credentials off again. It starts as the Boolean default False until
        ''' the constructor decides.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowing Url setter, so its localhost check runs against
            ' whatever MyBase.Url held before. The settings value must be an absolute URI, because
            ' IsLocalFileSystemWebService parses it with System.Uri.
            Me.Url = Global.My.MySettings.Default.IXLAREN_Library_il_co_smscenter_www_SendSMS
            ' A localhost endpoint on port 1024 or above gets the default credentials of the
            ' running process without the caller asking.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must follow the assignment above. The UseDefaultCredentials setter marks the
                ' choice as explicit, and resetting the flag here lets a later move to a non-local
                ' Url undo a default the caller never requested.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag is set here, and nothing resets it to False
                ' afterwards, so later Url changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can clear default credentials that
        ''' were only turned on for a local service. Example: the instance is built with a localhost
        ''' endpoint on port 8080 (local, flag False), then Url is set to a remote host on port 80.
        ''' All three conditions hold, so UseDefaultCredentials becomes False before the new value
        ''' is stored.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Reads MyBase.Url, the old endpoint, before it is replaced. Both the old and new
                ' values are parsed, so a relative or malformed string here raises
                ' UriFormatException from System.Uri.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly rather than the shadow, so the explicit
                    ' flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller chose a value, which stops the
        ''' Url setter from overriding that choice later.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised through the context captured by InvokeAsync when an asynchronous SendMessage
        ''' finishes, fails or is cancelled. The handler reads Result, Error or Cancelled from the
        ''' args.
        ''' </summary>
        Public Event SendMessageCompleted As SendMessageCompletedEventHandler
        
        Public Event SendMessageWithPriceCompleted As SendMessageWithPriceCompletedEventHandler
        
        Public Event SendMessagesCompleted As SendMessagesCompletedEventHandler
        
        Public Event SendMessagesWithPriceCompleted As SendMessagesWithPriceCompletedEventHandler
        
        Public Event SendMessagesV2Completed As SendMessagesV2CompletedEventHandler
        
        Public Event SendMessagesReturenMessageIDCompleted As SendMessagesReturenMessageIDCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action and namespaces must match the service binding. With the Wrapped
        ''' parameter style the parameter names become the child elements of the request wrapper, so
        ''' renaming a parameter changes what is sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessage", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessage(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long) As SendMessageReturnValues
            ' Invoke finds this method by the name string and maps array entries to its parameters
            ' by position. The array order must therefore match the signature, and the string must
            ' match the method name. The call blocks until the reply arrives and throws a
            ' SoapException when the service returns a fault.
            Dim results() As Object = Me.Invoke("SendMessage", New Object() {UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes})
            ' The reply's single return value sits at index 0; the cast follows the declared
            ' return type.
            Return CType(results(0),SendMessageReturnValues)
        End Function
        
        ''' <summary>
        ''' Starts the call with Nothing as userState, so the completion event cannot be matched to
        ''' this call by state.
        ''' </summary>
        Public Overloads Sub SendMessageAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long)
            Me.SendMessageAsync(UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Nothing)
        End Sub
        
        Public Overloads Sub SendMessageAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal userState As Object)
            ' Binds the callback once; later calls reuse the cached delegate instead of creating a
            ' new one each time.
            If (Me.SendMessageOperationCompleted Is Nothing) Then
                Me.SendMessageOperationCompleted = AddressOf Me.OnSendMessageOperationCompleted
            End If
            ' Returns at once while the request runs in the background.
            ' OnSendMessageOperationCompleted is then posted with an InvokeCompletedEventArgs, and
            ' userState travels unchanged into the event args.
            Me.InvokeAsync("SendMessage", New Object() {UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes}, Me.SendMessageOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Bridges the untyped SendOrPostCallback argument to the typed SendMessageCompleted event.
        ''' </summary>
        Private Sub OnSendMessageOperationCompleted(ByVal arg As Object)
            ' SendMessageCompletedEvent is the hidden backing delegate of the event. When no
            ' handler is attached, the outcome, including any error, is dropped without raising
            ' anything.
            If (Not (Me.SendMessageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are forwarded untouched. Results holds
                ' no usable reply when Error is set, which the Result property guards against.
                RaiseEvent SendMessageCompleted(Me, New SendMessageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same request as SendMessage plus a trailing Price Double, sent under its own SOAP
        ''' action, with the same SendMessageReturnValues reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessageWithPrice", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessageWithPrice(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double) As SendMessageReturnValues
            Dim results() As Object = Me.Invoke("SendMessageWithPrice", New Object() {UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price})
            Return CType(results(0),SendMessageReturnValues)
        End Function
        
        Public Overloads Sub SendMessageWithPriceAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double)
            Me.SendMessageWithPriceAsync(UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the SendMessage async pattern with its own cached delegate and its own event, so
        ''' completions of the two operations never cross.
        ''' </summary>
        Public Overloads Sub SendMessageWithPriceAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumber As String, ByVal Message As String, ByVal CCToEmail As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double, ByVal userState As Object)
            If (Me.SendMessageWithPriceOperationCompleted Is Nothing) Then
                Me.SendMessageWithPriceOperationCompleted = AddressOf Me.OnSendMessageWithPriceOperationCompleted
            End If
            Me.InvokeAsync("SendMessageWithPrice", New Object() {UserName, Password, SenderName, SendToPhoneNumber, Message, CCToEmail, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price}, Me.SendMessageWithPriceOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendMessageWithPriceOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendMessageWithPriceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The args object is built from the same four values as for SendMessage.
                RaiseEvent SendMessageWithPriceCompleted(Me, New SendMessageWithPriceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Multi-recipient variant. Phone numbers and CC e-mails travel as Object() arrays, which
        ''' the XmlInclude on the class makes serializable, with each element written according to
        ''' its runtime type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessages", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessages(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long) As SendMessageReturnValues
            ' Each array is placed in the argument array as a single entry, not expanded, so the
            ' positions still line up with the eleven parameters.
            Dim results() As Object = Me.Invoke("SendMessages", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes})
            Return CType(results(0),SendMessageReturnValues)
        End Function
        
        Public Overloads Sub SendMessagesAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long)
            Me.SendMessagesAsync(UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Nothing)
        End Sub
        
        Public Overloads Sub SendMessagesAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal userState As Object)
            If (Me.SendMessagesOperationCompleted Is Nothing) Then
                Me.SendMessagesOperationCompleted = AddressOf Me.OnSendMessagesOperationCompleted
            End If
            Me.InvokeAsync("SendMessages", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes}, Me.SendMessagesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendMessagesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendMessagesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendMessagesCompleted(Me, New SendMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Combines the array recipients of SendMessages with the Price of SendMessageWithPrice,
        ''' giving twelve arguments in signature order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessagesWithPrice", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessagesWithPrice(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double) As SendMessageReturnValues
            Dim results() As Object = Me.Invoke("SendMessagesWithPrice", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price})
            Return CType(results(0),SendMessageReturnValues)
        End Function
        
        Public Overloads Sub SendMessagesWithPriceAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double)
            Me.SendMessagesWithPriceAsync(UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price, Nothing)
        End Sub
        
        Public Overloads Sub SendMessagesWithPriceAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers() As Object, ByVal Message As String, ByVal CCToEmails() As Object, ByVal SMSOperation As SMSOperation, ByVal DeliveryReportURL As String, ByVal DeliveryReportMask As DeliveryReportMask, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal Price As Double, ByVal userState As Object)
            If (Me.SendMessagesWithPriceOperationCompleted Is Nothing) Then
                Me.SendMessagesWithPriceOperationCompleted = AddressOf Me.OnSendMessagesWithPriceOperationCompleted
            End If
            Me.InvokeAsync("SendMessagesWithPrice", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, Message, CCToEmails, SMSOperation, DeliveryReportURL, DeliveryReportMask, DeliveryDelayInMinutes, ExpirationDelayInMinutes, Price}, Me.SendMessagesWithPriceOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendMessagesWithPriceOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendMessagesWithPriceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendMessagesWithPriceCompleted(Me, New SendMessagesWithPriceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Recipients go as one String rather than an array, and CCToEmail comes before Message.
        ''' The delivery report URL and mask are absent and MessageOption is added. This argument
        ''' order therefore differs from the earlier operations and must not be copied from them.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessagesV2", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessagesV2(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal Price As Double) As SendMessageReturnValues
            ' Eleven entries, in the order of this signature.
            Dim results() As Object = Me.Invoke("SendMessagesV2", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, Price})
            Return CType(results(0),SendMessageReturnValues)
        End Function
        
        Public Overloads Sub SendMessagesV2Async(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal Price As Double)
            Me.SendMessagesV2Async(UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, Price, Nothing)
        End Sub
        
        Public Overloads Sub SendMessagesV2Async(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal Price As Double, ByVal userState As Object)
            If (Me.SendMessagesV2OperationCompleted Is Nothing) Then
                Me.SendMessagesV2OperationCompleted = AddressOf Me.OnSendMessagesV2OperationCompleted
            End If
            Me.InvokeAsync("SendMessagesV2", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, Price}, Me.SendMessagesV2OperationCompleted, userState)
        End Sub
        
        Private Sub OnSendMessagesV2OperationCompleted(ByVal arg As Object)
            If (Not (Me.SendMessagesV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendMessagesV2Completed(Me, New SendMessagesV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same inputs as SendMessagesV2 with GroupCodes inserted before Price. The reply is a
        ''' SendSMSMessagesReturenMessageID object that pairs the status with a message ID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.smscenter.co.il/SendMessagesReturenMessageID", RequestNamespace:="http://www.smscenter.co.il/", ResponseNamespace:="http://www.smscenter.co.il/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendMessagesReturenMessageID(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal GroupCodes As String, ByVal Price As Double) As SendSMSMessagesReturenMessageID
            Dim results() As Object = Me.Invoke("SendMessagesReturenMessageID", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, GroupCodes, Price})
            ' This cast target differs from every other operation in the class and matches the
            ' declared return type.
            Return CType(results(0),SendSMSMessagesReturenMessageID)
        End Function
        
        Public Overloads Sub SendMessagesReturenMessageIDAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal GroupCodes As String, ByVal Price As Double)
            Me.SendMessagesReturenMessageIDAsync(UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, GroupCodes, Price, Nothing)
        End Sub
        
        ''' <summary>
        ''' The same lazy delegate binding and InvokeAsync pattern, using the twelve arguments in
        ''' this signature's order.
        ''' </summary>
        Public Overloads Sub SendMessagesReturenMessageIDAsync(ByVal UserName As String, ByVal Password As String, ByVal SenderName As String, ByVal SendToPhoneNumbers As String, ByVal CCToEmail As String, ByVal Message As String, ByVal SMSOperation As SMSOperation, ByVal DeliveryDelayInMinutes As Long, ByVal ExpirationDelayInMinutes As Long, ByVal MessageOption As MessageOptions, ByVal GroupCodes As String, ByVal Price As Double, ByVal userState As Object)
            If (Me.SendMessagesReturenMessageIDOperationCompleted Is Nothing) Then
                Me.SendMessagesReturenMessageIDOperationCompleted = AddressOf Me.OnSendMessagesReturenMessageIDOperationCompleted
            End If
            Me.InvokeAsync("SendMessagesReturenMessageID", New Object() {UserName, Password, SenderName, SendToPhoneNumbers, CCToEmail, Message, SMSOperation, DeliveryDelayInMinutes, ExpirationDelayInMinutes, MessageOption, GroupCodes, Price}, Me.SendMessagesReturenMessageIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendMessagesReturenMessageIDOperationCompleted(ByVal arg As Object)
            ' As with the other operations, a completion with no attached handler is discarded.
            If (Not (Me.SendMessagesReturenMessageIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SendMessagesReturenMessageIDCompleted(Me, New SendMessagesReturenMessageIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call that was started with the same userState object.
        ''' For SendMessage, the Completed event then reports Cancelled as True, and reading Result
        ''' throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing url short-circuits to False before any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for relative or malformed strings, so every
            ' caller must supply an absolute URL.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Data type for the SendMessagesReturenMessageID reply. XmlSerializer maps it through its
    ''' public read-write properties and needs the implicit parameterless constructor.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.smscenter.co.il/")>  _
    Public Class SendSMSMessagesReturenMessageID
        
        ''' <summary>
        ''' Status value from the service, of the same type the other operations return directly.
        ''' </summary>
        Private responseField As SendMessageReturnValues
        
        ''' <summary>
        ''' Identifier for the sent message; it stays at the Long default 0 if the reply carries no
        ''' MessageID element.
        ''' </summary>
        Private messageIDField As Long
        
        ''' <summary>
        ''' Plain backing-field property so the serializer can both read and write the status.
        ''' </summary>
        Public Property Response() As SendMessageReturnValues
            Get
                Return Me.responseField
            End Get
            Set
                Me.responseField = value
            End Set
        End Property
        
        Public Property MessageID() As Long
            Get
                Return Me.messageIDField
            End Get
            Set
                Me.messageIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion args for the asynchronous SendMessage. The base AsyncCompletedEventArgs
    ''' holds Error, Cancelled and UserState.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SendMessageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results array from InvokeCompletedEventArgs; index 0 holds the reply only when the
        ''' call succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as OnSendMessageOperationCompleted, creates
        ''' instances.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As SendMessageReturnValues
            Get
                ' Throws before results is touched: a TargetInvocationException wrapping Error
                ' when the call failed, or an InvalidOperationException when it was cancelled.
                ' Handlers should therefore check Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' Reached only on success, where index 0 holds the deserialized
                ' SendMessageReturnValues.
                Return CType(Me.results(0),SendMessageReturnValues)
            End Get
        End Property
    End Class
    
End Namespace
