' Calls a remote SOAP service over HTTP in RPC style. Each remote operation gets a blocking method
' and two ...Async overloads, and the async overloads report back through a matching ...Completed
' event. Blocking calls hand the method name and an Object array of arguments to the inherited
' Invoke, then cast element 0 of the reply. Async calls hand the same array to InvokeAsync with a
' per-operation callback, which is created on first use and stored in a field; it raises the event
' only when a handler is subscribed. The constructor reads the endpoint from application settings.
' Url and UseDefaultCredentials share a private flag, so default credentials switched on
' automatically for a localhost endpoint are switched off again when the URL moves to another
' host.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdvans33
    
    ''' <summary>
    ''' The binding name and namespace here must agree with the Namespace values on every operation
    ''' attribute below, because the base protocol uses them to build the SOAP envelope.
    ''' DebuggerStepThrough makes the debugger step over these members, and DesignerCategory "code"
    ''' stops the designer from opening the class as a visual component.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advanswsdlBinding", [Namespace]:="urn:advanswsdl")>  _
    Public Class advanswsdl
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the callback handed to InvokeAsync for timbrar. It stays Nothing until the first
        ''' async call, then that one delegate is reused for every later call; each other
        ''' ...OperationCompleted field below follows the same pattern for its own operation.
        ''' </summary>
        Private timbrarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private validarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarRetencionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarRetencion2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarRetencionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarPFXSyncOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_cfdiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_horaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private validar_certificadoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private confirmacionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen UseDefaultCredentials, or once the constructor has
        ''' decided the endpoint is not local. False only while credentials were switched on
        ''' automatically for a localhost URL. The Url setter reads it to decide whether it may undo
        ''' that automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' A URL or credential assignment made after construction overrides what is set here; the
        ''' Url setter then applies its own localhost rule.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter below. At this point the base URL
            ' has not yet been set to a localhost address, so the setter's credential check cannot
            ' fire and the value is simply stored.
            Me.Url = My.MySettings.Default.ZalriLio_wsAdvans33_advanswsdl
            ' Example: a settings value whose host is "localhost" with port 8080 counts as local,
            ' because 8080 is at least 1024. The same host over plain http with no explicit port
            ' gets the scheme default of 80 and does not count.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the line above. The shadowed UseDefaultCredentials setter
                ' always sets the flag to True, so this line resets it to False to mark the
                ' credentials as switched on automatically rather than chosen by the caller.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set as if chosen explicitly, so the Url
                ' setter never touches credentials on this instance afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows rather than Overrides: code holding this object through a base-class reference
        ''' reaches the base Url directly and skips the credential rule below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current URL is local, credentials were
                ' switched on automatically, and the new URL is not local. Example: moving from
                ' localhost:8080 to any other host clears them. Moving from one local port to
                ' another, or any change after the caller set credentials, leaves them alone.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes to MyBase so the flag stays False. Going through Me would mark the
                    ' choice as explicit and stop the rule from ever applying again.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The credential check above reads the old MyBase.Url, so the new value can only
                ' be stored after it.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this shadows the base member, so assignments made through a base-class
        ''' reference do not set the flag.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' After any assignment through this property, the automatic localhost handling in
                ' the constructor and the Url setter no longer changes credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from OntimbrarOperationCompleted when a timbrarAsync call finishes, fails or is
        ''' cancelled. The remaining events follow the same pattern, one for each async operation.
        ''' </summary>
        Public Event timbrarCompleted As timbrarCompletedEventHandler
        
        Public Event validarCompleted As validarCompletedEventHandler
        
        Public Event timbrarRetencionCompleted As timbrarRetencionCompletedEventHandler
        
        Public Event timbrar2Completed As timbrar2CompletedEventHandler
        
        Public Event timbrarRetencion2Completed As timbrarRetencion2CompletedEventHandler
        
        Public Event timbrar3Completed As timbrar3CompletedEventHandler
        
        Public Event cancelarCompleted As cancelarCompletedEventHandler
        
        Public Event cancelarRetencionCompleted As cancelarRetencionCompletedEventHandler
        
        Public Event cancelarPFXSyncCompleted As cancelarPFXSyncCompletedEventHandler
        
        Public Event consultarCompleted As consultarCompletedEventHandler
        
        Public Event consultar_cfdiCompleted As consultar_cfdiCompletedEventHandler
        
        Public Event consultar_horaCompleted As consultar_horaCompletedEventHandler
        
        Public Event validar_certificadoCompleted As validar_certificadoCompletedEventHandler
        
        Public Event confirmacionCompleted As confirmacionCompletedEventHandler
        
        ''' <summary>
        ''' In RPC style the parameter names credential and cfdi become the element names in the
        ''' request, and the return value is read from an element named "return". Renaming either
        ''' parameter changes the message on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' The string passed to Invoke must be the name of a method on this class that carries
            ' a SoapRpcMethod attribute; the base class finds the attribute through it. Renaming
            ' the method without changing this string breaks the call. The array must list the
            ' arguments in the same order as the parameters.
            Dim results() As Object = Me.Invoke("timbrar", New Object() {credential, cfdi})
            ' results holds the deserialized out values, with the return value first. A SOAP fault
            ' makes Invoke throw before this line is reached, and a reply of a different type
            ' makes CType throw InvalidCastException.
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so a call started this way cannot be told apart from other
        ''' stateless calls when cancelling or handling the completion.
        ''' </summary>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String)
            Me.timbrarAsync(credential, cfdi, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState comes back unchanged in the completion event args and is the key CancelAsync
        ''' uses to find this pending call.
        ''' </summary>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' The delegate is created once per instance and cached. Every timbrarAsync call on the
            ' same object completes through the same handler.
            If (Me.timbrarOperationCompleted Is Nothing) Then
                Me.timbrarOperationCompleted = AddressOf Me.OntimbrarOperationCompleted
            End If
            ' Returns at once. The base class runs the request in the background and later calls
            ' the cached callback with an InvokeCompletedEventArgs.
            Me.InvokeAsync("timbrar", New Object() {credential, cfdi}, Me.timbrarOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is the InvokeCompletedEventArgs built by the base class. Its Results, Error,
        ''' Cancelled and UserState are copied into the typed event args, so a failure reaches
        ''' subscribers through Error rather than as a thrown exception.
        ''' </summary>
        Private Sub OntimbrarOperationCompleted(ByVal arg As Object)
            ' timbrarCompletedEvent is the hidden backing field Visual Basic creates for the
            ' timbrarCompleted event. If nothing is subscribed, the completion and any error it
            ' carries are dropped without notice.
            If (Not (Me.timbrarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarCompleted(Me, New timbrarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The same wire rules as timbrar apply. The reply is deserialized as RespuestaValidacion.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#validar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function validar(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidacion
            Dim results() As Object = Me.Invoke("validar", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaValidacion)
        End Function
        
        Public Overloads Sub validarAsync(ByVal credential As String, ByVal cfdi As String)
            Me.validarAsync(credential, cfdi, Nothing)
        End Sub
        
        Public Overloads Sub validarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            If (Me.validarOperationCompleted Is Nothing) Then
                Me.validarOperationCompleted = AddressOf Me.OnvalidarOperationCompleted
            End If
            Me.InvokeAsync("validar", New Object() {credential, cfdi}, Me.validarOperationCompleted, userState)
        End Sub
        
        Private Sub OnvalidarOperationCompleted(ByVal arg As Object)
            If (Not (Me.validarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent validarCompleted(Me, New validarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The second argument here is named xml, so the request element is named xml rather than
        ''' cfdi. Otherwise the call behaves the same as timbrar and returns the same
        ''' RespuestaTimbre type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            Dim results() As Object = Me.Invoke("timbrarRetencion", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String)
            Me.timbrarRetencionAsync(credential, xml, Nothing)
        End Sub
        
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            If (Me.timbrarRetencionOperationCompleted Is Nothing) Then
                Me.timbrarRetencionOperationCompleted = AddressOf Me.OntimbrarRetencionOperationCompleted
            End If
            Me.InvokeAsync("timbrarRetencion", New Object() {credential, xml}, Me.timbrarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencionOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarRetencionCompleted(Me, New timbrarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The SOAP action given here differs from the method name passed to Invoke below. Invoke
        ''' locates this attribute by the method name timbrar2, and the reply is read as
        ''' RespuestaTimbre2, not RespuestaTimbre.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar2(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' The name timbrar2 ties this call to this method's attribute, not to the timbrar
            ' method above, even though both attributes name the same action.
            Dim results() As Object = Me.Invoke("timbrar2", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar2Async(credential, cfdi, Nothing)
        End Sub
        
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            If (Me.timbrar2OperationCompleted Is Nothing) Then
                Me.timbrar2OperationCompleted = AddressOf Me.Ontimbrar2OperationCompleted
            End If
            Me.InvokeAsync("timbrar2", New Object() {credential, cfdi}, Me.timbrar2OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrar2Completed(Me, New timbrar2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns RespuestaTimbre2, matching timbrar2, and takes its payload in an element named
        ''' xml.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion2", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion2(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            Dim results() As Object = Me.Invoke("timbrarRetencion2", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String)
            Me.timbrarRetencion2Async(credential, xml, Nothing)
        End Sub
        
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            If (Me.timbrarRetencion2OperationCompleted Is Nothing) Then
                Me.timbrarRetencion2OperationCompleted = AddressOf Me.OntimbrarRetencion2OperationCompleted
            End If
            Me.InvokeAsync("timbrarRetencion2", New Object() {credential, xml}, Me.timbrarRetencion2OperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencion2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarRetencion2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarRetencion2Completed(Me, New timbrarRetencion2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like timbrar2, this is bound through its own method name timbrar3, but it reads the
        ''' reply as the original RespuestaTimbre type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar3(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            Dim results() As Object = Me.Invoke("timbrar3", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar3Async(credential, cfdi, Nothing)
        End Sub
        
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            If (Me.timbrar3OperationCompleted Is Nothing) Then
                Me.timbrar3OperationCompleted = AddressOf Me.Ontimbrar3OperationCompleted
            End If
            Me.InvokeAsync("timbrar3", New Object() {credential, cfdi}, Me.timbrar3OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar3OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrar3Completed(Me, New timbrar3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends five string parameters in the order credential, rfc_emisor, uuid, key, cer. The
        ''' wire message uses these names and this order, so the Object array below must keep them
        ''' aligned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelar(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' Swapping two entries in this array would send each value under the other's parameter
            ' name, and nothing here would catch it, since every parameter is a String.
            Dim results() As Object = Me.Invoke("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String)
            Me.cancelarAsync(credential, rfc_emisor, uuid, key, cer, Nothing)
        End Sub
        
        ''' <summary>
        ''' The callback is created once and shared by all cancelarAsync calls on this instance.
        ''' Overlapping calls are told apart by the userState each returns in
        ''' cancelarCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarOperationCompleted Is Nothing) Then
                Me.cancelarOperationCompleted = AddressOf Me.OncancelarOperationCompleted
            End If
            Me.InvokeAsync("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer}, Me.cancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarCompleted(Me, New cancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same parameters and returns the same type as cancelar, but is bound through
        ''' its own method name, cancelarRetencion.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarRetencion(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            Dim results() As Object = Me.Invoke("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, key, cer})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String)
            Me.cancelarRetencionAsync(credential, rfc_emisor, uuid, key, cer, Nothing)
        End Sub
        
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarRetencionOperationCompleted Is Nothing) Then
                Me.cancelarRetencionOperationCompleted = AddressOf Me.OncancelarRetencionOperationCompleted
            End If
            Me.InvokeAsync("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, key, cer}, Me.cancelarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarRetencionOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarRetencionCompleted(Me, New cancelarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes pfx and pfx_password instead of separate key and cer strings. Both go into the
        ''' request as plain string elements, like every other argument.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarPFXSync", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarPFXSync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' The array order matches the parameter order: credential, rfc_emisor, uuid, pfx,
            ' pfx_password.
            Dim results() As Object = Me.Invoke("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, pfx, pfx_password})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String)
            Me.cancelarPFXSyncAsync(credential, rfc_emisor, uuid, pfx, pfx_password, Nothing)
        End Sub
        
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String, ByVal userState As Object)
            If (Me.cancelarPFXSyncOperationCompleted Is Nothing) Then
                Me.cancelarPFXSyncOperationCompleted = AddressOf Me.OncancelarPFXSyncOperationCompleted
            End If
            Me.InvokeAsync("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, pfx, pfx_password}, Me.cancelarPFXSyncOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarPFXSyncOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarPFXSyncCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarPFXSyncCompleted(Me, New cancelarPFXSyncCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only credential and uuid. The reply type RespuestaConsulta is shared with
        ''' consultar_cfdi below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            Dim results() As Object = Me.Invoke("consultar", New Object() {credential, uuid})
            Return CType(results(0),RespuestaConsulta)
        End Function
        
        Public Overloads Sub consultarAsync(ByVal credential As String, ByVal uuid As String)
            Me.consultarAsync(credential, uuid, Nothing)
        End Sub
        
        Public Overloads Sub consultarAsync(ByVal credential As String, ByVal uuid As String, ByVal userState As Object)
            If (Me.consultarOperationCompleted Is Nothing) Then
                Me.consultarOperationCompleted = AddressOf Me.OnconsultarOperationCompleted
            End If
            Me.InvokeAsync("consultar", New Object() {credential, uuid}, Me.consultarOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultarCompleted(Me, New consultarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shares its SOAP action and return type with consultar, but Invoke binds it through the
        ''' separate method name consultar_cfdi.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_cfdi(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            Dim results() As Object = Me.Invoke("consultar_cfdi", New Object() {credential, uuid})
            Return CType(results(0),RespuestaConsulta)
        End Function
        
        Public Overloads Sub consultar_cfdiAsync(ByVal credential As String, ByVal uuid As String)
            Me.consultar_cfdiAsync(credential, uuid, Nothing)
        End Sub
        
        Public Overloads Sub consultar_cfdiAsync(ByVal credential As String, ByVal uuid As String, ByVal userState As Object)
            If (Me.consultar_cfdiOperationCompleted Is Nothing) Then
                Me.consultar_cfdiOperationCompleted = AddressOf Me.Onconsultar_cfdiOperationCompleted
            End If
            Me.InvokeAsync("consultar_cfdi", New Object() {credential, uuid}, Me.consultar_cfdiOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_cfdiOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_cfdiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultar_cfdiCompleted(Me, New consultar_cfdiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation without parameters, so the request body carries just the operation
        ''' element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consultaHora", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_hora() As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsultaHora
            ' New Object(-1) {} is an array with upper bound -1, which means zero elements.
            ' Passing Nothing instead of an empty array would not match the declared parameter
            ' list.
            Dim results() As Object = Me.Invoke("consultar_hora", New Object(-1) {})
            Return CType(results(0),RespuestaConsultaHora)
        End Function
        
        Public Overloads Sub consultar_horaAsync()
            Me.consultar_horaAsync(Nothing)
        End Sub
        
        Public Overloads Sub consultar_horaAsync(ByVal userState As Object)
            If (Me.consultar_horaOperationCompleted Is Nothing) Then
                Me.consultar_horaOperationCompleted = AddressOf Me.Onconsultar_horaOperationCompleted
            End If
            ' Uses the same empty argument array as the blocking call, so userState is the only
            ' thing that tells overlapping consultar_horaAsync calls apart.
            Me.InvokeAsync("consultar_hora", New Object(-1) {}, Me.consultar_horaOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_horaOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_horaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultar_horaCompleted(Me, New consultar_horaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends credential and cer, and reads the reply as RespuestaValidarCertificado.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function validar_certificado(ByVal credential As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            Dim results() As Object = Me.Invoke("validar_certificado", New Object() {credential, cer})
            Return CType(results(0),RespuestaValidarCertificado)
        End Function
        
        Public Overloads Sub validar_certificadoAsync(ByVal credential As String, ByVal cer As String)
            Me.validar_certificadoAsync(credential, cer, Nothing)
        End Sub
        
        Public Overloads Sub validar_certificadoAsync(ByVal credential As String, ByVal cer As String, ByVal userState As Object)
            If (Me.validar_certificadoOperationCompleted Is Nothing) Then
                Me.validar_certificadoOperationCompleted = AddressOf Me.Onvalidar_certificadoOperationCompleted
            End If
            Me.InvokeAsync("validar_certificado", New Object() {credential, cer}, Me.validar_certificadoOperationCompleted, userState)
        End Sub
        
        Private Sub Onvalidar_certificadoOperationCompleted(ByVal arg As Object)
            If (Not (Me.validar_certificadoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent validar_certificadoCompleted(Me, New validar_certificadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes four strings, unlike validar_certificado, yet returns the same
        ''' RespuestaValidarCertificado type and uses the same action. Invoke binds it by the method
        ''' name confirmacion.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function confirmacion(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            Dim results() As Object = Me.Invoke("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email})
            Return CType(results(0),RespuestaValidarCertificado)
        End Function
        
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String)
            Me.confirmacionAsync(credential, emisor_rfc, receptor_rfc, email, Nothing)
        End Sub
        
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String, ByVal userState As Object)
            If (Me.confirmacionOperationCompleted Is Nothing) Then
                Me.confirmacionOperationCompleted = AddressOf Me.OnconfirmacionOperationCompleted
            End If
            Me.InvokeAsync("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email}, Me.confirmacionOperationCompleted, userState)
        End Sub
        
        Private Sub OnconfirmacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.confirmacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent confirmacionCompleted(Me, New confirmacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Makes the base CancelAsync callable from outside. A pending call started with the same
        ''' userState then completes with Cancelled set in its event args, which are delivered only
        ''' if a handler is subscribed.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Used by the constructor and the Url setter to decide whether default credentials should
        ''' follow the endpoint automatically.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False here, so a URL that has never been set never counts as local.
            ' The second test compares references with String.Empty, not string contents.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for a string that is not a well-formed absolute URI. An
            ' invalid URL in settings or in the Url setter therefore fails here, before the base
            ' URL is changed.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both rules must hold: a port of 1024 or more, and a host equal to "localhost" with
            ' case ignored. Example: port 8080 with host "LocalHost" returns True. Port 443, which
            ' an https URL gets when no port is written, returns False, and so does a loopback IP
            ' address written as digits.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Every URL that is not a localhost address on a high port ends here, so default
            ' credentials stay under the caller's control for it.
            Return false
        End Function
    End Class
    
End Namespace
