' Wraps a SOAP RPC endpoint in namespace urn:advanswsdl as a client proxy. Each remote operation
' gets a blocking method and a pair of Async overloads. The blocking method passes its arguments
' to the inherited Invoke and casts the first returned value. The Async overloads start the same
' call through InvokeAsync and report back through a per-operation Completed event, via a callback
' field that is filled on first use and raises the event only when a handler is attached. The
' constructor reads the endpoint address from application settings. The shadowed Url and
' UseDefaultCredentials properties share one flag, so default credentials switched on for a
' localhost service are switched off again when the address moves elsewhere, unless the caller set
' them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ws40Advans
    
    ''' <summary>
    ''' The binding name and namespace given here are what the SOAP layer uses to match this class
    ''' to the service description. Every operation below repeats urn:advanswsdl as its request and
    ''' response namespace, so a change of namespace has to be made in all of those attributes as
    ''' well as here. Inheriting SoapHttpClientProtocol gives the class its Invoke, InvokeAsync and
    ''' CancelAsync plumbing, and its shared settings such as Url, timeout and credentials.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advanswsdlBinding", [Namespace]:="urn:advanswsdl")>  _
    Public Class advanswsdl
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There are fifteen callback fields, one per remote operation. Each stays Nothing until
        ''' that operation's first Async call, which points it at the matching private
        ''' On...OperationCompleted method. It is then reused for every later async call on the same
        ''' instance, so only one delegate is ever created per operation.
        ''' </summary>
        Private timbrarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private validarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarRetencionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrarRetencion2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar4OperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarRetencionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarPFXSyncOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_cfdiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_horaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private validar_certificadoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private confirmacionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether the caller, rather than the constructor, decided UseDefaultCredentials.
        ''' The shadowed Url setter reads it and turns default credentials off only when this is
        ''' False, so a value the caller set survives a change of address.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor runs first so that the inherited Url and credential properties
            ' exist before this constructor assigns them.
            MyBase.New
            ' Me.Url goes through the shadowed setter below, not straight to the base property.
            ' That setter compares the base's current address with the new one, so the initial
            ' assignment already follows the same localhost credential rule as any later change.
            Me.Url = My.MySettings.Default.ZalriLio_mx_advans_lab33_advanswsdl
            ' The address is a localhost URL on port 1024 or above. Default credentials are
            ' switched on for it, and the flag is left False to mark this as an automatic choice
            ' that the Url setter may undo later.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other address the credential setting is left as the base class has it,
                ' and the flag is set True. Later Url changes will then never clear
                ' UseDefaultCredentials on their own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the inherited Url so that moving away from a localhost service can also drop
        ''' automatically enabled default credentials. Code that holds this object typed as the base
        ''' class reaches the base property directly and skips this logic.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, because writing through the shadowed
                    ' property would set the explicit flag to True. That would stop the rule from
                    ' applying to any later address change.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the check, because the check needs the old
                ' value that is still held in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the inherited property so that any assignment by the caller is recorded. After
        ''' that, the Url setter leaves the caller's choice alone.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Setting the flag here, even when the value is unchanged, permanently stops the
                ' Url setter from changing credentials for this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event timbrarCompleted As timbrarCompletedEventHandler
        
        '''<remarks/>
        Public Event validarCompleted As validarCompletedEventHandler
        
        '''<remarks/>
        Public Event timbrarRetencionCompleted As timbrarRetencionCompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar2Completed As timbrar2CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrarRetencion2Completed As timbrarRetencion2CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar3Completed As timbrar3CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar4Completed As timbrar4CompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarCompleted As cancelarCompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarRetencionCompleted As cancelarRetencionCompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarPFXSyncCompleted As cancelarPFXSyncCompletedEventHandler
        
        '''<remarks/>
        Public Event consultarCompleted As consultarCompletedEventHandler
        
        '''<remarks/>
        Public Event consultar_cfdiCompleted As consultar_cfdiCompletedEventHandler
        
        '''<remarks/>
        Public Event consultar_horaCompleted As consultar_horaCompletedEventHandler
        
        '''<remarks/>
        Public Event validar_certificadoCompleted As validar_certificadoCompletedEventHandler
        
        '''<remarks/>
        Public Event confirmacionCompleted As confirmacionCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' Invoke finds this method by the name passed in and reads its SoapRpcMethod
            ' attribute. It serializes the array in the order of the method's parameters and sends
            ' a blocking POST to Url. A SOAP fault returned by the service surfaces as a
            ' SoapException thrown from this call.
            Dim results() As Object = Me.Invoke("timbrar", New Object() {credential, cfdi})
            ' For an RPC call the declared return value is the first element of the results array.
            ' The cast yields Nothing if the response carried no value, and throws if the
            ' deserialized object has a different type.
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String)
            ' Passing Nothing as userState means the caller cannot pick out this call with
            ' CancelAsync. It also means the caller cannot tell it apart from other pending calls
            ' in the Completed event.
            Me.timbrarAsync(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' Lazy creation of the shared completion delegate. The check and assignment are not
            ' synchronized, but two racing calls would each build an equivalent delegate to the
            ' same method.
            If (Me.timbrarOperationCompleted Is Nothing) Then
                Me.timbrarOperationCompleted = AddressOf Me.OntimbrarOperationCompleted
            End If
            ' Returns at once. The base class runs the request in the background and calls the
            ' callback with an InvokeCompletedEventArgs, normally on the synchronization context
            ' captured when the call started. That context is what lets a UI handler touch
            ' controls directly.
            Me.InvokeAsync("timbrar", New Object() {credential, cfdi}, Me.timbrarOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion data as Object. It turns that data into the
        ''' operation-specific event arguments, which expose a typed result.
        ''' </summary>
        Private Sub OntimbrarOperationCompleted(ByVal arg As Object)
            ' timbrarCompletedEvent is the hidden backing field that Visual Basic creates for the
            ' timbrarCompleted event. If no handler is subscribed, the completion is dropped
            ' without building any arguments.
            If (Not (Me.timbrarCompletedEvent) Is Nothing) Then
                ' The cast always succeeds here, because InvokeAsync always hands its callback
                ' this type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error, Cancelled and UserState are copied as they are. A failed or cancelled
                ' call still raises the event, so handlers must check Error and Cancelled before
                ' reading the result.
                RaiseEvent timbrarCompleted(Me, New timbrarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#validar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function validar(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidacion
            ' Same request and response pattern as timbrar, with the same two string arguments.
            ' The first result is returned as RespuestaValidacion.
            Dim results() As Object = Me.Invoke("validar", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaValidacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub validarAsync(ByVal credential As String, ByVal cfdi As String)
            Me.validarAsync(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub validarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' Builds the validar callback once, as in the timbrar overload above.
            If (Me.validarOperationCompleted Is Nothing) Then
                Me.validarOperationCompleted = AddressOf Me.OnvalidarOperationCompleted
            End If
            Me.InvokeAsync("validar", New Object() {credential, cfdi}, Me.validarOperationCompleted, userState)
        End Sub
        
        Private Sub OnvalidarOperationCompleted(ByVal arg As Object)
            ' As in the other handlers, validarCompleted fires only while it has a subscriber.
            If (Not (Me.validarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent validarCompleted(Me, New validarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' The second argument is named xml. Because Invoke matches values by position, only
            ' the order of the array matters, not the name.
            Dim results() As Object = Me.Invoke("timbrarRetencion", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String)
            Me.timbrarRetencionAsync(credential, xml, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            ' Shares no delegate with timbrar, so completions of the two operations raise their
            ' own separate events.
            If (Me.timbrarRetencionOperationCompleted Is Nothing) Then
                Me.timbrarRetencionOperationCompleted = AddressOf Me.OntimbrarRetencionOperationCompleted
            End If
            Me.InvokeAsync("timbrarRetencion", New Object() {credential, xml}, Me.timbrarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencionOperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises timbrarRetencionCompleted with the base class's error, cancellation and
                ' user-state values unchanged.
                RaiseEvent timbrarRetencionCompleted(Me, New timbrarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar2(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' The attribute gives timbrar2 the same SOAPAction value as timbrar. The RPC request
            ' element is named timbrar2, and the reply is read as RespuestaTimbre2.
            Dim results() As Object = Me.Invoke("timbrar2", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar2Async(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' Uses its own callback field, so timbrar2 completions never reach timbrarCompleted
            ' handlers.
            If (Me.timbrar2OperationCompleted Is Nothing) Then
                Me.timbrar2OperationCompleted = AddressOf Me.Ontimbrar2OperationCompleted
            End If
            Me.InvokeAsync("timbrar2", New Object() {credential, cfdi}, Me.timbrar2OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed timbrar2CompletedEventArgs wraps the raw results array that the base
                ' class produced.
                RaiseEvent timbrar2Completed(Me, New timbrar2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion2", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion2(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' Same two-argument shape as timbrarRetencion, but the first result is returned as
            ' RespuestaTimbre2 rather than RespuestaTimbre.
            Dim results() As Object = Me.Invoke("timbrarRetencion2", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String)
            Me.timbrarRetencion2Async(credential, xml, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            ' Builds the timbrarRetencion2 callback on first use.
            If (Me.timbrarRetencion2OperationCompleted Is Nothing) Then
                Me.timbrarRetencion2OperationCompleted = AddressOf Me.OntimbrarRetencion2OperationCompleted
            End If
            Me.InvokeAsync("timbrarRetencion2", New Object() {credential, xml}, Me.timbrarRetencion2OperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencion2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarRetencion2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event is raised only while a handler is attached, following the same check
                ' as the other handlers.
                RaiseEvent timbrarRetencion2Completed(Me, New timbrarRetencion2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar3(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' Also sends the SOAPAction value of timbrar, under the request element name timbrar3.
            ' Unlike timbrar2, it returns the same RespuestaTimbre type as timbrar.
            Dim results() As Object = Me.Invoke("timbrar3", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar3Async(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' Builds the timbrar3 callback on first use.
            If (Me.timbrar3OperationCompleted Is Nothing) Then
                Me.timbrar3OperationCompleted = AddressOf Me.Ontimbrar3OperationCompleted
            End If
            Me.InvokeAsync("timbrar3", New Object() {credential, cfdi}, Me.timbrar3OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar3OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The arguments are built from the same four base-class values as in every other
                ' handler.
                RaiseEvent timbrar3Completed(Me, New timbrar3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar4(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre4
            ' Sends timbrar's SOAPAction under the request element timbrar4. The first result is
            ' read as RespuestaTimbre4.
            Dim results() As Object = Me.Invoke("timbrar4", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre4)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrar4Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar4Async(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrar4Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' Builds the timbrar4 callback once per instance.
            If (Me.timbrar4OperationCompleted Is Nothing) Then
                Me.timbrar4OperationCompleted = AddressOf Me.Ontimbrar4OperationCompleted
            End If
            Me.InvokeAsync("timbrar4", New Object() {credential, cfdi}, Me.timbrar4OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar4OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar4CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises timbrar4Completed only while the event has a subscriber.
                RaiseEvent timbrar4Completed(Me, New timbrar4CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelar(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' The seven values are sent in exactly the order of the parameter list. Swapping two
            ' string arguments at a call site would still compile, but it would send each value
            ' under the wrong parameter. The key and cer arguments travel as plain string content
            ' of the SOAP body.
            Dim results() As Object = Me.Invoke("cancelar", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String)
            ' Forwards all seven arguments unchanged, with a Nothing user state.
            Me.cancelarAsync(credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarOperationCompleted Is Nothing) Then
                Me.cancelarOperationCompleted = AddressOf Me.OncancelarOperationCompleted
            End If
            ' The async form sends the same seven-item array as the blocking cancelar.
            Me.InvokeAsync("cancelar", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer}, Me.cancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' cancelarCompletedEventArgs receives the raw results array, and its typed result
                ' is read from that array.
                RaiseEvent cancelarCompleted(Me, New cancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarRetencion(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' Same parameter list and return type as cancelar, but invoked under the
            ' cancelarRetencion method and SOAPAction.
            Dim results() As Object = Me.Invoke("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String)
            Me.cancelarRetencionAsync(credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarRetencionOperationCompleted Is Nothing) Then
                Me.cancelarRetencionOperationCompleted = AddressOf Me.OncancelarRetencionOperationCompleted
            End If
            ' Starts the background call with the cancelarRetencion callback.
            Me.InvokeAsync("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, key, cer}, Me.cancelarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarRetencionOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises cancelarRetencionCompleted with the completion values unchanged.
                RaiseEvent cancelarRetencionCompleted(Me, New cancelarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarPFXSync", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarPFXSync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal pfx As String, ByVal pfx_password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' Replaces the key and cer strings of cancelar with pfx and pfx_password. The order of
            ' folio_sustitucion and the last two arguments must still match the signature.
            Dim results() As Object = Me.Invoke("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, pfx, pfx_password})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal pfx As String, ByVal pfx_password As String)
            Me.cancelarPFXSyncAsync(credential, rfc_emisor, uuid, motivo, folio_sustitucion, pfx, pfx_password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal motivo As String, ByVal folio_sustitucion As String, ByVal pfx As String, ByVal pfx_password As String, ByVal userState As Object)
            ' Builds the cancelarPFXSync callback on first use.
            If (Me.cancelarPFXSyncOperationCompleted Is Nothing) Then
                Me.cancelarPFXSyncOperationCompleted = AddressOf Me.OncancelarPFXSyncOperationCompleted
            End If
            ' The password is part of the same parameter array and is serialized with the rest of
            ' the body.
            Me.InvokeAsync("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, motivo, folio_sustitucion, pfx, pfx_password}, Me.cancelarPFXSyncOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarPFXSyncOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarPFXSyncCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises cancelarPFXSyncCompleted only while it has a subscriber.
                RaiseEvent cancelarPFXSyncCompleted(Me, New cancelarPFXSyncCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            ' The SOAPAction value here is consulta, not consultar. The request element still
            ' takes its name from the method.
            Dim results() As Object = Me.Invoke("consultar", New Object() {credential, uuid})
            Return CType(results(0),RespuestaConsulta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultarAsync(ByVal credential As String, ByVal uuid As String)
            Me.consultarAsync(credential, uuid, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultarAsync(ByVal credential As String, ByVal uuid As String, ByVal userState As Object)
            If (Me.consultarOperationCompleted Is Nothing) Then
                Me.consultarOperationCompleted = AddressOf Me.OnconsultarOperationCompleted
            End If
            ' Starts consultar in the background, with the uuid passed as the second array item.
            Me.InvokeAsync("consultar", New Object() {credential, uuid}, Me.consultarOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises consultarCompleted with the base class's completion values.
                RaiseEvent consultarCompleted(Me, New consultarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_cfdi(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            ' Shares the consulta SOAPAction and the RespuestaConsulta return type with consultar,
            ' but sends the request element consultar_cfdi.
            Dim results() As Object = Me.Invoke("consultar_cfdi", New Object() {credential, uuid})
            Return CType(results(0),RespuestaConsulta)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultar_cfdiAsync(ByVal credential As String, ByVal uuid As String)
            Me.consultar_cfdiAsync(credential, uuid, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultar_cfdiAsync(ByVal credential As String, ByVal uuid As String, ByVal userState As Object)
            If (Me.consultar_cfdiOperationCompleted Is Nothing) Then
                Me.consultar_cfdiOperationCompleted = AddressOf Me.Onconsultar_cfdiOperationCompleted
            End If
            ' Uses its own callback field, so its results are reported through
            ' consultar_cfdiCompleted rather than consultarCompleted.
            Me.InvokeAsync("consultar_cfdi", New Object() {credential, uuid}, Me.consultar_cfdiOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_cfdiOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_cfdiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises consultar_cfdiCompleted only when it is subscribed.
                RaiseEvent consultar_cfdiCompleted(Me, New consultar_cfdiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consultaHora", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_hora() As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsultaHora
            ' New Object(-1) {} declares an upper bound of -1, which makes an empty array, so the
            ' request carries no parameters. Passing Nothing instead of an empty array is not what
            ' the other calls do.
            Dim results() As Object = Me.Invoke("consultar_hora", New Object(-1) {})
            Return CType(results(0),RespuestaConsultaHora)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync()
            ' The only operation without a credential argument, so the short overload only has to
            ' supply a Nothing user state.
            Me.consultar_horaAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync(ByVal userState As Object)
            If (Me.consultar_horaOperationCompleted Is Nothing) Then
                Me.consultar_horaOperationCompleted = AddressOf Me.Onconsultar_horaOperationCompleted
            End If
            ' Sends the same empty parameter array as the blocking call.
            Me.InvokeAsync("consultar_hora", New Object(-1) {}, Me.consultar_horaOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_horaOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_horaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises consultar_horaCompleted with the completion values unchanged.
                RaiseEvent consultar_horaCompleted(Me, New consultar_horaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function validar_certificado(ByVal credential As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            ' Sends the credential and the cer string in that order. The reply is read as
            ' RespuestaValidarCertificado.
            Dim results() As Object = Me.Invoke("validar_certificado", New Object() {credential, cer})
            Return CType(results(0),RespuestaValidarCertificado)
        End Function
        
        '''<remarks/>
        Public Overloads Sub validar_certificadoAsync(ByVal credential As String, ByVal cer As String)
            Me.validar_certificadoAsync(credential, cer, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub validar_certificadoAsync(ByVal credential As String, ByVal cer As String, ByVal userState As Object)
            If (Me.validar_certificadoOperationCompleted Is Nothing) Then
                Me.validar_certificadoOperationCompleted = AddressOf Me.Onvalidar_certificadoOperationCompleted
            End If
            ' Starts validar_certificado in the background with its own callback.
            Me.InvokeAsync("validar_certificado", New Object() {credential, cer}, Me.validar_certificadoOperationCompleted, userState)
        End Sub
        
        Private Sub Onvalidar_certificadoOperationCompleted(ByVal arg As Object)
            If (Not (Me.validar_certificadoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises validar_certificadoCompleted only while a handler is attached.
                RaiseEvent validar_certificadoCompleted(Me, New validar_certificadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function confirmacion(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            ' Carries the same SOAPAction value and return type as validar_certificado. It sends
            ' four strings under the request element confirmacion.
            Dim results() As Object = Me.Invoke("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email})
            Return CType(results(0),RespuestaValidarCertificado)
        End Function
        
        '''<remarks/>
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String)
            ' Forwards the four strings in signature order, with a Nothing user state.
            Me.confirmacionAsync(credential, emisor_rfc, receptor_rfc, email, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String, ByVal userState As Object)
            If (Me.confirmacionOperationCompleted Is Nothing) Then
                Me.confirmacionOperationCompleted = AddressOf Me.OnconfirmacionOperationCompleted
            End If
            ' The four-item array must keep the order credential, emisor_rfc, receptor_rfc, email.
            Me.InvokeAsync("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email}, Me.confirmacionOperationCompleted, userState)
        End Sub
        
        Private Sub OnconfirmacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.confirmacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises confirmacionCompleted with the base class's results, error, cancellation
                ' flag and user state.
                RaiseEvent confirmacionCompleted(Me, New confirmacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call that was started with this same userState object.
            ' That call's Completed event still fires, with Cancelled set, provided a handler is
            ' attached.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an address counts as a local service for the credential rule. Only the
        ''' host name and port are checked, not the scheme or path.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing, or the shared empty-string instance, counts as not local. That test is a
            ' reference check, so a different empty string object would reach the Uri constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address makes the Uri constructor throw. That exception
            ' would come out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
