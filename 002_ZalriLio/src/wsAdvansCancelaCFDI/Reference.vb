' Client proxy for a SOAP RPC web service in the urn:advans-cfdi-cancelacion namespace, built on
' SoapHttpClientProtocol. The advanscfdicancelacion class exposes seven operations, and each
' follows the same pattern: a blocking function, two asynchronous overloads, and a private
' completion callback that raises a matching Completed event. The constructor takes the endpoint
' from application settings. The shadowing Url and UseDefaultCredentials properties share a flag
' that decides whether default credentials, switched on automatically for a localhost endpoint,
' are switched off again when the URL moves to a non-local address. The small classes after the
' proxy are SOAP-encoded request and response bodies exchanged with these operations.
Namespace wsAdvansCancelaCFDI
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advans-cfdi-cancelacionBinding", [Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class advanscfdicancelacion
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegates, one per operation, each created on the first asynchronous call to
        ''' that operation and reused afterwards; InvokeAsync calls it when the request finishes,
        ''' failing or being cancelled.
        ''' </summary>
        Private ConsultarEstadoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSATOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AutorizarCancelacionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarDocumentosRelacionadosOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSolicitudOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarAutorizacionesPendientesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor itself enabled default credentials for a local URL; it
        ''' becomes True when the constructor sees a non-local URL or when a caller sets
        ''' UseDefaultCredentials through this class.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowing Url setter below while
            ' useDefaultCredentialsSetExplicitly still holds its default of False, so the setter's
            ' check runs against whatever MyBase.Url holds before this point.
            Me.Url = Global.ZalriLio.My.MySettings.Default.ZalriLio_wsAdvansCancelaCFDI_advanswsdl
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows rather than Overrides: the credential logic in this setter runs only when Url is
        ''' set through a reference typed as this class, not through a SoapHttpClientProtocol
        ''' reference.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when all three hold: the current URL is
                ' local, the constructor enabled them automatically, and the new URL is not local.
                ' Because the flag stays False afterwards, moving back to a local URL does not
                ' turn them on again.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, because going through
                    ' Me.UseDefaultCredentials would set useDefaultCredentialsSetExplicitly to
                    ' True and stop later URL changes from adjusting credentials.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned only after the check, since the check has to read the old address from
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment through this property, even one that repeats the current value, marks
        ''' credentials as explicit, so later Url changes leave them as the caller set them.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter never clears credentials on its own.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from the matching On...OperationCompleted callback after an asynchronous call
        ''' ends; the handler receives the typed response, or an error or cancellation, in the event
        ''' args.
        ''' </summary>
        Public Event ConsultarEstadoCompleted As ConsultarEstadoCompletedEventHandler
        
        Public Event ConsultarEstadoSATCompleted As ConsultarEstadoSATCompletedEventHandler
        
        Public Event AutorizarCancelacionCompleted As AutorizarCancelacionCompletedEventHandler
        
        Public Event CancelarCompleted As CancelarCompletedEventHandler
        
        Public Event ConsultarDocumentosRelacionadosCompleted As ConsultarDocumentosRelacionadosCompletedEventHandler
        
        Public Event ConsultarEstadoSolicitudCompleted As ConsultarEstadoSolicitudCompletedEventHandler
        
        Public Event ConsultarAutorizacionesPendientesCompleted As ConsultarAutorizacionesPendientesCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call: Invoke serializes the request as the single RPC parameter, waits for the
        ''' reply and returns the decoded results array, whose first element is the response. A SOAP
        ''' fault from the service surfaces as an exception from Invoke, and the CType fails if
        ''' element 0 is of another type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstado", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstado(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoResponse")> ConsultarEstadoResponse
            Dim results() As Object = Me.Invoke("ConsultarEstado", New Object() {ConsultarEstadoRequest})
            Return CType(results(0),ConsultarEstadoResponse)
        End Function
        
        ''' <summary>
        ''' Starts the call with a Nothing user state, so it cannot be told apart from other pending
        ''' calls that also pass Nothing when cancelling with CancelAsync.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest)
            Me.ConsultarEstadoAsync(ConsultarEstadoRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns immediately; the response arrives later through ConsultarEstadoCompleted.
        ''' userState travels with the call, comes back in the event args, and is the key
        ''' CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoOperationCompleted = AddressOf Me.OnConsultarEstadoOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstado", New Object() {ConsultarEstadoRequest}, Me.ConsultarEstadoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion callback: when no handler is attached to ConsultarEstadoCompleted, the
        ''' result, including any error, is discarded without notice.
        ''' </summary>
        Private Sub OnConsultarEstadoOperationCompleted(ByVal arg As Object)
            ' ConsultarEstadoCompletedEvent is the backing delegate field Visual Basic creates for
            ' the ConsultarEstadoCompleted event; it is Nothing while no handler is attached.
            If (Not (Me.ConsultarEstadoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies Results, Error, Cancelled and UserState from the base completion args
                ' into the operation-specific event args, which expose the typed response.
                RaiseEvent ConsultarEstadoCompleted(Me, New ConsultarEstadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call with the same Invoke pattern; element 0 of the results is cast to
        ''' ConsultarEstadoSATResponse.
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
        ''' Creates the completion delegate once, then queues the call; the outcome is delivered
        ''' through ConsultarEstadoSATCompleted.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoSATAsync(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoSATOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoSATOperationCompleted = AddressOf Me.OnConsultarEstadoSATOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstadoSAT", New Object() {ConsultarEstadoSATRequest}, Me.ConsultarEstadoSATOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ConsultarEstadoSATCompleted only when a handler is attached; otherwise the
        ''' outcome is dropped.
        ''' </summary>
        Private Sub OnConsultarEstadoSATOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarEstadoSATCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarEstadoSATCompleted(Me, New ConsultarEstadoSATCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the query operations, this one returns the shared SimpleResponse type, which the
        ''' SOAP reply names SimpleResponse.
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
        ''' Asynchronous form of AutorizarCancelacion; the SimpleResponse arrives in
        ''' AutorizarCancelacionCompleted.
        ''' </summary>
        Public Overloads Sub AutorizarCancelacionAsync(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest, ByVal userState As Object)
            If (Me.AutorizarCancelacionOperationCompleted Is Nothing) Then
                Me.AutorizarCancelacionOperationCompleted = AddressOf Me.OnAutorizarCancelacionOperationCompleted
            End If
            Me.InvokeAsync("AutorizarCancelacion", New Object() {AutorizarCancelacionRequest}, Me.AutorizarCancelacionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same dispatch rule as the other callbacks: no attached handler means no notification.
        ''' </summary>
        Private Sub OnAutorizarCancelacionOperationCompleted(ByVal arg As Object)
            If (Not (Me.AutorizarCancelacionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AutorizarCancelacionCompleted(Me, New AutorizarCancelacionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking cancellation request: the CancelarRequest is sent as the only parameter and
        ''' results(0) is cast to CancelarResponse.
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
        ''' Queues a Cancelar call; completion, failure or cancellation of this SOAP call is
        ''' reported through CancelarCompleted with the given userState.
        ''' </summary>
        Public Overloads Sub CancelarAsync(ByVal CancelarRequest As CancelarRequest, ByVal userState As Object)
            If (Me.CancelarOperationCompleted Is Nothing) Then
                Me.CancelarOperationCompleted = AddressOf Me.OnCancelarOperationCompleted
            End If
            Me.InvokeAsync("Cancelar", New Object() {CancelarRequest}, Me.CancelarOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the base completion args into CancelarCompletedEventArgs before raising the event.
        ''' </summary>
        Private Sub OnCancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelarCompleted(Me, New CancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking query that sends one ConsultarDocumentosRelacionadosRequest and returns the
        ''' first result element as ConsultarDocumentosRelacionadosResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarDocumentosRelacionados", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarDocumentosRelacionados(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarDocumentosRelacionadosResponse")> ConsultarDocumentosRelacionadosResponse
            Dim results() As Object = Me.Invoke("ConsultarDocumentosRelacionados", New Object() {ConsultarDocumentosRelacionadosRequest})
            Return CType(results(0),ConsultarDocumentosRelacionadosResponse)
        End Function
        
        Public Overloads Sub ConsultarDocumentosRelacionadosAsync(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest)
            Me.ConsultarDocumentosRelacionadosAsync(ConsultarDocumentosRelacionadosRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form; the delegate field is filled on first use so later calls reuse the
        ''' same callback.
        ''' </summary>
        Public Overloads Sub ConsultarDocumentosRelacionadosAsync(ByVal ConsultarDocumentosRelacionadosRequest As ConsultarDocumentosRelacionadosRequest, ByVal userState As Object)
            If (Me.ConsultarDocumentosRelacionadosOperationCompleted Is Nothing) Then
                Me.ConsultarDocumentosRelacionadosOperationCompleted = AddressOf Me.OnConsultarDocumentosRelacionadosOperationCompleted
            End If
            Me.InvokeAsync("ConsultarDocumentosRelacionados", New Object() {ConsultarDocumentosRelacionadosRequest}, Me.ConsultarDocumentosRelacionadosOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises ConsultarDocumentosRelacionadosCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnConsultarDocumentosRelacionadosOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarDocumentosRelacionadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarDocumentosRelacionadosCompleted(Me, New ConsultarDocumentosRelacionadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking query whose response is the ConsultarEstadoSolicitudResponse class defined at
        ''' the end of this namespace.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstadoSolicitud", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstadoSolicitud(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoSolicitudResponse")> ConsultarEstadoSolicitudResponse
            Dim results() As Object = Me.Invoke("ConsultarEstadoSolicitud", New Object() {ConsultarEstadoSolicitudRequest})
            Return CType(results(0),ConsultarEstadoSolicitudResponse)
        End Function
        
        Public Overloads Sub ConsultarEstadoSolicitudAsync(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest)
            Me.ConsultarEstadoSolicitudAsync(ConsultarEstadoSolicitudRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Asynchronous form; the result is delivered through ConsultarEstadoSolicitudCompleted.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoSolicitudAsync(ByVal ConsultarEstadoSolicitudRequest As ConsultarEstadoSolicitudRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoSolicitudOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoSolicitudOperationCompleted = AddressOf Me.OnConsultarEstadoSolicitudOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstadoSolicitud", New Object() {ConsultarEstadoSolicitudRequest}, Me.ConsultarEstadoSolicitudOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the outcome to handlers of ConsultarEstadoSolicitudCompleted, if any are
        ''' attached.
        ''' </summary>
        Private Sub OnConsultarEstadoSolicitudOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarEstadoSolicitudCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarEstadoSolicitudCompleted(Me, New ConsultarEstadoSolicitudCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The only operation whose parameter type is not named after the operation: it sends a
        ''' SimpleKeysRequest carrying two PEM strings and returns
        ''' ConsultarAutorizacionesPendientesResponse.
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
        ''' Asynchronous form taking the same key pair; the response comes back in
        ''' ConsultarAutorizacionesPendientesCompleted.
        ''' </summary>
        Public Overloads Sub ConsultarAutorizacionesPendientesAsync(ByVal SimpleKeysRequest As SimpleKeysRequest, ByVal userState As Object)
            If (Me.ConsultarAutorizacionesPendientesOperationCompleted Is Nothing) Then
                Me.ConsultarAutorizacionesPendientesOperationCompleted = AddressOf Me.OnConsultarAutorizacionesPendientesOperationCompleted
            End If
            Me.InvokeAsync("ConsultarAutorizacionesPendientes", New Object() {SimpleKeysRequest}, Me.ConsultarAutorizacionesPendientesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Last of the seven callbacks, with the same attached-handler check before raising the
        ''' event.
        ''' </summary>
        Private Sub OnConsultarAutorizacionesPendientesOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarAutorizacionesPendientesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarAutorizacionesPendientesCompleted(Me, New ConsultarAutorizacionesPendientesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call started with this userState; its Completed event,
        ''' if handled, then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Checks for Nothing and for the String.Empty instance before parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for a relative or malformed string, so a bad
            ' settings value fails in the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port supplies the scheme default when no port is written, e.g. 80 for http, so
            ' such URLs are never treated as local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Request body for ConsultarEstado, serialized with SOAP encoding in the service namespace; it
    ''' carries only an identifier.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoRequest
        
        ''' <summary>
        ''' Left as Nothing until set; the serializer sends whatever value is present.
        ''' </summary>
        Private idField As String
        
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
    ''' Reply to ConsultarAutorizacionesPendientes: a numeric code, a message, and the folio list
    ''' delivered as one string that this class does not split.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarAutorizacionesPendientesResponse
        
        ''' <summary>
        ''' Holds 0 until the serializer fills it, so a reply without a code element cannot be told
        ''' apart from a code of 0.
        ''' </summary>
        Private codeField As Integer
        
        Private messageField As String
        
        Private listaFoliosField As String
        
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
    ''' Parameter of ConsultarAutorizacionesPendientes: a private and a public key as PEM text, sent
    ''' inside the request body as plain strings.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class SimpleKeysRequest
        
        ''' <summary>
        ''' Stored and serialized exactly as assigned; this class does no parsing or checking of the
        ''' PEM text.
        ''' </summary>
        Private privateKeyPemField As String
        
        Private publicKeyPemField As String
        
        Public Property PrivateKeyPem() As String
            Get
                Return Me.privateKeyPemField
            End Get
            Set
                Me.privateKeyPemField = value
            End Set
        End Property
        
        Public Property PublicKeyPem() As String
            Get
                Return Me.publicKeyPemField
            End Get
            Set
                Me.publicKeyPemField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Reply to ConsultarEstadoSolicitud: a numeric code, a message, free-form detail text and an
    ''' acknowledgement stored as a single string in AcuseSAT.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoSolicitudResponse
        
        ''' <summary>
        ''' Defaults to 0 when the reply omits the element, just like the code in the response class
        ''' above.
        ''' </summary>
        Private codeField As Integer
        
        Private messageField As String
        
        Private detailField As String
        
        ''' <summary>
        ''' Kept as the raw string from the reply; any further decoding is left to the caller.
        ''' </summary>
        Private acuseSATField As String
        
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
        
        Public Property Detail() As String
            Get
                Return Me.detailField
            End Get
            Set
                Me.detailField = value
            End Set
        End Property
        
        Public Property AcuseSAT() As String
            Get
                Return Me.acuseSATField
            End Get
            Set
                Me.acuseSATField = value
            End Set
        End Property
    End Class
    
End Namespace
