' The data types and event types of the advanscfdicancelacion proxy, in the shape the generated proxies of this
' folder's older copies show; only the members the program reads or sets (the others stay empty).
Option Strict Off
Option Explicit On

Namespace ws40AdvansCancelarCFDI
    
    ''' <summary>
    ''' Describes the requests and replies of the urn:advans-cfdi-cancelacion SOAP service and the
    ''' completion events of its asynchronous calls. Requests are String-only property bags that the
    ''' caller fills before a call. Replies are filled by XML serialization and, unlike the
    ''' urn:advanswsdl types, carry Code as an Integer, and several request and reply classes have
    ''' no members. Each asynchronous operation pairs a delegate with a CompletedEventArgs subclass.
    ''' Its Result first rethrows a stored error or cancellation, then casts the first returned
    ''' value to that operation's reply class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoRequest
        ''' <summary>
        ''' There is no constructor and no check, so both members stay Nothing until assigned, and
        ''' nothing here tests them for Nothing or empty before a call goes out.
        ''' </summary>
        Public Property ApiKey() As String
        ''' <summary>
        ''' Id is text, so leading zeros and letters are kept exactly as assigned.
        ''' </summary>
        Public Property Id() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoResponse
        ''' <summary>
        ''' Integer, so a Code that was never set reads as 0 rather than Nothing, and this property
        ''' alone cannot tell a missing code from a literal 0.
        ''' </summary>
        Public Property Code() As Integer
        Public Property Message() As String
        ''' <summary>
        ''' AcuseSAT and Detail are single Strings, and any structured content inside them is left
        ''' to the reader to parse.
        ''' </summary>
        Public Property AcuseSAT() As String
        Public Property Detail() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class CancelarRequest
        ''' <summary>
        ''' The largest request here has eight String members and no constructor, so a new instance
        ''' has every member Nothing and only the ones the caller assigns carry values.
        ''' </summary>
        Public Property ApiKey() As String
        Public Property PrivateKeyPem() As String
        Public Property PublicKeyPem() As String
        Public Property Uuid() As String
        Public Property RfcReceptor() As String
        ''' <summary>
        ''' Total is a String, not a number. If the assigning code compiles with Option Strict Off,
        ''' a Decimal such as 1160.5 is converted implicitly using the current culture and becomes
        ''' "1160,5" where the decimal separator is a comma, so formatting it explicitly keeps the
        ''' text fixed.
        ''' </summary>
        Public Property Total() As String
        Public Property Motivo() As String
        ''' <summary>
        ''' Nothing in this class ties FolioSustitucion to Motivo or checks either value.
        ''' </summary>
        Public Property FolioSustitucion() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class CancelarResponse
        ''' <summary>
        ''' Code is an Integer here while Id is a String, so one reply carries a numeric status next
        ''' to a textual identifier.
        ''' </summary>
        Public Property Code() As Integer
        Public Property Message() As String
        ''' <summary>
        ''' Id comes back as text and is kept exactly as received.
        ''' </summary>
        Public Property Id() As String
        Public Property Detail() As String
    End Class
    
    ''' <summary>
    ''' Holds the ApiKey and both PEM strings of CancelarRequest, without Uuid, RfcReceptor, Total
    ''' or any other document member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class SimpleKeysRequest
        Public Property ApiKey() As String
        Public Property PrivateKeyPem() As String
        Public Property PublicKeyPem() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarAutorizacionesPendientesResponse
        Public Property Code() As Integer
        Public Property Message() As String
        ''' <summary>
        ''' ListaFolios is one String, not a collection, so any list it holds is packed into that
        ''' one value and the reader must split it.
        ''' </summary>
        Public Property ListaFolios() As String
    End Class
    
    ''' <summary>
    ''' Carries the PEM pair and Uuid found in CancelarRequest but, unlike it, has no ApiKey member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class AutorizarCancelacionRequest
        Public Property PrivateKeyPem() As String
        Public Property PublicKeyPem() As String
        Public Property Uuid() As String
        ''' <summary>
        ''' Respuesta is free text, and nothing here limits it to particular values, so any accepted
        ''' set of answers has to be kept by the code that fills it.
        ''' </summary>
        Public Property Respuesta() As String
    End Class
    
    ''' <summary>
    ''' The one reply class shared by AutorizarCancelacionCompletedEventArgs and
    ''' AutorizarCancelacionAutofirmaCompletedEventArgs, with an Integer Code and no identifier
    ''' member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class SimpleResponse
        Public Property Code() As Integer
        Public Property Message() As String
        Public Property Detail() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarDocumentosRelacionadosRequest
        ''' <summary>
        ''' Same PEM pair as AutorizarCancelacionRequest, again with no ApiKey member.
        ''' </summary>
        Public Property PrivateKeyPem() As String
        Public Property PublicKeyPem() As String
        Public Property Uuid() As String
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarDocumentosRelacionadosResponse
        Public Property Code() As Integer
        Public Property Message() As String
        ''' <summary>
        ''' UuidPadre and UuidHijo are each one String, not a collection, so this type has no way to
        ''' hold separate entries per side.
        ''' </summary>
        Public Property UuidPadre() As String
        Public Property UuidHijo() As String
    End Class
    
    ''' <summary>
    ''' This class and every class down to ConsultarEstadoSolicitudResponse have no members. An
    ''' empty request sends no child values, and an empty reply keeps none of the data the service
    ''' returns.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class AutorizarCancelacionAutofirmaRequest
    End Class
    
    ''' <summary>
    ''' Empty, yet CancelarAutofirmaCompletedEventArgs still casts to the populated
    ''' CancelarResponse, so that completion does expose Code, Message, Id and Detail.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class CancelarAutofirmaRequest
    End Class
    
    ''' <summary>
    ''' Empty, while ConsultarDocumentosRelacionadosAutofirmaCompletedEventArgs casts to the
    ''' populated ConsultarDocumentosRelacionadosResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarDocumentosRelacionadosAutofirmaRequest
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class RFCEmisorRequest
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoSATRequest
    End Class
    
    ''' <summary>
    ''' With no members, ConsultarEstadoSATCompletedEventArgs.Result can only be tested for Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoSATResponse
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoSolicitudRequest
    End Class
    
    ''' <summary>
    ''' Empty like ConsultarEstadoSATResponse, so ConsultarEstadoSolicitudCompletedEventArgs.Result
    ''' carries no readable fields either.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advans-cfdi-cancelacion")>  _
    Public Class ConsultarEstadoSolicitudResponse
    End Class
    
    ''' <summary>
    ''' Handler signature for the completion of ConsultarEstado. Every delegate below has the same
    ''' shape: a sender plus its own typed args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarEstadoCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarEstadoCompletedEventArgs)
    ''' <summary>
    ''' Holds one finished ConsultarEstado call. Each completion class in this namespace repeats its
    ''' field, constructor and Result getter and changes only the reply type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarEstadoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        ''' <summary>
        ''' The call's return values. Element 0 is the reply, and no further element is ever read
        ''' here.
        ''' </summary>
        Private results() As Object
        ''' <summary>
        ''' Friend, so handlers receive instances but cannot create them. The last three arguments
        ''' go to AsyncCompletedEventArgs, whose UserState lets one handler tell overlapping calls
        ''' apart.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        Public ReadOnly Property Result() As ConsultarEstadoResponse
            Get
                ' Throws before the cast: a TargetInvocationException wrapping Error when the call
                ' failed, or InvalidOperationException when it was cancelled. A handler without a
                ' Try should test Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' A Nothing reply yields Nothing, and a reply of any other class throws
                ' InvalidCastException. The Integer Code inside holds whatever the serializer set,
                ' or 0 if it set nothing.
                Return CType(Me.results(0),ConsultarEstadoResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for Cancelar.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub CancelarCompletedEventHandler(ByVal sender As Object, ByVal e As CancelarCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Yields CancelarResponse, the same class CancelarAutofirmaCompletedEventArgs returns.
        ''' </summary>
        Public ReadOnly Property Result() As CancelarResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CancelarResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for AutorizarCancelacionAutofirma.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub AutorizarCancelacionAutofirmaCompletedEventHandler(ByVal sender As Object, ByVal e As AutorizarCancelacionAutofirmaCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AutorizarCancelacionAutofirmaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Casts to SimpleResponse, so the handler sees only Code, Message and Detail.
        ''' </summary>
        Public ReadOnly Property Result() As SimpleResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SimpleResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarDocumentosRelacionados.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarDocumentosRelacionadosCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarDocumentosRelacionadosCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarDocumentosRelacionadosCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Yields ConsultarDocumentosRelacionadosResponse, which has one UuidPadre string and one
        ''' UuidHijo string.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarDocumentosRelacionadosResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ConsultarDocumentosRelacionadosResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for CancelarAutofirma.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub CancelarAutofirmaCompletedEventHandler(ByVal sender As Object, ByVal e As CancelarAutofirmaCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CancelarAutofirmaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Same reply class as Cancelar, so one routine taking a CancelarResponse serves both
        ''' completions.
        ''' </summary>
        Public ReadOnly Property Result() As CancelarResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CancelarResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarDocumentosRelacionadosAutofirma.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarDocumentosRelacionadosAutofirmaCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarDocumentosRelacionadosAutofirmaCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarDocumentosRelacionadosAutofirmaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Shares its reply class with ConsultarDocumentosRelacionados.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarDocumentosRelacionadosResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ConsultarDocumentosRelacionadosResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarAutorizacionesPendientesAutofirma.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarAutorizacionesPendientesAutofirmaCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarAutorizacionesPendientesAutofirmaCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarAutorizacionesPendientesAutofirmaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Shares ConsultarAutorizacionesPendientesResponse with the plain variant, so ListaFolios
        ''' is read the same way in both handlers.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarAutorizacionesPendientesResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ConsultarAutorizacionesPendientesResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarEstadoSAT.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarEstadoSATCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarEstadoSATCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarEstadoSATCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Casts to the empty ConsultarEstadoSATResponse.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarEstadoSATResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ConsultarEstadoSATResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarEstadoSolicitud.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarEstadoSolicitudCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarEstadoSolicitudCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarEstadoSolicitudCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Casts to the empty ConsultarEstadoSolicitudResponse.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarEstadoSolicitudResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ConsultarEstadoSolicitudResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for AutorizarCancelacion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub AutorizarCancelacionCompletedEventHandler(ByVal sender As Object, ByVal e As AutorizarCancelacionCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AutorizarCancelacionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Same SimpleResponse as the Autofirma variant.
        ''' </summary>
        Public ReadOnly Property Result() As SimpleResponse
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SimpleResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for ConsultarAutorizacionesPendientes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub ConsultarAutorizacionesPendientesCompletedEventHandler(ByVal sender As Object, ByVal e As ConsultarAutorizacionesPendientesCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ConsultarAutorizacionesPendientesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Returns the reply class that holds ListaFolios as a single String.
        ''' </summary>
        Public ReadOnly Property Result() As ConsultarAutorizacionesPendientesResponse
            Get
                Me.RaiseExceptionIfNecessary
                ' Each read repeats the rethrow check and the cast and returns the same object
                ' held in the results array, so changes a handler makes to the reply's properties
                ' show up in later reads.
                Return CType(Me.results(0),ConsultarAutorizacionesPendientesResponse)
            End Get
        End Property
    End Class
    
End Namespace
