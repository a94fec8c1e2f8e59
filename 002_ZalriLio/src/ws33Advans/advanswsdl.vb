' Acts as a SOAP client for the RPC-style service in namespace urn:advanswsdl, sending each public
' method as a call over HTTP through the SoapHttpClientProtocol base class. Every operation comes
' in three forms: a blocking function that calls Invoke and casts the first result, an Async
' overload without state that forwards Nothing, and an Async overload with state that calls
' InvokeAsync with a callback for that operation. That callback is created on first use and kept
' in a private field, and it turns the library's completion arguments into the matching Completed
' event. The constructor reads the endpoint from application settings. The Url and
' UseDefaultCredentials properties share one flag that decides whether default credentials,
' switched on automatically for a local-host endpoint, are dropped when the endpoint moves
' elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ws33Advans
    
    ''' <summary>
    ''' The binding name and namespace link the class to the advanswsdlBinding binding of
    ''' urn:advanswsdl. DebuggerStepThrough makes the debugger step over these members instead of
    ''' into them, so breakpoints belong in the calling code.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advanswsdlBinding", [Namespace]:="urn:advanswsdl")>  _
    Public Class advanswsdl
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each OperationCompleted field holds the delegate given to InvokeAsync for one operation.
        ''' It stays Nothing until the first asynchronous call of that operation, and every later
        ''' call on this instance reuses the same delegate.
        ''' </summary>
        Private timbrarOperationCompleted As System.Threading.SendOrPostCallback
        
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
        
        ''' <summary>
        ''' The last of the per-operation callback fields. There is one field for each Completed
        ''' event declared below, and each is filled only by its own Async overload.
        ''' </summary>
        Private confirmacionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True when a caller chose UseDefaultCredentials, and False when only the constructor
        ''' switched it on because the endpoint was local host on a port of 1024 or above. The Url
        ''' setter reads this flag to decide whether to undo that automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigns through this class's shadowed Url setter, not the base property, so the
            ' credential check runs. The setter changes credentials only when the base Url already
            ' names a local host, so otherwise it just stores the settings value.
            Me.Url = My.MySettings.Default.ZalriLio_mx_advans_lab33_advanswsdl
            ' Example: a local-host endpoint on port 8080 passes both tests, so default
            ' credentials are switched on. The same host with no explicit port uses port 80 and
            ' falls to the Else branch. Because the value is parsed with System.Uri here, a
            ' relative or malformed settings value throws during construction.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed property, which also sets the flag to True. The
                ' next line must run after it to reset the flag. Otherwise the automatic choice
                ' would look like the caller's, and the Url setter would never undo it.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint, the base credential setting is treated as the caller's
                ' decision, so later Url changes never touch it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url rather than overriding it. The credential logic runs only when the
        ''' instance is used through this class's type; code holding it as a SoapHttpClientProtocol
        ''' reaches the base property directly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when all three tests hold: the current
                ' endpoint is local, the credentials were set automatically, and the new endpoint
                ' is not local. Example: build the client with a port-8080 local-host endpoint,
                ' then point it at a remote host, and all three are True, so default credentials
                ' go off. If the caller had assigned UseDefaultCredentials earlier, the second
                ' test fails and the setting stays.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False. Going through the
                    ' shadowed setter would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the check, because the check needs the old endpoint that is
                ' still in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment made through this class marks the
        ''' setting as the caller's own. That stops the Url setter from reverting it later.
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
        
        '''<remarks/>
        Public Event timbrarCompleted As timbrarCompletedEventHandler
        
        '''<remarks/>
        Public Event timbrarRetencionCompleted As timbrarRetencionCompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar2Completed As timbrar2CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrarRetencion2Completed As timbrarRetencion2CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar3Completed As timbrar3CompletedEventHandler
        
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
            ' Invoke finds this method's SOAP metadata by the name string, so the string must
            ' equal the method name. Arguments are sent by position, in parameter order. The call
            ' blocks until the response is parsed, and a SOAP fault comes back as a thrown
            ' SoapException rather than as a return value.
            Dim results() As Object = Me.Invoke("timbrar", New Object() {credential, cfdi})
            ' Element 0 of the results holds the part named return by the SoapElement attribute.
            ' CType throws InvalidCastException if that object is not a RespuestaTimbre.
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String)
            ' Passes Nothing as the user state, so handlers of timbrarCompleted see Nothing in
            ' UserState for this call.
            Me.timbrarAsync(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' The delegate is built on the first asynchronous timbrar call and reused afterwards,
            ' so repeated calls allocate no new callback.
            If (Me.timbrarOperationCompleted Is Nothing) Then
                Me.timbrarOperationCompleted = AddressOf Me.OntimbrarOperationCompleted
            End If
            ' Returns at once while the request runs in the background. The library posts the
            ' callback through the synchronization context captured when the call started, so in a
            ' UI application the Completed event is raised on the calling thread.
            Me.InvokeAsync("timbrar", New Object() {credential, cfdi}, Me.timbrarOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Called by the library when the asynchronous timbrar call ends, whether it succeeded,
        ''' failed or was cancelled.
        ''' </summary>
        Private Sub OntimbrarOperationCompleted(ByVal arg As Object)
            ' timbrarCompletedEvent is the hidden backing field that VB creates for the
            ' timbrarCompleted event. Checking it skips building event arguments when no handler
            ' is attached, so the result or error of an unobserved call is dropped.
            If (Not (Me.timbrarCompletedEvent) Is Nothing) Then
                ' The library passes an InvokeCompletedEventArgs to this callback, so the cast
                ' from Object only restores its real type.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The whole results array is passed on together with Error and Cancelled. Handlers
                ' need those two values to tell a failed or cancelled call from a successful one
                ' before reading any result.
                RaiseEvent timbrarCompleted(Me, New timbrarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' Sends two positional strings like timbrar, but under the timbrarRetencion operation
            ' with the XML text as the second part. The reply is read into the same
            ' RespuestaTimbre type.
            Dim results() As Object = Me.Invoke("timbrarRetencion", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String)
            ' Forwards Nothing as the user state, as the other stateless overloads do.
            Me.timbrarRetencionAsync(credential, xml, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencionAsync(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            If (Me.timbrarRetencionOperationCompleted Is Nothing) Then
                Me.timbrarRetencionOperationCompleted = AddressOf Me.OntimbrarRetencionOperationCompleted
            End If
            ' The state object given here comes back as UserState in timbrarRetencionCompleted.
            ' CancelAsync uses the same object to pick out this call.
            Me.InvokeAsync("timbrarRetencion", New Object() {credential, xml}, Me.timbrarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencionOperationCompleted(ByVal arg As Object)
            ' Raises nothing when timbrarRetencionCompleted has no subscribers, so a caller must
            ' attach its handler before starting the call to see the outcome.
            If (Not (Me.timbrarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarRetencionCompleted(Me, New timbrarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar2(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' The action URI in the attribute above is the same one timbrar uses. The operation
            ' name passed to Invoke and the RespuestaTimbre2 result type are what set this call
            ' apart.
            Dim results() As Object = Me.Invoke("timbrar2", New Object() {credential, cfdi})
            ' The cast targets RespuestaTimbre2, so a reply shaped as the first timbre type would
            ' fail here with InvalidCastException.
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar2Async(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrar2Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            If (Me.timbrar2OperationCompleted Is Nothing) Then
                Me.timbrar2OperationCompleted = AddressOf Me.Ontimbrar2OperationCompleted
            End If
            ' Queues the timbrar2 operation with the same two arguments as the blocking version.
            ' Its outcome arrives only through timbrar2Completed.
            Me.InvokeAsync("timbrar2", New Object() {credential, cfdi}, Me.timbrar2OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds timbrar2CompletedEventArgs from the raw results array. Reading the typed
                ' reply is left to that arguments class.
                RaiseEvent timbrar2Completed(Me, New timbrar2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrarRetencion2", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrarRetencion2(ByVal credential As String, ByVal xml As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' Relates to timbrarRetencion as timbrar2 relates to timbrar: the same inputs, but
            ' with a RespuestaTimbre2 result.
            Dim results() As Object = Me.Invoke("timbrarRetencion2", New Object() {credential, xml})
            Return CType(results(0),RespuestaTimbre2)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String)
            Me.timbrarRetencion2Async(credential, xml, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarRetencion2Async(ByVal credential As String, ByVal xml As String, ByVal userState As Object)
            If (Me.timbrarRetencion2OperationCompleted Is Nothing) Then
                Me.timbrarRetencion2OperationCompleted = AddressOf Me.OntimbrarRetencion2OperationCompleted
            End If
            ' Reuses the cached callback, so every pending timbrarRetencion2 call completes
            ' through the same handler and is told apart only by its UserState.
            Me.InvokeAsync("timbrarRetencion2", New Object() {credential, xml}, Me.timbrarRetencion2OperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarRetencion2OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrarRetencion2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrarRetencion2Completed(Me, New timbrarRetencion2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar3(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' Shares timbrar's action URI and RespuestaTimbre result type; only the operation name
            ' timbrar3 is different.
            Dim results() As Object = Me.Invoke("timbrar3", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String)
            Me.timbrar3Async(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrar3Async(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            If (Me.timbrar3OperationCompleted Is Nothing) Then
                Me.timbrar3OperationCompleted = AddressOf Me.Ontimbrar3OperationCompleted
            End If
            ' The empty-state overload above ends up here with userState set to Nothing.
            Me.InvokeAsync("timbrar3", New Object() {credential, cfdi}, Me.timbrar3OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar3OperationCompleted(ByVal arg As Object)
            If (Not (Me.timbrar3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrar3Completed(Me, New timbrar3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelar(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' The five strings are sent in exactly this order. The array is untyped Object, so
            ' swapping two string values here would still compile and would be sent to the wrong
            ' parameters.
            Dim results() As Object = Me.Invoke("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer})
            ' Cancellation replies are read into RespuestaCancelacion, the type shared by all
            ' three cancel operations.
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String)
            Me.cancelarAsync(credential, rfc_emisor, uuid, key, cer, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarOperationCompleted Is Nothing) Then
                Me.cancelarOperationCompleted = AddressOf Me.OncancelarOperationCompleted
            End If
            ' Packs the same five values, in the same order, as the blocking cancelar.
            Me.InvokeAsync("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer}, Me.cancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised on the context captured at call time, so handlers may update UI state
                ' directly when the call came from a UI thread.
                RaiseEvent cancelarCompleted(Me, New cancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarRetencion", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarRetencion(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' Takes the same five inputs as cancelar and returns the same RespuestaCancelacion
            ' type, but under the cancelarRetencion operation name.
            Dim results() As Object = Me.Invoke("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, key, cer})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String)
            Me.cancelarRetencionAsync(credential, rfc_emisor, uuid, key, cer, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarRetencionAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal key As String, ByVal cer As String, ByVal userState As Object)
            If (Me.cancelarRetencionOperationCompleted Is Nothing) Then
                Me.cancelarRetencionOperationCompleted = AddressOf Me.OncancelarRetencionOperationCompleted
            End If
            ' Each call sends its own argument array, so changing the caller's variables after
            ' this line does not affect the pending request.
            Me.InvokeAsync("cancelarRetencion", New Object() {credential, rfc_emisor, uuid, key, cer}, Me.cancelarRetencionOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarRetencionOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarRetencionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarRetencionCompleted(Me, New cancelarRetencionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarPFXSync", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarPFXSync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' Unlike cancelar, it sends a pfx string and its password instead of separate key and
            ' cer strings. Both are plain string parameters in the SOAP body, so any text encoding
            ' of the pfx content has to be done by the caller.
            Dim results() As Object = Me.Invoke("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, pfx, pfx_password})
            Return CType(results(0),RespuestaCancelacion)
        End Function
        
        '''<remarks/>
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String)
            Me.cancelarPFXSyncAsync(credential, rfc_emisor, uuid, pfx, pfx_password, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub cancelarPFXSyncAsync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String, ByVal userState As Object)
            If (Me.cancelarPFXSyncOperationCompleted Is Nothing) Then
                Me.cancelarPFXSyncOperationCompleted = AddressOf Me.OncancelarPFXSyncOperationCompleted
            End If
            ' The pfx password becomes part of the pending request's argument array until the call
            ' completes.
            Me.InvokeAsync("cancelarPFXSync", New Object() {credential, rfc_emisor, uuid, pfx, pfx_password}, Me.cancelarPFXSyncOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarPFXSyncOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarPFXSyncCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarPFXSyncCompleted(Me, New cancelarPFXSyncCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            ' Looks up one item by uuid under the #consulta action and parses the reply as
            ' RespuestaConsulta.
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
            ' Queues consultar with its two arguments. The result type is fixed by the blocking
            ' consultar function, whose metadata InvokeAsync shares.
            Me.InvokeAsync("consultar", New Object() {credential, uuid}, Me.consultarOperationCompleted, userState)
        End Sub
        
        Private Sub OnconsultarOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultarCompleted(Me, New consultarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consulta", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_cfdi(ByVal credential As String, ByVal uuid As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsulta
            ' Uses the same inputs, action URI and result type as consultar; only the operation
            ' name consultar_cfdi is different.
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
            ' Completes through consultar_cfdiCompleted, which is separate from consultarCompleted
            ' even though both operations return the same type.
            Me.InvokeAsync("consultar_cfdi", New Object() {credential, uuid}, Me.consultar_cfdiOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_cfdiOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_cfdiCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultar_cfdiCompleted(Me, New consultar_cfdiCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#consultaHora", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function consultar_hora() As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaConsultaHora
            ' New Object(-1) {} has an upper bound of -1, which means zero elements, matching a
            ' method with no parameters. results(0) still holds the return value.
            Dim results() As Object = Me.Invoke("consultar_hora", New Object(-1) {})
            Return CType(results(0),RespuestaConsultaHora)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync()
            ' Even with no request parameters, the state overload exists so that calls can be
            ' matched in the handler or cancelled.
            Me.consultar_horaAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync(ByVal userState As Object)
            If (Me.consultar_horaOperationCompleted Is Nothing) Then
                Me.consultar_horaOperationCompleted = AddressOf Me.Onconsultar_horaOperationCompleted
            End If
            ' Passes the same empty argument array as the blocking consultar_hora.
            Me.InvokeAsync("consultar_hora", New Object(-1) {}, Me.consultar_horaOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_horaOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_horaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent consultar_horaCompleted(Me, New consultar_horaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function validar_certificado(ByVal credential As String, ByVal cer As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            ' Sends a credential and a cer string under the ValidarCertificado action and reads
            ' the reply as RespuestaValidarCertificado.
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
            ' Queues validar_certificado with both strings. The reply comes back through
            ' validar_certificadoCompleted.
            Me.InvokeAsync("validar_certificado", New Object() {credential, cer}, Me.validar_certificadoOperationCompleted, userState)
        End Sub
        
        Private Sub Onvalidar_certificadoOperationCompleted(ByVal arg As Object)
            If (Not (Me.validar_certificadoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent validar_certificadoCompleted(Me, New validar_certificadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#ValidarCertificado", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function confirmacion(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaValidarCertificado
            ' Shares the ValidarCertificado action URI and the RespuestaValidarCertificado result
            ' type with validar_certificado, but sends four strings under the confirmacion
            ' operation name.
            Dim results() As Object = Me.Invoke("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email})
            Return CType(results(0),RespuestaValidarCertificado)
        End Function
        
        '''<remarks/>
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String)
            Me.confirmacionAsync(credential, emisor_rfc, receptor_rfc, email, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub confirmacionAsync(ByVal credential As String, ByVal emisor_rfc As String, ByVal receptor_rfc As String, ByVal email As String, ByVal userState As Object)
            If (Me.confirmacionOperationCompleted Is Nothing) Then
                Me.confirmacionOperationCompleted = AddressOf Me.OnconfirmacionOperationCompleted
            End If
            ' The four values travel in the same order as in the blocking confirmacion:
            ' credential, emisor_rfc, receptor_rfc, email.
            Me.InvokeAsync("confirmacion", New Object() {credential, emisor_rfc, receptor_rfc, email}, Me.confirmacionOperationCompleted, userState)
        End Sub
        
        Private Sub OnconfirmacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.confirmacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent confirmacionCompleted(Me, New confirmacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous call whose userState is this object. Calls started
            ' through the stateless overloads carry Nothing as their state.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a URI whose host is localhost, compared without regard to case,
        ''' and whose port is 1024 or above. Nothing returns False before any parsing.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for a relative or malformed string. The
            ' exception passes up to the constructor or the Url setter that called this function.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Worked example: local host on port 8080 gives 8080 >= 1024 and a matching host, so
            ' True. The same host with no port uses the scheme default, 80 for http or 443 for
            ' https, both below 1024, so False. A loopback address written as numbers fails the
            ' host comparison, so False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
