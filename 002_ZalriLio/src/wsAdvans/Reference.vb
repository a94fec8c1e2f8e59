' Client proxy for the SOAP RPC service bound as advanswsdl in the urn:advanswsdl namespace, plus
' two of the types its calls use. Each operation comes in three forms. The blocking form sends its
' arguments through Invoke and casts the first returned object to the response type. The
' asynchronous form starts InvokeAsync with a callback delegate that is cached per operation. That
' private callback converts the base class's InvokeCompletedEventArgs into a typed completion
' event. The Url and UseDefaultCredentials properties share one flag, so that default credentials
' switched on automatically for a localhost endpoint are switched off again when the endpoint
' moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsAdvans
    
    ''' <summary>
    ''' The binding name and namespace given here must match the service description, because
    ''' SoapHttpClientProtocol reads them from this class when it builds each request.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advanswsdlBinding", [Namespace]:="urn:advanswsdl")>  _
    Public Class advanswsdl
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these eight callback fields stays Nothing until its operation's first
        ''' asynchronous call. After that, every later call for that operation reuses the same
        ''' delegate.
        ''' </summary>
        Private timbrarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private timbrar3OperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarPFXSyncOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_cfdiOperationCompleted As System.Threading.SendOrPostCallback
        
        Private consultar_horaOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself turned on default credentials for a localhost
        ''' address. Any assignment through the UseDefaultCredentials property sets it to True, and
        ''' so does a non-localhost address at construction.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor must run before Url is assigned, because the address is stored
            ' in base-class state.
            MyBase.New
            ' The address is read from the application settings. It is assigned through the
            ' shadowed Url property, so the setter's localhost check runs on the earlier value
            ' before this one is stored.
            Me.Url = Global.ZalriLio.My.MySettings.Default.ACE_CFDI_wsAdvans_advanswsdl
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote address counts as an explicit choice, so a later change of Url never
                ' clears credentials that a caller set.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows replaces the base property only when the client is used through this type. Code
        ''' that holds it as SoapHttpClientProtocol sets the base Url directly and skips the
        ''' credential adjustment.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are withdrawn only when three things hold: the move is from
                ' a qualifying localhost address to one that is not, and the constructor, not a
                ' caller, enabled them. Example: moving from localhost:8080 to a remote host
                ' clears them, but only if nobody set UseDefaultCredentials in between.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to MyBase and not Me, so the explicit-setting flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the check, because the check has to see the
                ' previous value in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property, even of the current value, marks the credential
        ''' choice as explicit. After that, the Url setter no longer changes it.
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
        Public Event timbrar2Completed As timbrar2CompletedEventHandler
        
        '''<remarks/>
        Public Event timbrar3Completed As timbrar3CompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarCompleted As cancelarCompletedEventHandler
        
        '''<remarks/>
        Public Event cancelarPFXSyncCompleted As cancelarPFXSyncCompletedEventHandler
        
        '''<remarks/>
        Public Event consultarCompleted As consultarCompletedEventHandler
        
        '''<remarks/>
        Public Event consultar_cfdiCompleted As consultar_cfdiCompletedEventHandler
        
        '''<remarks/>
        Public Event consultar_horaCompleted As consultar_horaCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre
            ' Invoke matches "timbrar" against the name of this method to find its SOAP attributes
            ' and parameter types, so the string and the method name must stay identical. The
            ' array order must follow the parameter order.
            Dim results() As Object = Me.Invoke("timbrar", New Object() {credential, cfdi})
            ' Index 0 of the results array holds the SOAP return value. A fault from the service
            ' surfaces as an exception from Invoke, before this cast is reached.
            Return CType(results(0),RespuestaTimbre)
        End Function
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String)
            ' A Nothing userState means the call carries no caller token for later identification
            ' or cancellation.
            Me.timbrarAsync(credential, cfdi, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub timbrarAsync(ByVal credential As String, ByVal cfdi As String, ByVal userState As Object)
            ' The delegate is created lazily and then kept, so repeated calls do not allocate a
            ' new one each time.
            If (Me.timbrarOperationCompleted Is Nothing) Then
                Me.timbrarOperationCompleted = AddressOf Me.OntimbrarOperationCompleted
            End If
            ' This returns at once. The callback is later posted through the synchronization
            ' context that was current when this call was made, which in a UI application is the
            ' UI thread.
            Me.InvokeAsync("timbrar", New Object() {credential, cfdi}, Me.timbrarOperationCompleted, userState)
        End Sub
        
        Private Sub OntimbrarOperationCompleted(ByVal arg As Object)
            ' timbrarCompletedEvent is the backing delegate field that Visual Basic creates for
            ' the event. When no handler is attached, the results and any error are discarded
            ' without notice.
            If (Not (Me.timbrarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error and cancelled state are passed along unchanged, so reading Result on
                ' the event arguments rethrows any failure.
                RaiseEvent timbrarCompleted(Me, New timbrarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar2(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' The SOAP action is shared with timbrar, but Invoke is given "timbrar2". The RPC
            ' request element therefore carries this method's name, which is what distinguishes
            ' the two calls on the wire.
            Dim results() As Object = Me.Invoke("timbrar2", New Object() {credential, cfdi})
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
            ' This mirrors timbrarAsync, with its own cached delegate and completion event, so
            ' handlers for the two operations never see each other's results.
            Me.InvokeAsync("timbrar2", New Object() {credential, cfdi}, Me.timbrar2OperationCompleted, userState)
        End Sub
        
        Private Sub Ontimbrar2OperationCompleted(ByVal arg As Object)
            ' As with the other callbacks, a missing handler means the completed call is silently
            ' dropped.
            If (Not (Me.timbrar2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent timbrar2Completed(Me, New timbrar2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#timbrar", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function timbrar3(ByVal credential As String, ByVal cfdi As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaTimbre2
            ' timbrar3 also sends the timbrar SOAP action and uses the same response type as
            ' timbrar2. Only the operation name given to Invoke tells them apart.
            Dim results() As Object = Me.Invoke("timbrar3", New Object() {credential, cfdi})
            Return CType(results(0),RespuestaTimbre2)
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
            ' The five strings are sent positionally. Swapping two of them compiles without
            ' complaint but sends the values under the wrong parameter names.
            Dim results() As Object = Me.Invoke("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer})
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
            ' The argument array must list the values in the same order as the synchronous
            ' cancelar signature, because both forms share the method metadata found by name.
            Me.InvokeAsync("cancelar", New Object() {credential, rfc_emisor, uuid, key, cer}, Me.cancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarCompleted(Me, New cancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advanswsdl#cancelarPFXSync", RequestNamespace:="urn:advanswsdl", ResponseNamespace:="urn:advanswsdl")>  _
        Public Function cancelarPFXSync(ByVal credential As String, ByVal rfc_emisor As String, ByVal uuid As String, ByVal pfx As String, ByVal pfx_password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> RespuestaCancelacion
            ' The certificate bundle and its password go out as ordinary string parameters in the
            ' SOAP body, next to the credential.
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
            ' consultar and consultar_cfdi send the same SOAP action and return the same type. The
            ' operation name passed to Invoke is the only difference between their requests.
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
            ' Invoke resolves "consultar_cfdi" to this method, so its attributes and parameter
            ' list decide the request format.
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
            ' New Object(-1) {} is a zero-length array, matching an operation that takes no
            ' parameters, not even the credential.
            Dim results() As Object = Me.Invoke("consultar_hora", New Object(-1) {})
            Return CType(results(0),RespuestaConsultaHora)
        End Function
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync()
            ' This is the only asynchronous entry point here that takes no operation arguments.
            ' The overload below still needs a userState, which may be Nothing.
            Me.consultar_horaAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub consultar_horaAsync(ByVal userState As Object)
            ' The delegate is cached exactly as for the other operations.
            If (Me.consultar_horaOperationCompleted Is Nothing) Then
                Me.consultar_horaOperationCompleted = AddressOf Me.Onconsultar_horaOperationCompleted
            End If
            Me.InvokeAsync("consultar_hora", New Object(-1) {}, Me.consultar_horaOperationCompleted, userState)
        End Sub
        
        Private Sub Onconsultar_horaOperationCompleted(ByVal arg As Object)
            If (Not (Me.consultar_horaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments for this operation wrap the RespuestaConsultaHora that comes
                ' back in the results.
                RaiseEvent consultar_horaCompleted(Me, New consultar_horaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This cancels the pending asynchronous call that was started with the same userState
            ' object. The completion event then reports Cancelled instead of a result.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' The method decides whether an address is a localhost endpoint on a non-privileged port.
        ''' Both the constructor and the Url setter rely on it to manage default credentials.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing must be handled before New Uri is called, which throws on a null string. The
            ' result is False.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed address throws UriFormatException here, so a bad Url setting
            ' fails in the constructor or the setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3190.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaConsultaHora
        
        ''' <summary>
        ''' The service's Hora value is kept as text exactly as received, with no parsing into a
        ''' date or time.
        ''' </summary>
        Private horaField As String
        
        '''<remarks/>
        Public Property Hora() As String
            Get
                Return Me.horaField
            End Get
            Set
                Me.horaField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The results array is kept as received from the base class. Its element 0 is read only
        ''' when Result is requested.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly, such as the completion
        ''' callback in advanswsdl, creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As RespuestaTimbre
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException when the call was
                ' cancelled. When the call failed, it throws TargetInvocationException wrapping
                ' the error. This guard keeps the code from indexing a results array that may be
                ' absent.
                Me.RaiseExceptionIfNecessary
                ' The cast gives Nothing only if the service returned an empty value. A failed or
                ' cancelled call has already thrown on the line above.
                Return CType(Me.results(0),RespuestaTimbre)
            End Get
        End Property
    End Class
    
End Namespace
