Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PedidoSite.OctopusWs2
    
    ''' <summary>
    ''' SOAP RPC client for the store service. Each operation has a blocking function, two ...Async
    ''' overloads and a matching ...Completed event. Every call takes the token as its first
    ''' argument, and this class keeps no per-call state apart from the cached completion delegates.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WebServiceSoapBinding", [Namespace]:="http://ws2.lojcomm.com.br/octopus/2.0/wsdl/")>  _
    Public Class OctopusWs2
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each completion delegate is created on the first asynchronous call of its operation and
        ''' reused after that. Keeping one per operation lets each finished call reach the matching
        ''' event.
        ''' </summary>
        Private getOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Like the other completion fields, this stays Nothing until the first
        ''' getUnreadedOrdersAsync call. The blocking getUnreadedOrders path never reads or writes
        ''' it, so a client used only synchronously never creates any of these delegates.
        ''' </summary>
        Private getUnreadedOrdersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getOrdersByRefOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getOrdersByDateOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Each field is paired with one On...OperationCompleted method. Pointing this field at
        ''' another handler would raise that handler's Completed event for setProperty calls, since
        ''' each handler wraps the results in its own operation's event-args type.
        ''' </summary>
        Private setPropertyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setPaymentOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendMailOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getStockOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setStockOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setStocksOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getPriceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setPriceOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setPricesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private setPriceFullOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is the last of sixteen completion fields, one per operation. Adding an operation
        ''' means adding a field, an event, a delegate type, an event-args class, the blocking
        ''' function, both Async overloads and the completion handler.
        ''' </summary>
        Private setPriceJsonOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once UseDefaultCredentials belongs to the caller, or when the starting
        ''' address was remote. While it is True, the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The address comes from application settings, so the target is changed in configuration
        ''' and not in this code. If that setting holds text that is not an absolute URI, the
        ''' constructor throws UriFormatException, because IsLocalFileSystemWebService parses the
        ''' address right after it is assigned.
        ''' </summary>
        Public Sub New()
            ' The base constructor runs first, so the protocol's own defaults exist before the
            ' shadowed Url and UseDefaultCredentials setters below read and change them.
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter, so its credential rule also
            ' applies to the configured address.
            Me.Url = My.MySettings.Default.PedidoSiteServer_Lojcomm_br_com_lojcomm_ws2_OctopusWs2
            ' For a local address the process's own credentials are sent. The flag stays False, so
            ' pointing Url at a remote host later turns them off again.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' The assignment on the previous line went through the shadowed
                ' UseDefaultCredentials setter, which set the flag to True. This line resets it so
                ' the local default still counts as automatic. Without it, a later move to a
                ' remote Url would keep sending the process's credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote address the flag is set as if the caller had chosen. Later Url
                ' changes then never alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This is Shadows, not Overrides. Assignments made through a reference typed as the base
        ''' protocol class skip the credential handling in this setter.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' The value is not cached in this class but lives in the base protocol. Reads
                ' through this property and reads through a base-typed reference therefore always
                ' agree.
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are switched off only when all three conditions hold: the
                ' current address is local, the caller never set UseDefaultCredentials, and the
                ' new address is not local. A choice the caller made therefore survives any later
                ' change of Url.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This runs only when all three checks have passed. AndAlso stops at the first
                    ' False, so the new value is parsed only if the old address was local and the
                    ' flag was False. In every other case a malformed address is stored without an
                    ' exception from this setter. MyBase is used so this automatic switch-off does
                    ' not set the flag. Example: the current address is localhost on port 8080,
                    ' the flag is False and the new host is remote. Default credentials go off and
                    ' the flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the check, because the check reads the old
                ' one through MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is Shadows, like Url. An assignment through a base-typed reference changes the
        ''' credentials without setting the flag, so a later move of Url from a local to a remote
        ''' address may switch them off again.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' The getter reads the base value directly. The flag never affects what is
                ' returned.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Assigning False counts as explicit, and so does assigning the value already
                ' held. Either way, later Url changes leave UseDefaultCredentials exactly as the
                ' caller set it.
                MyBase.UseDefaultCredentials = value
                ' Marks the setting as the caller's own, so the Url setter no longer switches
                ' credentials off when moving away from a local address.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only for calls started by getOrderAsync, through OngetOrderOperationCompleted.
        ''' The blocking getOrder returns its result directly and never raises it. A handler
        ''' attached after a call has started still receives that call's completion, because
        ''' subscribers are checked only when the call finishes.
        ''' </summary>
        Public Event getOrderCompleted As getOrderCompletedEventHandler
        
        ''' <summary>
        ''' Each Completed event has a handler type bound to its own event-args class, so a handler
        ''' written for one operation cannot be attached to another.
        ''' </summary>
        Public Event getUnreadedOrdersCompleted As getUnreadedOrdersCompletedEventHandler
        
        Public Event getOrdersByRefCompleted As getOrdersByRefCompletedEventHandler
        
        Public Event getOrdersByDateCompleted As getOrdersByDateCompletedEventHandler
        
        Public Event setPropertyCompleted As setPropertyCompletedEventHandler
        
        Public Event setStatusCompleted As setStatusCompletedEventHandler
        
        Public Event setPaymentCompleted As setPaymentCompletedEventHandler
        
        ''' <summary>
        ''' No event is raised for a blocking sendMail call, whether it returns or throws. Only
        ''' calls made through sendMailAsync end here.
        ''' </summary>
        Public Event sendMailCompleted As sendMailCompletedEventHandler
        
        Public Event getStockCompleted As getStockCompletedEventHandler
        
        Public Event setStockCompleted As setStockCompletedEventHandler
        
        Public Event setStocksCompleted As setStocksCompletedEventHandler
        
        Public Event getPriceCompleted As getPriceCompletedEventHandler
        
        Public Event setPriceCompleted As setPriceCompletedEventHandler
        
        Public Event setPricesCompleted As setPricesCompletedEventHandler
        
        Public Event setPriceFullCompleted As setPriceFullCompletedEventHandler
        
        ''' <summary>
        ''' As with the other events, it is raised on the synchronization context captured when
        ''' setPriceJsonAsync was called, not necessarily on the thread that received the response.
        ''' </summary>
        Public Event setPriceJsonCompleted As setPriceJsonCompletedEventHandler
        
        ''' <summary>
        ''' The action string is sent as the SOAPAction header, and the request and response wrapper
        ''' elements are qualified with the message namespace. In RPC style each parameter becomes a
        ''' part named after it, so renaming a parameter in the signature changes the message the
        ''' service receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getOrder", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getOrder(ByVal token As String, ByVal ref As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> String
            ' The first argument must equal this method's own name, because the base class uses
            ' that name to find the SOAP attributes on the method. The array must list the
            ' parameters in the same order and count as the signature, since values are matched to
            ' message parts by position.
            Dim results() As Object = Me.Invoke("getOrder", New Object() {token, ref})
            ' The response carries a single part named "Result", so results has one element. A
            ' missing value comes back as Nothing and passes through the String conversion
            ' unchanged, so callers must allow for a null string.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Shorthand that passes no userState. Use the three-argument overload when the call must
        ''' be matched in the event or cancelled with CancelAsync.
        ''' </summary>
        Public Overloads Sub getOrderAsync(ByVal token As String, ByVal ref As Integer)
            Me.getOrderAsync(token, ref, Nothing)
        End Sub
        
        Public Overloads Sub getOrderAsync(ByVal token As String, ByVal ref As Integer, ByVal userState As Object)
            ' Creating the delegate lazily keeps a single instance for all calls of this
            ' operation.
            If (Me.getOrderOperationCompleted Is Nothing) Then
                Me.getOrderOperationCompleted = AddressOf Me.OngetOrderOperationCompleted
            End If
            ' userState comes back unchanged in the completed event, and CancelAsync uses it to
            ' find this call. The completion is delivered on the synchronization context that was
            ' current when this call was made, so handlers started from a Windows Forms thread run
            ' on that thread.
            Me.InvokeAsync("getOrder", New Object() {token, ref}, Me.getOrderOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once for every finished call, whether it succeeded, failed or was cancelled. The
        ''' outcome arrives in the arguments, not as an exception thrown here.
        ''' </summary>
        Private Sub OngetOrderOperationCompleted(ByVal arg As Object)
            ' getOrderCompletedEvent is the hidden field behind the event. With no handler
            ' attached, the result is dropped without building event arguments.
            If (Not (Me.getOrderCompletedEvent) Is Nothing) Then
                ' The cast holds because InvokeAsync gives this callback the
                ' InvokeCompletedEventArgs it built for the finished call. One typed args object
                ' is created per completion, and every attached handler gets that same instance.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error, Cancelled and UserState are passed on as they arrived. Handlers should
                ' check Error and Cancelled before using the result.
                RaiseEvent getOrderCompleted(Me, New getOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is the only operation here whose message carries the token and nothing else. Like
        ''' getOrder, it returns the Result part as a string, and the client does not parse that
        ''' text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getUnreadedOrders", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getUnreadedOrders(ByVal token As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> String
            ' The one-element array matches the single token parameter, following the same
            ' positional rule as getOrder.
            Dim results() As Object = Me.Invoke("getUnreadedOrders", New Object() {token})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getUnreadedOrdersAsync(ByVal token As String)
            Me.getUnreadedOrdersAsync(token, Nothing)
        End Sub
        
        ''' <summary>
        ''' Two calls in flight at once both complete through this one shared delegate. The
        ''' userState passed here is what lets a handler tell them apart.
        ''' </summary>
        Public Overloads Sub getUnreadedOrdersAsync(ByVal token As String, ByVal userState As Object)
            If (Me.getUnreadedOrdersOperationCompleted Is Nothing) Then
                Me.getUnreadedOrdersOperationCompleted = AddressOf Me.OngetUnreadedOrdersOperationCompleted
            End If
            Me.InvokeAsync("getUnreadedOrders", New Object() {token}, Me.getUnreadedOrdersOperationCompleted, userState)
        End Sub
        
        Private Sub OngetUnreadedOrdersOperationCompleted(ByVal arg As Object)
            ' The check reads the event's hidden backing field. If every handler is removed before
            ' the call finishes, the completion is dropped here without notice.
            If (Not (Me.getUnreadedOrdersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getUnreadedOrdersCompleted(Me, New getUnreadedOrdersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' from and to are Integers here but Strings in getOrdersByDate. Both operations return the
        ''' Result part as a string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getOrdersByRef", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getOrdersByRef(ByVal token As String, ByVal from As Integer, ByVal [to] As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> String
            ' from and to are sent exactly as given. This client does not check their order or
            ' range.
            Dim results() As Object = Me.Invoke("getOrdersByRef", New Object() {token, from, [to]})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' to is bracketed because To is a Visual Basic keyword. The brackets are not part of the
        ''' name, so the parameter and its message part are still called to.
        ''' </summary>
        Public Overloads Sub getOrdersByRefAsync(ByVal token As String, ByVal from As Integer, ByVal [to] As Integer)
            Me.getOrdersByRefAsync(token, from, [to], Nothing)
        End Sub
        
        Public Overloads Sub getOrdersByRefAsync(ByVal token As String, ByVal from As Integer, ByVal [to] As Integer, ByVal userState As Object)
            If (Me.getOrdersByRefOperationCompleted Is Nothing) Then
                Me.getOrdersByRefOperationCompleted = AddressOf Me.OngetOrdersByRefOperationCompleted
            End If
            ' This array must list token, from and to in the same order as the blocking
            ' getOrdersByRef, since values are matched to parts by position.
            Me.InvokeAsync("getOrdersByRef", New Object() {token, from, [to]}, Me.getOrdersByRefOperationCompleted, userState)
        End Sub
        
        Private Sub OngetOrdersByRefOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrdersByRefCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getOrdersByRefCompleted(Me, New getOrdersByRefCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The shape is the same as getOrdersByRef, but both range bounds are strings. Which text
        ''' the service accepts is decided on the service side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getOrdersByDate", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getOrdersByDate(ByVal token As String, ByVal from As String, ByVal [to] As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> String
            ' The dates travel as plain strings. This client applies no format, parsing or
            ' validation to them.
            Dim results() As Object = Me.Invoke("getOrdersByDate", New Object() {token, from, [to]})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getOrdersByDateAsync(ByVal token As String, ByVal from As String, ByVal [to] As String)
            Me.getOrdersByDateAsync(token, from, [to], Nothing)
        End Sub
        
        ''' <summary>
        ''' The four-argument overload is the one that does the work. The shorter overload forwards
        ''' here with Nothing as userState.
        ''' </summary>
        Public Overloads Sub getOrdersByDateAsync(ByVal token As String, ByVal from As String, ByVal [to] As String, ByVal userState As Object)
            If (Me.getOrdersByDateOperationCompleted Is Nothing) Then
                Me.getOrdersByDateOperationCompleted = AddressOf Me.OngetOrdersByDateOperationCompleted
            End If
            Me.InvokeAsync("getOrdersByDate", New Object() {token, from, [to]}, Me.getOrdersByDateOperationCompleted, userState)
        End Sub
        
        Private Sub OngetOrdersByDateOperationCompleted(ByVal arg As Object)
            If (Not (Me.getOrdersByDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getOrdersByDateCompleted(Me, New getOrdersByDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Value is typed Object, so its runtime type decides how it is encoded in the message. A
        ''' type the SOAP serializer cannot map raises an error when the call is made, not at
        ''' compile time.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setProperty", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setProperty(ByVal token As String, ByVal ref As Integer, ByVal KEY As String, ByVal Value As Object) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            ' Value goes into the array as it arrived. A value type such as an Integer is already
            ' boxed on entry, because the parameter is typed Object. Under RPC style the part
            ' takes the parameter's name, so KEY is sent with that exact spelling.
            Dim results() As Object = Me.Invoke("setProperty", New Object() {token, ref, KEY, Value})
            ' CType of a Nothing result to Boolean yields False. False can therefore mean either a
            ' refusal or a response with no value.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setPropertyAsync(ByVal token As String, ByVal ref As Integer, ByVal KEY As String, ByVal Value As Object)
            Me.setPropertyAsync(token, ref, KEY, Value, Nothing)
        End Sub
        
        Public Overloads Sub setPropertyAsync(ByVal token As String, ByVal ref As Integer, ByVal KEY As String, ByVal Value As Object, ByVal userState As Object)
            If (Me.setPropertyOperationCompleted Is Nothing) Then
                Me.setPropertyOperationCompleted = AddressOf Me.OnsetPropertyOperationCompleted
            End If
            ' The array must match the one in the blocking setProperty, so the synchronous and
            ' asynchronous paths send the same four parts in the same order.
            Me.InvokeAsync("setProperty", New Object() {token, ref, KEY, Value}, Me.setPropertyOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPropertyOperationCompleted(ByVal arg As Object)
            If (Not (Me.setPropertyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPropertyCompleted(Me, New setPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' status is sent as free text, and the Boolean Result is the only outcome returned. A
        ''' fault raised by the service reaches the caller as a SoapException thrown from Invoke and
        ''' not as False.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setStatus", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setStatus(ByVal token As String, ByVal ref As Integer, ByVal status As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setStatus", New Object() {token, ref, status})
            ' As in setProperty, False covers both an explicit False and a missing result.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setStatusAsync(ByVal token As String, ByVal ref As Integer, ByVal status As String)
            Me.setStatusAsync(token, ref, status, Nothing)
        End Sub
        
        Public Overloads Sub setStatusAsync(ByVal token As String, ByVal ref As Integer, ByVal status As String, ByVal userState As Object)
            If (Me.setStatusOperationCompleted Is Nothing) Then
                Me.setStatusOperationCompleted = AddressOf Me.OnsetStatusOperationCompleted
            End If
            Me.InvokeAsync("setStatus", New Object() {token, ref, status}, Me.setStatusOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.setStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setStatusCompleted(Me, New setStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The shape matches setStatus: token, an integer ref and one string, with the payment text
        ''' sent unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setPayment", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setPayment(ByVal token As String, ByVal ref As Integer, ByVal payment As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setPayment", New Object() {token, ref, payment})
            ' CType(Nothing, Boolean) gives False, as in the other Boolean operations.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setPaymentAsync(ByVal token As String, ByVal ref As Integer, ByVal payment As String)
            Me.setPaymentAsync(token, ref, payment, Nothing)
        End Sub
        
        Public Overloads Sub setPaymentAsync(ByVal token As String, ByVal ref As Integer, ByVal payment As String, ByVal userState As Object)
            If (Me.setPaymentOperationCompleted Is Nothing) Then
                Me.setPaymentOperationCompleted = AddressOf Me.OnsetPaymentOperationCompleted
            End If
            Me.InvokeAsync("setPayment", New Object() {token, ref, payment}, Me.setPaymentOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPaymentOperationCompleted(ByVal arg As Object)
            If (Not (Me.setPaymentCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPaymentCompleted(Me, New setPaymentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes exactly the same arguments as getOrder and also returns a string. Only the
        ''' action and the operation name differ, so calling one in place of the other compiles
        ''' without any warning.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.sendMail", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function sendMail(ByVal token As String, ByVal ref As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> String
            Dim results() As Object = Me.Invoke("sendMail", New Object() {token, ref})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub sendMailAsync(ByVal token As String, ByVal ref As Integer)
            Me.sendMailAsync(token, ref, Nothing)
        End Sub
        
        Public Overloads Sub sendMailAsync(ByVal token As String, ByVal ref As Integer, ByVal userState As Object)
            If (Me.sendMailOperationCompleted Is Nothing) Then
                Me.sendMailOperationCompleted = AddressOf Me.OnsendMailOperationCompleted
            End If
            Me.InvokeAsync("sendMail", New Object() {token, ref}, Me.sendMailOperationCompleted, userState)
        End Sub
        
        Private Sub OnsendMailOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendMailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendMailCompleted(Me, New sendMailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ref is a String here, while the order operations take an Integer ref. The Result part is
        ''' typed Object, so no conversion takes place.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getStock", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getStock(ByVal token As String, ByVal ref As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Object
            Dim results() As Object = Me.Invoke("getStock", New Object() {token, ref})
            ' Returned without conversion. The caller receives whatever object the SOAP
            ' deserializer built for the Result part, possibly Nothing, and should test its type
            ' before casting.
            Return results(0)
        End Function
        
        Public Overloads Sub getStockAsync(ByVal token As String, ByVal ref As String)
            Me.getStockAsync(token, ref, Nothing)
        End Sub
        
        Public Overloads Sub getStockAsync(ByVal token As String, ByVal ref As String, ByVal userState As Object)
            If (Me.getStockOperationCompleted Is Nothing) Then
                Me.getStockOperationCompleted = AddressOf Me.OngetStockOperationCompleted
            End If
            Me.InvokeAsync("getStock", New Object() {token, ref}, Me.getStockOperationCompleted, userState)
        End Sub
        
        Private Sub OngetStockOperationCompleted(ByVal arg As Object)
            If (Not (Me.getStockCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getStockCompleted(Me, New getStockCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' qt is sent as an Integer exactly as given. This client does not check its sign or range.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setStock", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setStock(ByVal token As String, ByVal ref As String, ByVal qt As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setStock", New Object() {token, ref, qt})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setStockAsync(ByVal token As String, ByVal ref As String, ByVal qt As Integer)
            Me.setStockAsync(token, ref, qt, Nothing)
        End Sub
        
        Public Overloads Sub setStockAsync(ByVal token As String, ByVal ref As String, ByVal qt As Integer, ByVal userState As Object)
            If (Me.setStockOperationCompleted Is Nothing) Then
                Me.setStockOperationCompleted = AddressOf Me.OnsetStockOperationCompleted
            End If
            Me.InvokeAsync("setStock", New Object() {token, ref, qt}, Me.setStockOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetStockOperationCompleted(ByVal arg As Object)
            If (Not (Me.setStockCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setStockCompleted(Me, New setStockCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The whole batch travels as one csv string that this client neither builds nor checks.
        ''' One Boolean answers for the entire batch.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setStocks", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setStocks(ByVal token As String, ByVal csv As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setStocks", New Object() {token, csv})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setStocksAsync(ByVal token As String, ByVal csv As String)
            Me.setStocksAsync(token, csv, Nothing)
        End Sub
        
        Public Overloads Sub setStocksAsync(ByVal token As String, ByVal csv As String, ByVal userState As Object)
            If (Me.setStocksOperationCompleted Is Nothing) Then
                Me.setStocksOperationCompleted = AddressOf Me.OnsetStocksOperationCompleted
            End If
            Me.InvokeAsync("setStocks", New Object() {token, csv}, Me.setStocksOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetStocksOperationCompleted(ByVal arg As Object)
            If (Not (Me.setStocksCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setStocksCompleted(Me, New setStocksCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This returns Object like getStock. priceGroup goes out as an Integer after the String
        ''' ref, in the order of the signature.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.getPrice", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function getPrice(ByVal token As String, ByVal ref As String, ByVal priceGroup As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> Object
            Dim results() As Object = Me.Invoke("getPrice", New Object() {token, ref, priceGroup})
            Return results(0)
        End Function
        
        Public Overloads Sub getPriceAsync(ByVal token As String, ByVal ref As String, ByVal priceGroup As Integer)
            Me.getPriceAsync(token, ref, priceGroup, Nothing)
        End Sub
        
        Public Overloads Sub getPriceAsync(ByVal token As String, ByVal ref As String, ByVal priceGroup As Integer, ByVal userState As Object)
            If (Me.getPriceOperationCompleted Is Nothing) Then
                Me.getPriceOperationCompleted = AddressOf Me.OngetPriceOperationCompleted
            End If
            Me.InvokeAsync("getPrice", New Object() {token, ref, priceGroup}, Me.getPriceOperationCompleted, userState)
        End Sub
        
        Private Sub OngetPriceOperationCompleted(ByVal arg As Object)
            If (Not (Me.getPriceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getPriceCompleted(Me, New getPriceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' price is a String, so its number format, such as the decimal separator, is whatever the
        ''' caller supplies. Nothing here converts or checks it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setPrice", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setPrice(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setPrice", New Object() {token, ref, price, priceGroup})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setPriceAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer)
            Me.setPriceAsync(token, ref, price, priceGroup, Nothing)
        End Sub
        
        Public Overloads Sub setPriceAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal userState As Object)
            If (Me.setPriceOperationCompleted Is Nothing) Then
                Me.setPriceOperationCompleted = AddressOf Me.OnsetPriceOperationCompleted
            End If
            Me.InvokeAsync("setPrice", New Object() {token, ref, price, priceGroup}, Me.setPriceOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPriceOperationCompleted(ByVal arg As Object)
            If (Not (Me.setPriceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPriceCompleted(Me, New setPriceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same pattern as setStocks: a single csv string in and a single Boolean out for the whole
        ''' batch.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setPrices", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setPrices(ByVal token As String, ByVal csv As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            Dim results() As Object = Me.Invoke("setPrices", New Object() {token, csv})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub setPricesAsync(ByVal token As String, ByVal csv As String)
            Me.setPricesAsync(token, csv, Nothing)
        End Sub
        
        Public Overloads Sub setPricesAsync(ByVal token As String, ByVal csv As String, ByVal userState As Object)
            If (Me.setPricesOperationCompleted Is Nothing) Then
                Me.setPricesOperationCompleted = AddressOf Me.OnsetPricesOperationCompleted
            End If
            Me.InvokeAsync("setPrices", New Object() {token, csv}, Me.setPricesOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPricesOperationCompleted(ByVal arg As Object)
            If (Not (Me.setPricesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPricesCompleted(Me, New setPricesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike setPrice, this returns Object. No CType is applied, so a missing result stays
        ''' Nothing and does not become False.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setPriceFull", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setPriceFull(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Object
            Dim results() As Object = Me.Invoke("setPriceFull", New Object() {token, ref, price, priceGroup, discRate})
            ' The raw Result part is handed back, the same way as in getStock and getPrice.
            Return results(0)
        End Function
        
        Public Overloads Sub setPriceFullAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String)
            Me.setPriceFullAsync(token, ref, price, priceGroup, discRate, Nothing)
        End Sub
        
        Public Overloads Sub setPriceFullAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String, ByVal userState As Object)
            If (Me.setPriceFullOperationCompleted Is Nothing) Then
                Me.setPriceFullOperationCompleted = AddressOf Me.OnsetPriceFullOperationCompleted
            End If
            Me.InvokeAsync("setPriceFull", New Object() {token, ref, price, priceGroup, discRate}, Me.setPriceFullOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPriceFullOperationCompleted(ByVal arg As Object)
            If (Not (Me.setPriceFullCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPriceFullCompleted(Me, New setPriceFullCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' sJson is sent as ordinary string content. The client does not parse or validate it as
        ''' JSON.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("http://ws2.lojcomm.com.br/octopus/2.0/action/WebService.setPriceJson", RequestNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/", ResponseNamespace:="http://ws2.lojcomm.com.br/octopus/2.0/message/")>  _
        Public Function setPriceJson(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String, ByVal codAvailability As Integer, ByVal codStatus As Integer, ByVal sJson As String) As <System.Xml.Serialization.SoapElementAttribute("Result")> Boolean
            ' Eight values go out in the same order as the signature. Swapping two Integer or two
            ' String parameters still compiles but sends values in the wrong parts.
            Dim results() As Object = Me.Invoke("setPriceJson", New Object() {token, ref, price, priceGroup, discRate, codAvailability, codStatus, sJson})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The short overload forwards all eight values in signature order and adds Nothing as
        ''' userState.
        ''' </summary>
        Public Overloads Sub setPriceJsonAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String, ByVal codAvailability As Integer, ByVal codStatus As Integer, ByVal sJson As String)
            Me.setPriceJsonAsync(token, ref, price, priceGroup, discRate, codAvailability, codStatus, sJson, Nothing)
        End Sub
        
        Public Overloads Sub setPriceJsonAsync(ByVal token As String, ByVal ref As String, ByVal price As String, ByVal priceGroup As Integer, ByVal discRate As String, ByVal codAvailability As Integer, ByVal codStatus As Integer, ByVal sJson As String, ByVal userState As Object)
            If (Me.setPriceJsonOperationCompleted Is Nothing) Then
                Me.setPriceJsonOperationCompleted = AddressOf Me.OnsetPriceJsonOperationCompleted
            End If
            ' The argument array must stay identical to the one in the blocking setPriceJson.
            ' Otherwise the two paths send different messages for the same call.
            Me.InvokeAsync("setPriceJson", New Object() {token, ref, price, priceGroup, discRate, codAvailability, codStatus, sJson}, Me.setPriceJsonOperationCompleted, userState)
        End Sub
        
        Private Sub OnsetPriceJsonOperationCompleted(ByVal arg As Object)
            ' The completion pattern is the same as for the other fifteen operations. Only the
            ' event and the event-args type differ.
            If (Not (Me.setPriceJsonCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent setPriceJsonCompleted(Me, New setPriceJsonCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class without change. Pass the userState that was given to an
        ''' ...Async call to cancel that call; its completed event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' A call through a base-typed reference reaches the same base method, so this
            ' shadowing changes nothing in behaviour.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only when the host name is localhost, in any letter case, and the port is
        ''' 1024 or higher. The constructor and the Url setter use this result to decide whether
        ''' default credentials apply.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the String.Empty instance return False here. Any other string reaches
            ' the Uri constructor below, which throws UriFormatException unless the string is an
            ' absolute URI.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' When the address names no port, Port takes the scheme's default. An http address on
            ' localhost without a port therefore reads as 80.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Worked cases: localhost on port 8080 gives True. LOCALHOST on port 8080 also gives
            ' True, because the comparison ignores case. localhost on port 80 gives False. A
            ' numeric loopback address on port 8080 gives False, because only the host name is
            ' compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every other absolute address falls through to False, including any remote host and
            ' localhost below port 1024.
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' sender is the OctopusWs2 instance that started the call, since each completion handler
    ''' passes Me to RaiseEvent.
    ''' </summary>
    Public Delegate Sub getOrderCompletedEventHandler(ByVal sender As Object, ByVal e As getOrderCompletedEventArgs)
    
    ''' <summary>
    ''' Error, Cancelled and UserState come from AsyncCompletedEventArgs. The response parts are
    ''' kept in the results field.
    ''' </summary>
    Public Class getOrderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' This holds the array reference passed to the constructor. No copy is made, and for this
        ''' operation the Result part is its first element.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly, here
        ''' OngetOrderOperationCompleted, creates it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' In Visual Basic, MyBase.New must be the first statement of the constructor. It
            ' records the exception, the cancelled flag and userState.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub getUnreadedOrdersCompletedEventHandler(ByVal sender As Object, ByVal e As getUnreadedOrdersCompletedEventArgs)
    
    ''' <summary>
    ''' The layout is the same as getOrderCompletedEventArgs. All sixteen event-args classes here
    ''' share it and differ only in name.
    ''' </summary>
    Public Class getUnreadedOrdersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub getOrdersByRefCompletedEventHandler(ByVal sender As Object, ByVal e As getOrdersByRefCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout again. Its results array carries the Result string of getOrdersByRef.
    ''' </summary>
    Public Class getOrdersByRefCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub getOrdersByDateCompletedEventHandler(ByVal sender As Object, ByVal e As getOrdersByDateCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout, created only by OngetOrdersByDateOperationCompleted.
    ''' </summary>
    Public Class getOrdersByDateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPropertyCompletedEventHandler(ByVal sender As Object, ByVal e As setPropertyCompletedEventArgs)
    
    ''' <summary>
    ''' No CType runs on this path. The array keeps the raw deserialized value, whereas the blocking
    ''' setProperty turns a Nothing result into False.
    ''' </summary>
    Public Class setPropertyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setStatusCompletedEventHandler(ByVal sender As Object, ByVal e As setStatusCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout, holding the setStatus results exactly as delivered.
    ''' </summary>
    Public Class setStatusCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPaymentCompletedEventHandler(ByVal sender As Object, ByVal e As setPaymentCompletedEventArgs)
    
    Public Class setPaymentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub sendMailCompletedEventHandler(ByVal sender As Object, ByVal e As sendMailCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout, created only by OnsendMailOperationCompleted.
    ''' </summary>
    Public Class sendMailCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub getStockCompletedEventHandler(ByVal sender As Object, ByVal e As getStockCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout. Its Result element is typed Object, as in the blocking getStock.
    ''' </summary>
    Public Class getStockCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setStockCompletedEventHandler(ByVal sender As Object, ByVal e As setStockCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout, holding the setStock results exactly as delivered.
    ''' </summary>
    Public Class setStockCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setStocksCompletedEventHandler(ByVal sender As Object, ByVal e As setStocksCompletedEventArgs)
    
    Public Class setStocksCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub getPriceCompletedEventHandler(ByVal sender As Object, ByVal e As getPriceCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout. Its Result element is typed Object, as in the blocking getPrice.
    ''' </summary>
    Public Class getPriceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPriceCompletedEventHandler(ByVal sender As Object, ByVal e As setPriceCompletedEventArgs)
    
    Public Class setPriceCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPricesCompletedEventHandler(ByVal sender As Object, ByVal e As setPricesCompletedEventArgs)
    
    Public Class setPricesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPriceFullCompletedEventHandler(ByVal sender As Object, ByVal e As setPriceFullCompletedEventArgs)
    
    ''' <summary>
    ''' Same layout. Its Result element is typed Object, as in the blocking setPriceFull.
    ''' </summary>
    Public Class setPriceFullCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
    
    Public Delegate Sub setPriceJsonCompletedEventHandler(ByVal sender As Object, ByVal e As setPriceJsonCompletedEventArgs)
    
    ''' <summary>
    ''' This is the last event-args class. Like the others, it passes exception, cancelled and
    ''' userState to its base and keeps the results array.
    ''' </summary>
    Public Class setPriceJsonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Only the array reference is stored here, so changes made through the same reference
            ' elsewhere would show up in this object.
            Me.results = results
        End Sub
    End Class
    
End Namespace
