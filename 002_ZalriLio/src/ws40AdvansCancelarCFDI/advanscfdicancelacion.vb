' Wraps a remote SOAP-RPC cancellation service in a client class derived from
' SoapHttpClientProtocol. Each remote operation has a blocking function and a pair of Async subs
' that raise a matching Completed event. The blocking path hands the single request object to
' Invoke and casts the first result to the typed response. The async path creates one
' SendOrPostCallback per operation on first use and passes it to InvokeAsync; a private handler
' then turns the base InvokeCompletedEventArgs into the operation's own event args. The endpoint
' is read from application settings at construction, and a private flag records whether the caller
' chose UseDefaultCredentials, so that moving away from a localhost endpoint can undo default
' credentials the constructor turned on.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ws40AdvansCancelarCFDI
    
    ''' <summary>
    ''' The binding attribute supplies the name and namespace that every SoapRpcMethodAttribute
    ''' below refers to. DebuggerStepThrough makes the debugger step over these members instead of
    ''' into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="advans-cfdi-cancelacionBinding", [Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class advanscfdicancelacion
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion callback for ConsultarEstadoAsync. It stays Nothing until the first
        ''' async call, which creates it; every later call of the same operation reuses it. The
        ''' other OperationCompleted fields below follow the same rule for their own operations.
        ''' </summary>
        Private ConsultarEstadoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AutorizarCancelacionAutofirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarDocumentosRelacionadosOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CancelarAutofirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarDocumentosRelacionadosAutofirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarAutorizacionesPendientesAutofirmaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSATOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarEstadoSolicitudOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AutorizarCancelacionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ConsultarAutorizacionesPendientesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor itself has switched default credentials on for a
        ''' localhost address and no caller has assigned UseDefaultCredentials since. The Url setter
        ''' reads this flag to decide whether it may switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes the endpoint from the project settings and decides the initial credential mode
        ''' from it. It does not check whether the address can be reached.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowing Url property below, not straight to the
            ' base property, so the local-to-remote check in that setter also runs here.
            Me.Url = My.MySettings.Default.ZalriLio_ws40AdvansCancelarCFDI_advans_cfdi_cancelacion
            ' Example: an address with host localhost and port 8080 passes the test (8080 >=
            ' 1024), so default credentials go on and the flag is cleared. Any other host leaves
            ' the base default and marks the flag true, after which the Url setter never touches
            ' credentials.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowing property sets useDefaultCredentialsSetExplicitly
                ' to true as a side effect. That is why the next line must come after this one to
                ' put the flag back to false; swapping the two lines would leave the flag true.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Declared Shadows, not Overrides, so this setter only runs when the object is reached
        ''' through this class's type. Assigning Url through a SoapHttpClientProtocol reference goes
        ''' to the base property and skips the credential reset.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current address is local, the caller never
                ' chose the credential mode, and the new address is not local. Example: built with
                ' localhost on port 5000, then pointed at a remote host. All three are true, so
                ' default credentials are dropped. Setting the address back to localhost later
                ' does not switch them on again.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so that the flag stays false. Going
                    ' through the shadowing setter would mark the choice as explicit and stop
                    ' later resets.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored after the credential decision, because that decision
                ' compares the old address (MyBase.Url) with the new value.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Once any code sets this through the class, the flag is true for the rest of the object's
        ''' life, and changing Url no longer alters the credential mode.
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
        ''' Raised from OnConsultarEstadoOperationCompleted when a ConsultarEstadoAsync call
        ''' finishes, fails or is cancelled. Each event below pairs the same way with its own Async
        ''' method and handler.
        ''' </summary>
        Public Event ConsultarEstadoCompleted As ConsultarEstadoCompletedEventHandler
        
        Public Event CancelarCompleted As CancelarCompletedEventHandler
        
        Public Event AutorizarCancelacionAutofirmaCompleted As AutorizarCancelacionAutofirmaCompletedEventHandler
        
        Public Event ConsultarDocumentosRelacionadosCompleted As ConsultarDocumentosRelacionadosCompletedEventHandler
        
        Public Event CancelarAutofirmaCompleted As CancelarAutofirmaCompletedEventHandler
        
        Public Event ConsultarDocumentosRelacionadosAutofirmaCompleted As ConsultarDocumentosRelacionadosAutofirmaCompletedEventHandler
        
        Public Event ConsultarAutorizacionesPendientesAutofirmaCompleted As ConsultarAutorizacionesPendientesAutofirmaCompletedEventHandler
        
        Public Event ConsultarEstadoSATCompleted As ConsultarEstadoSATCompletedEventHandler
        
        Public Event ConsultarEstadoSolicitudCompleted As ConsultarEstadoSolicitudCompletedEventHandler
        
        Public Event AutorizarCancelacionCompleted As AutorizarCancelacionCompletedEventHandler
        
        Public Event ConsultarAutorizacionesPendientesCompleted As ConsultarAutorizacionesPendientesCompletedEventHandler
        
        ''' <summary>
        ''' The RPC attribute fixes the SOAPAction and the request and response namespaces. The
        ''' SoapElement on the return value names the response element that the reply is read from.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstado", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstado(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoResponse")> ConsultarEstadoResponse
            ' Invoke finds the operation's metadata by the method name passed as text, so this
            ' string must keep matching the function's own name if either is renamed. A SOAP fault
            ' returned by the service comes back as an exception from this call.
            Dim results() As Object = Me.Invoke("ConsultarEstado", New Object() {ConsultarEstadoRequest})
            ' The reply has one return value, so it sits in element 0. CType passes a Nothing
            ' reply through unchanged and throws if the deserialized object is of another type.
            Return CType(results(0),ConsultarEstadoResponse)
        End Function
        
        ''' <summary>
        ''' Starts the call with a Nothing user state, so handlers of ConsultarEstadoCompleted see
        ''' Nothing in UserState.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest)
            Me.ConsultarEstadoAsync(ConsultarEstadoRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState travels untouched into the completed event args, and CancelAsync uses it to
        ''' pick which pending call to stop. The method returns before the reply arrives.
        ''' </summary>
        Public Overloads Sub ConsultarEstadoAsync(ByVal ConsultarEstadoRequest As ConsultarEstadoRequest, ByVal userState As Object)
            ' Creating the delegate only once keeps a single callback instance per operation,
            ' whatever the number of async calls made.
            If (Me.ConsultarEstadoOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoOperationCompleted = AddressOf Me.OnConsultarEstadoOperationCompleted
            End If
            ' The base class runs the request and later calls the stored callback with an
            ' InvokeCompletedEventArgs holding results, error, cancellation flag and user state.
            Me.InvokeAsync("ConsultarEstado", New Object() {ConsultarEstadoRequest}, Me.ConsultarEstadoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is always the InvokeCompletedEventArgs supplied by the base class's InvokeAsync, so
        ''' the CType below holds for calls started from this class.
        ''' </summary>
        Private Sub OnConsultarEstadoOperationCompleted(ByVal arg As Object)
            ' ConsultarEstadoCompletedEvent is the hidden backing field VB creates for the event.
            ' When no handler is attached, the outcome, including any error, is dropped without
            ' notice.
            If (Not (Me.ConsultarEstadoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied unchanged into the
                ' operation's own event args type, so handlers get them in typed form.
                RaiseEvent ConsultarEstadoCompleted(Me, New ConsultarEstadoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same sync and async pattern as ConsultarEstado, for the Cancelar operation, with
        ''' CancelarRequest in and CancelarResponse out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#Cancelar", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function Cancelar(ByVal CancelarRequest As CancelarRequest) As <System.Xml.Serialization.SoapElementAttribute("CancelarResponse")> CancelarResponse
            Dim results() As Object = Me.Invoke("Cancelar", New Object() {CancelarRequest})
            Return CType(results(0),CancelarResponse)
        End Function
        
        Public Overloads Sub CancelarAsync(ByVal CancelarRequest As CancelarRequest)
            Me.CancelarAsync(CancelarRequest, Nothing)
        End Sub
        
        Public Overloads Sub CancelarAsync(ByVal CancelarRequest As CancelarRequest, ByVal userState As Object)
            If (Me.CancelarOperationCompleted Is Nothing) Then
                Me.CancelarOperationCompleted = AddressOf Me.OnCancelarOperationCompleted
            End If
            ' The operation name given to InvokeAsync must match the synchronous function's name,
            ' because the base class looks up the SOAP metadata through it.
            Me.InvokeAsync("Cancelar", New Object() {CancelarRequest}, Me.CancelarOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelarOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelarCompleted(Me, New CancelarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns SimpleResponse, the same response type that AutorizarCancelacion uses; only the
        ''' request type and the SOAPAction differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#AutorizarCancelacionAutofirma", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function AutorizarCancelacionAutofirma(ByVal AutorizarCancelacionAutofirmaRequest As AutorizarCancelacionAutofirmaRequest) As <System.Xml.Serialization.SoapElementAttribute("SimpleResponse")> SimpleResponse
            Dim results() As Object = Me.Invoke("AutorizarCancelacionAutofirma", New Object() {AutorizarCancelacionAutofirmaRequest})
            Return CType(results(0),SimpleResponse)
        End Function
        
        Public Overloads Sub AutorizarCancelacionAutofirmaAsync(ByVal AutorizarCancelacionAutofirmaRequest As AutorizarCancelacionAutofirmaRequest)
            Me.AutorizarCancelacionAutofirmaAsync(AutorizarCancelacionAutofirmaRequest, Nothing)
        End Sub
        
        Public Overloads Sub AutorizarCancelacionAutofirmaAsync(ByVal AutorizarCancelacionAutofirmaRequest As AutorizarCancelacionAutofirmaRequest, ByVal userState As Object)
            If (Me.AutorizarCancelacionAutofirmaOperationCompleted Is Nothing) Then
                Me.AutorizarCancelacionAutofirmaOperationCompleted = AddressOf Me.OnAutorizarCancelacionAutofirmaOperationCompleted
            End If
            Me.InvokeAsync("AutorizarCancelacionAutofirma", New Object() {AutorizarCancelacionAutofirmaRequest}, Me.AutorizarCancelacionAutofirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnAutorizarCancelacionAutofirmaOperationCompleted(ByVal arg As Object)
            ' As in the other handlers, a completion with no subscriber to
            ' AutorizarCancelacionAutofirmaCompleted is ignored.
            If (Not (Me.AutorizarCancelacionAutofirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AutorizarCancelacionAutofirmaCompleted(Me, New AutorizarCancelacionAutofirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a ConsultarDocumentosRelacionadosRequest and reads back a
        ''' ConsultarDocumentosRelacionadosResponse, following the same Invoke and cast steps as the
        ''' other operations.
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
        
        Private Sub OnConsultarDocumentosRelacionadosOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarDocumentosRelacionadosCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarDocumentosRelacionadosCompleted(Me, New ConsultarDocumentosRelacionadosCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shares the CancelarResponse return type with Cancelar but is a separate wire operation
        ''' with its own request type, SOAPAction and completion event.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#CancelarAutofirma", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function CancelarAutofirma(ByVal CancelarAutofirmaRequest As CancelarAutofirmaRequest) As <System.Xml.Serialization.SoapElementAttribute("CancelarResponse")> CancelarResponse
            ' The text "CancelarAutofirma" names the operation on the wire; only the reply type is
            ' shared with Cancelar.
            Dim results() As Object = Me.Invoke("CancelarAutofirma", New Object() {CancelarAutofirmaRequest})
            Return CType(results(0),CancelarResponse)
        End Function
        
        Public Overloads Sub CancelarAutofirmaAsync(ByVal CancelarAutofirmaRequest As CancelarAutofirmaRequest)
            Me.CancelarAutofirmaAsync(CancelarAutofirmaRequest, Nothing)
        End Sub
        
        Public Overloads Sub CancelarAutofirmaAsync(ByVal CancelarAutofirmaRequest As CancelarAutofirmaRequest, ByVal userState As Object)
            If (Me.CancelarAutofirmaOperationCompleted Is Nothing) Then
                Me.CancelarAutofirmaOperationCompleted = AddressOf Me.OnCancelarAutofirmaOperationCompleted
            End If
            Me.InvokeAsync("CancelarAutofirma", New Object() {CancelarAutofirmaRequest}, Me.CancelarAutofirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnCancelarAutofirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.CancelarAutofirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CancelarAutofirmaCompleted(Me, New CancelarAutofirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Reuses ConsultarDocumentosRelacionadosResponse as its return type, so callers can read
        ''' replies from both document queries the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarDocumentosRelacionadosAutofirma", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarDocumentosRelacionadosAutofirma(ByVal ConsultarDocumentosRelacionadosAutofirmaRequest As ConsultarDocumentosRelacionadosAutofirmaRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarDocumentosRelacionadosResponse")> ConsultarDocumentosRelacionadosResponse
            Dim results() As Object = Me.Invoke("ConsultarDocumentosRelacionadosAutofirma", New Object() {ConsultarDocumentosRelacionadosAutofirmaRequest})
            Return CType(results(0),ConsultarDocumentosRelacionadosResponse)
        End Function
        
        Public Overloads Sub ConsultarDocumentosRelacionadosAutofirmaAsync(ByVal ConsultarDocumentosRelacionadosAutofirmaRequest As ConsultarDocumentosRelacionadosAutofirmaRequest)
            Me.ConsultarDocumentosRelacionadosAutofirmaAsync(ConsultarDocumentosRelacionadosAutofirmaRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarDocumentosRelacionadosAutofirmaAsync(ByVal ConsultarDocumentosRelacionadosAutofirmaRequest As ConsultarDocumentosRelacionadosAutofirmaRequest, ByVal userState As Object)
            If (Me.ConsultarDocumentosRelacionadosAutofirmaOperationCompleted Is Nothing) Then
                Me.ConsultarDocumentosRelacionadosAutofirmaOperationCompleted = AddressOf Me.OnConsultarDocumentosRelacionadosAutofirmaOperationCompleted
            End If
            Me.InvokeAsync("ConsultarDocumentosRelacionadosAutofirma", New Object() {ConsultarDocumentosRelacionadosAutofirmaRequest}, Me.ConsultarDocumentosRelacionadosAutofirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarDocumentosRelacionadosAutofirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarDocumentosRelacionadosAutofirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarDocumentosRelacionadosAutofirmaCompleted(Me, New ConsultarDocumentosRelacionadosAutofirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes an RFCEmisorRequest, while ConsultarAutorizacionesPendientes takes a
        ''' SimpleKeysRequest. Both return ConsultarAutorizacionesPendientesResponse.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarAutorizacionesPendientesAutofirma", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarAutorizacionesPendientesAutofirma(ByVal RFCEmisorRequest As RFCEmisorRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarAutorizacionesPendientesResponse")> ConsultarAutorizacionesPendientesResponse
            Dim results() As Object = Me.Invoke("ConsultarAutorizacionesPendientesAutofirma", New Object() {RFCEmisorRequest})
            Return CType(results(0),ConsultarAutorizacionesPendientesResponse)
        End Function
        
        Public Overloads Sub ConsultarAutorizacionesPendientesAutofirmaAsync(ByVal RFCEmisorRequest As RFCEmisorRequest)
            Me.ConsultarAutorizacionesPendientesAutofirmaAsync(RFCEmisorRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarAutorizacionesPendientesAutofirmaAsync(ByVal RFCEmisorRequest As RFCEmisorRequest, ByVal userState As Object)
            If (Me.ConsultarAutorizacionesPendientesAutofirmaOperationCompleted Is Nothing) Then
                Me.ConsultarAutorizacionesPendientesAutofirmaOperationCompleted = AddressOf Me.OnConsultarAutorizacionesPendientesAutofirmaOperationCompleted
            End If
            ' The parameter in the object array must keep the request object's runtime type, since
            ' serialization follows the method signature named by the first argument.
            Me.InvokeAsync("ConsultarAutorizacionesPendientesAutofirma", New Object() {RFCEmisorRequest}, Me.ConsultarAutorizacionesPendientesAutofirmaOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarAutorizacionesPendientesAutofirmaOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarAutorizacionesPendientesAutofirmaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarAutorizacionesPendientesAutofirmaCompleted(Me, New ConsultarAutorizacionesPendientesAutofirmaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ConsultarEstadoSAT, with its own request and response types; the call path matches
        ''' ConsultarEstado.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarEstadoSAT", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarEstadoSAT(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarEstadoSATResponse")> ConsultarEstadoSATResponse
            Dim results() As Object = Me.Invoke("ConsultarEstadoSAT", New Object() {ConsultarEstadoSATRequest})
            Return CType(results(0),ConsultarEstadoSATResponse)
        End Function
        
        Public Overloads Sub ConsultarEstadoSATAsync(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest)
            Me.ConsultarEstadoSATAsync(ConsultarEstadoSATRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarEstadoSATAsync(ByVal ConsultarEstadoSATRequest As ConsultarEstadoSATRequest, ByVal userState As Object)
            If (Me.ConsultarEstadoSATOperationCompleted Is Nothing) Then
                Me.ConsultarEstadoSATOperationCompleted = AddressOf Me.OnConsultarEstadoSATOperationCompleted
            End If
            Me.InvokeAsync("ConsultarEstadoSAT", New Object() {ConsultarEstadoSATRequest}, Me.ConsultarEstadoSATOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarEstadoSATOperationCompleted(ByVal arg As Object)
            If (Not (Me.ConsultarEstadoSATCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarEstadoSATCompleted(Me, New ConsultarEstadoSATCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' ConsultarEstadoSolicitud follows the same Invoke, cast and event pattern as the other
        ''' operations.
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
        ''' AutorizarCancelacion returns SimpleResponse, the same type as
        ''' AutorizarCancelacionAutofirma.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#AutorizarCancelacion", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function AutorizarCancelacion(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest) As <System.Xml.Serialization.SoapElementAttribute("SimpleResponse")> SimpleResponse
            Dim results() As Object = Me.Invoke("AutorizarCancelacion", New Object() {AutorizarCancelacionRequest})
            Return CType(results(0),SimpleResponse)
        End Function
        
        Public Overloads Sub AutorizarCancelacionAsync(ByVal AutorizarCancelacionRequest As AutorizarCancelacionRequest)
            Me.AutorizarCancelacionAsync(AutorizarCancelacionRequest, Nothing)
        End Sub
        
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
        ''' Takes a SimpleKeysRequest and is the last operation with the sync, Async and handler
        ''' trio.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:advans-cfdi-cancelacion#ConsultarAutorizacionesPendientes", RequestNamespace:="urn:advans-cfdi-cancelacion", ResponseNamespace:="urn:advans-cfdi-cancelacion")>  _
        Public Function ConsultarAutorizacionesPendientes(ByVal SimpleKeysRequest As SimpleKeysRequest) As <System.Xml.Serialization.SoapElementAttribute("ConsultarAutorizacionesPendientesResponse")> ConsultarAutorizacionesPendientesResponse
            Dim results() As Object = Me.Invoke("ConsultarAutorizacionesPendientes", New Object() {SimpleKeysRequest})
            Return CType(results(0),ConsultarAutorizacionesPendientesResponse)
        End Function
        
        Public Overloads Sub ConsultarAutorizacionesPendientesAsync(ByVal SimpleKeysRequest As SimpleKeysRequest)
            Me.ConsultarAutorizacionesPendientesAsync(SimpleKeysRequest, Nothing)
        End Sub
        
        Public Overloads Sub ConsultarAutorizacionesPendientesAsync(ByVal SimpleKeysRequest As SimpleKeysRequest, ByVal userState As Object)
            If (Me.ConsultarAutorizacionesPendientesOperationCompleted Is Nothing) Then
                Me.ConsultarAutorizacionesPendientesOperationCompleted = AddressOf Me.OnConsultarAutorizacionesPendientesOperationCompleted
            End If
            Me.InvokeAsync("ConsultarAutorizacionesPendientes", New Object() {SimpleKeysRequest}, Me.ConsultarAutorizacionesPendientesOperationCompleted, userState)
        End Sub
        
        Private Sub OnConsultarAutorizacionesPendientesOperationCompleted(ByVal arg As Object)
            ' The handler raises ConsultarAutorizacionesPendientesCompleted only when a subscriber
            ' exists, just like the other ten handlers.
            If (Not (Me.ConsultarAutorizacionesPendientesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ConsultarAutorizacionesPendientesCompleted(Me, New ConsultarAutorizacionesPendientesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Stops the pending async call that was started with this same userState. Its Completed
        ''' event, if handled, then reports Cancelled as true.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is literally localhost and its port is
        ''' 1024 or higher. Both the constructor and the Url setter use it to choose the credential
        ''' mode.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing or empty address counts as not local and returns before any Uri is built.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Any other text must parse as an absolute URI. If it does not parse, New Uri throws,
            ' and that exception escapes from the constructor or from the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
