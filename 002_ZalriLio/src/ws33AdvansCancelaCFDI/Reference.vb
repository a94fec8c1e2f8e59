' Defines a SOAP client for a remote cancellation service, plus three of the data classes it sends
' and receives. Each of the seven remote operations has a blocking method that calls Invoke and
' casts the first result. It also has a pair of Async overloads that start InvokeAsync and later
' raise a matching Completed event through a private callback. The constructor takes the endpoint
' from application settings. The Url and UseDefaultCredentials wrappers share one flag, so default
' credentials switched on for a localhost endpoint are dropped when the address moves elsewhere,
' unless a caller set them. The data classes are plain property bags whose SoapType namespace must
' match the service's.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ws33AdvansCancelaCFDI
    
    ''' <summary>
    ''' The binding name and namespace here must match the service description, because every
    ''' SoapRpcMethod attribute below is resolved against this binding. DebuggerStepThrough makes
    ''' the debugger step over these members rather than into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advans-cfdi-cancelacionBinding", [Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class advanscfdicancelacion
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds one completion delegate per remote operation. Each is built the first time its
        ''' Async overload runs and is reused for every later call, so repeated calls allocate no
        ''' new delegate.
        ''' </summary>
        Private ConsultarEstadoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSATOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AutorizarCancelacionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarDocumentosRelacionadosOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSolicitudOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarAutorizacionesPendientesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once UseDefaultCredentials counts as chosen by a caller or by the constructor's
        ''' non-local branch. False only after the constructor turned default credentials on for a
        ''' local endpoint. The Url setter reads this flag to decide whether it may switch those
        ''' credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment runs through the shadowed Url setter below, so the setting's value
            ' is checked by IsLocalFileSystemWebService. A malformed or relative setting makes New
            ' Uri throw, and the client cannot be constructed.
            Me.Url = My.MySettings.Default.ZalriLio_ws33AdvansCancelaCFDI_advans_cfdi_cancelacion
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed UseDefaultCredentials setter, which sets the flag
                ' to True, so the next line must come after it. In the reverse order the flag
                ' would stay True and a later move to a remote Url would keep the default
                ' credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set even though nothing changed the
                ' credentials, so later Url changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides rather than overrides, so this logic runs only when the client is used
        ''' through this class's type. Code holding it as a SoapHttpClientProtocol reaches the base
        ''' Url directly and skips the credential check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when three things hold: the old address is
                ' local, the constructor set them, and the new address is not local. For example,
                ' moving from localhost port 8080 to a named remote host clears them, but moving
                ' from localhost 8080 to localhost 9090 keeps them, because the new value is still
                ' local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base value is replaced only after the check, because the check must read the
                ' old address from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property marks the credentials as explicitly chosen, even an
        ''' assignment of False. After that, changing Url never adjusts them.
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
        ''' Each Completed event is raised from its On...OperationCompleted callback. InvokeAsync
        ''' posts that callback to the synchronization context that was current when the Async call
        ''' started, so handlers in a UI application run on the calling thread.
        ''' </summary>
        Public Event ConsultarEstadoCompleted As ConsultarEstadoCompletedEventHandler
        
        Public Event ConsultarEstadoSATCompleted As ConsultarEstadoSATCompletedEventHandler
        
        Public Event AutorizarCancelacionCompleted As AutorizarCancelacionCompletedEventHandler
        
        Public Event CancelarCompleted As CancelarCompletedEventHandler
        
        Public Event ConsultarDocumentosRelacionadosCompleted As ConsultarDocumentosRelacionadosCompletedEventHandler
        
        Public Event ConsultarEstadoSolicitudCompleted As ConsultarEstadoSolicitudCompletedEventHandler
        
        Public Event ConsultarAutorizacionesPendientesCompleted As ConsultarAutorizacionesPendientesCompletedEventHandler
        
        ''' <summary>
        ''' RPC-style SOAP: the action string and the request and response namespaces here must
        ''' match the service exactly. The SoapElement on the return type names the element the
        ''' response is read from.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstado", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstado(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoResponse")> ConsultarEstadoResponse
            ' Invoke serializes the request as the single call parameter, blocks until the reply
            ' arrives, and throws a SoapException when the service returns a fault. On success,
            ' element 0 of the returned array holds the return value.
            Dim results() As Object = Me.Invoke("ConsultarEstado", New Object() {ConsultarEstadoRequest})
            Return CType(results(0),ConsultarEstadoResponse)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as userState means the call cannot be singled out later through
        ''' CancelAsync with a particular state object.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest)
            Me.ConsultarEstadoAsync(ConsultarEstadoRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest, ByVal userState As Object)
            ' Built lazily so the delegate exists only if an asynchronous call is ever made, and
            ' is then shared by every later call.
            If (Me.ConsultarEstadoOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoOperationCompleted = AddressOf Me.OnConsultarEstadoOperationCompleted
            End If
            ' Returns at once. The outcome, including any fault or transport error, arrives only
            ' through the callback, never as an exception from this method.
            Me.InvokeAsync("ConsultarEstado", New Object() {ConsultarEstadoRequest}, Me.ConsultarEstadoOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarEstadoOperationCompleted(ByVal arg As Object)
            ' ConsultarEstadoCompletedEvent is the hidden delegate field Visual Basic creates for
            ' the event. It is Nothing when no handler is attached, and then the result and any
            ' error are silently discarded.
            If (Not (Me.ConsultarEstadoCompletedEvent) Is Nothing) Then
                ' The base class always hands this callback an InvokeCompletedEventArgs, so the
                ' cast matches what InvokeAsync supplies.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array, the error, the cancelled flag and the caller's userState are
                ' forwarded unchanged. A handler can therefore tell calls apart by the state
                ' object it passed in.
                RaiseEvent ConsultarEstadoCompleted(Me, New ConsultarEstadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same RPC call shape as ConsultarEstado, with its own action string and a
        ''' ConsultarEstadoSATResponse read from the element of that name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstadoSAT", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstadoSAT(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoSATResponse")> ConsultarEstadoSATResponse
            Dim results() As Object = Me.Invoke("ConsultarEstadoSAT", New Object() {ConsultarEstadoSATRequest})
            Return CType(results(0),ConsultarEstadoSATResponse)
        End Function
        
        Public Overloads Sub ConsultarEstadoSATAsync(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest)
            Me.ConsultarEstadoSATAsync(ConsultarEstadoSATRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState given here comes back on the completion event, and it is also the key that
        ''' CancelAsync uses to stop this particular call.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoSATAsync(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoSATOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoSATOperationCompleted = AddressOf Me.OnConsultarEstadoSATOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstadoSAT", New Object() {ConsultarEstadoSATRequest}, Me.ConsultarEstadoSATOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarEstadoSATOperationCompleted(ByVal arg As Object)
            ' No handler attached means the outcome of ConsultarEstadoSAT is dropped without any
            ' notice.
            If (Not (Me.ConsultarEstadoSATCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarEstadoSATCompleted(Me, New ConsultarEstadoSATCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the query operations, this one returns the shared SimpleResponse type, read from
        ''' an element named SimpleResponse rather than one named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#AutorizarCancelacion", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function AutorizarCancelacion(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest) As <System.Xml.Serialization.SoapElementAttribute("SimpleResponse")> SimpleResponse
            Dim results() As Object = Me.Invoke("AutorizarCancelacion", New Object() {AutorizarCancelacionRequest})
            Return CType(results(0),SimpleResponse)
        End Function
        
        Public Overloads Sub AutorizarCancelacionAsync(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest)
            Me.AutorizarCancelacionAsync(AutorizarCancelacionRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-delegate pattern as the other Async methods. The operation name
        ''' string passed to InvokeAsync must match the method carrying the SoapRpcMethod attribute.
        ''' </summary>
        Public Overloads Sub AutorizarCancelacionAsync(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest, ByVal userState As Object)
            If (Me.AutorizarCancelacionOperationCompleted Is Nothing) Then
                Me.AutorizarCancelacionOperationCompleted = AddressOf Me.OnAutorizarCancelacionOperationCompleted
            End If
            Me.InvokeAsync("AutorizarCancelacion", New Object() {AutorizarCancelacionRequest}, Me.AutorizarCancelacionOperationCompleted, userState)
        End Sub
        
        Private Sub OnAutorizarCancelacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.AutorizarCancelacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AutorizarCancelacionCompleted(Me, New AutorizarCancelacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The operation name passed to Invoke and InvokeAsync, "Cancelar", is how the base class
        ''' finds this attribute's action and namespaces. Renaming the method without updating that
        ''' string breaks the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#Cancelar", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function Cancelar(ByVal CancelarRequest As CancelarRequest) As <System.Xml.Serialization.SoapElementAttribute("CancelarResponse")> CancelarResponse
            Dim results() As Object = Me.Invoke("Cancelar", New Object() {CancelarRequest})
            Return CType(results(0),CancelarResponse)
        End Function
        
        Public Overloads Sub CancelarAsync(ByVal CancelarRequest As CancelarRequest)
            Me.CancelarAsync(CancelarRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' A second CancelarAsync started with the same userState object while the first is still
        ''' pending is rejected by the base class. Concurrent calls each need their own distinct
        ''' state object.
        ''' </summary>
        Public Overloads Sub CancelarAsync(ByVal CancelarRequest As CancelarRequest, ByVal userState As Object)
            If (Me.CancelarOperationCompleted Is Nothing) Then
                Me.CancelarOperationCompleted = AddressOf Me.OnCancelarOperationCompleted
            End If
            Me.InvokeAsync("Cancelar", New Object() {CancelarRequest}, Me.CancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelarCompleted(Me, New CancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes and returns the types named for ConsultarDocumentosRelacionados. Only the wire
        ''' names in the attribute and in the strings below tie it to the service operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarDocumentosRelacionados", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarDocumentosRelacionados(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarDocumentosRelacionadosResponse")> ConsultarDocumentosRelacionadosResponse
            Dim results() As Object = Me.Invoke("ConsultarDocumentosRelacionados", New Object() {ConsultarDocumentosRelacionadosRequest})
            Return CType(results(0),ConsultarDocumentosRelacionadosResponse)
        End Function
        
        Public Overloads Sub ConsultarDocumentosRelacionadosAsync(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest)
            Me.ConsultarDocumentosRelacionadosAsync(ConsultarDocumentosRelacionadosRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarDocumentosRelacionadosAsync(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest, ByVal userState As Object)
            If (Me.ConsultarDocumentosRelacionadosOperationCompleted Is Nothing) Then
                Me.ConsultarDocumentosRelacionadosOperationCompleted = AddressOf Me.OnConsultarDocumentosRelacionadosOperationCompleted
            End If
            Me.InvokeAsync("ConsultarDocumentosRelacionados", New Object() {ConsultarDocumentosRelacionadosRequest}, Me.ConsultarDocumentosRelacionadosOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ConsultarDocumentosRelacionadosCompleted only when a handler is attached, as in
        ''' the other callbacks.
        ''' </summary>
        Private Sub OnConsultarDocumentosRelacionadosOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarDocumentosRelacionadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarDocumentosRelacionadosCompleted(Me, New ConsultarDocumentosRelacionadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking query for ConsultarEstadoSolicitud. A fault surfaces as an exception from
        ''' Invoke, not as a field of the response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstadoSolicitud", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstadoSolicitud(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoSolicitudResponse")> ConsultarEstadoSolicitudResponse
            Dim results() As Object = Me.Invoke("ConsultarEstadoSolicitud", New Object() {ConsultarEstadoSolicitudRequest})
            Return CType(results(0),ConsultarEstadoSolicitudResponse)
        End Function
        
        Public Overloads Sub ConsultarEstadoSolicitudAsync(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest)
            Me.ConsultarEstadoSolicitudAsync(ConsultarEstadoSolicitudRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarEstadoSolicitudAsync(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoSolicitudOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoSolicitudOperationCompleted = AddressOf Me.OnConsultarEstadoSolicitudOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstadoSolicitud", New Object() {ConsultarEstadoSolicitudRequest}, Me.ConsultarEstadoSolicitudOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarEstadoSolicitudOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarEstadoSolicitudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarEstadoSolicitudCompleted(Me, New ConsultarEstadoSolicitudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is the only operation whose parameter type is not named after it. It sends a
        ''' SimpleKeysRequest and reads the response from ConsultarAutorizacionesPendientesResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarAutorizacionesPendientes", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarAutorizacionesPendientes(ByVal SimpleKeysRequest As SimpleKeysRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarAutorizacionesPendientesResponse")> ConsultarAutorizacionesPendientesResponse
            Dim results() As Object = Me.Invoke("ConsultarAutorizacionesPendientes", New Object() {SimpleKeysRequest})
            Return CType(results(0),ConsultarAutorizacionesPendientesResponse)
        End Function
        
        Public Overloads Sub ConsultarAutorizacionesPendientesAsync(ByVal SimpleKeysRequest As SimpleKeysRequest)
            Me.ConsultarAutorizacionesPendientesAsync(SimpleKeysRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' The parameter keeps its type name, SimpleKeysRequest, so the element for the single RPC
        ''' argument is serialized under that name.
        ''' </summary>
        Public Overloads Sub ConsultarAutorizacionesPendientesAsync(ByVal SimpleKeysRequest As SimpleKeysRequest, ByVal userState As Object)
            If (Me.ConsultarAutorizacionesPendientesOperationCompleted Is Nothing) Then
                Me.ConsultarAutorizacionesPendientesOperationCompleted = AddressOf Me.OnConsultarAutorizacionesPendientesOperationCompleted
            End If
            Me.InvokeAsync("ConsultarAutorizacionesPendientes", New Object() {SimpleKeysRequest}, Me.ConsultarAutorizacionesPendientesOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarAutorizacionesPendientesOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarAutorizacionesPendientesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarAutorizacionesPendientesCompleted(Me, New ConsultarAutorizacionesPendientesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with this same userState object. That
        ''' call's Completed event is then raised with Cancelled set, if a handler is attached.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is localhost, compared without regard to
        ''' case, and its port is 1024 or higher. The constructor and the Url setter use this to
        ''' decide whether default credentials apply.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' The empty check uses Is, a reference comparison against the String.Empty instance.
            ' Only Nothing and that instance return False before parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri accepts only an absolute address and throws UriFormatException otherwise.
            ' That exception propagates out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Port comes from the Uri, so an address with no explicit port takes its scheme's
            ' default. For example, http on localhost gives port 80, which is below 1024 and is
            ' not local. With port 8080 it is local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Serializable, and sent under the same namespace as the binding. The SOAP serializer fills
    ''' and reads it through the public properties below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoRequest
        
        ''' <summary>
        ''' Backing field for ApiKey. It stays Nothing until set, and is then sent as whatever value
        ''' it holds.
        ''' </summary>
        Private apiKeyField As String
        
        Private idField As String
        
        Public Property ApiKey() As String
            Get
                Return Me.apiKeyField
            End Get
            Set
                Me.apiKeyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Identifies the item whose state ConsultarEstado asks about. It is sent exactly as set,
        ''' with no checking here.
        ''' </summary>
        Public Property Id() As String
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply to ConsultarAutorizacionesPendientes. Its Code, Message and ListaFolios are filled by
    ''' the deserializer from the response element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarAutorizacionesPendientesResponse
        
        Private codeField As Integer
        
        Private messageField As String
        
        Private listaFoliosField As String
        
        ''' <summary>
        ''' An Integer, so when the reply omits the element it keeps its default of 0 rather than
        ''' being Nothing.
        ''' </summary>
        Public Property Code() As Integer
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
            End Set
        End Property
        
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Carries the folio list as a single string. Any splitting into separate folios is left to
        ''' the caller.
        ''' </summary>
        Public Property ListaFolios() As String
            Get
                Return Me.listaFoliosField
            End Get
            Set
                Me.listaFoliosField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Request for ConsultarAutorizacionesPendientes, carrying an API key together with a key pair
    ''' in PEM text form.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class SimpleKeysRequest
        
        Private apiKeyField As String
        
        Private privateKeyPemField As String
        
        Private publicKeyPemField As String
        
        Public Property ApiKey() As String
            Get
                Return Me.apiKeyField
            End Get
            Set
                Me.apiKeyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The private key's PEM text goes into the request body, so it is sent to whatever address
        ''' Url currently holds.
        ''' </summary>
        Public Property PrivateKeyPem() As String
            Get
                Return Me.privateKeyPemField
            End Get
            Set
                Me.privateKeyPemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' PEM text of the public key, sent alongside the private key in the same request.
        ''' </summary>
        Public Property PublicKeyPem() As String
            Get
                Return Me.publicKeyPemField
            End Get
            Set
                Me.publicKeyPemField = value
            End Set
        End Property
    End Class
    
End Namespace
