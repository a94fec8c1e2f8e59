' The data types and event types of the advanswsdl proxy, in the shape the generated proxies of this
' folder's older copies show; only the members the program reads or sets (the others stay empty).
Option Strict Off
Option Explicit On

Namespace ws40Advans
    
    ''' <summary>
    ''' Holds the reply shapes of the urn:advanswsdl SOAP service and the completion types for its
    ''' asynchronous calls. The reply classes are property bags that XML serialization fills, with
    ''' every value kept as a String, and several of them have no members at all. Each operation
    ''' pairs a delegate with a CompletedEventArgs subclass. Whatever completes a call builds the
    ''' args from the results array, error, cancel flag and user state, then raises the event
    ''' through the delegate. The handler then reads Result, which rethrows a stored error or
    ''' cancellation before it casts the first result to that operation's reply class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaTimbre
        ''' <summary>
        ''' Kept as text with no numeric parsing, so when compared as strings "00" and "0" stay
        ''' different values.
        ''' </summary>
        Public Property Code() As String
        ''' <summary>
        ''' Left as Nothing when the reply carries no such element, so code that concatenates it or
        ''' measures its length should allow for that.
        ''' </summary>
        Public Property Message() As String
        ''' <summary>
        ''' Timbre is a single String, and any structure inside it is left for the reader of Result
        ''' to parse.
        ''' </summary>
        Public Property Timbre() As String
    End Class
    
    ''' <summary>
    ''' Has no members, so a deserialized instance carries no data. Both timbrar2CompletedEventArgs
    ''' and timbrarRetencion2CompletedEventArgs cast to this one type, so adding a property here
    ''' changes what both handlers can read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaTimbre2
    End Class
    
    ''' <summary>
    ''' Empty like RespuestaTimbre2 and used only by timbrar4CompletedEventArgs. Because the two are
    ''' separate classes, an instance of one can never be cast to the other even though neither has
    ''' members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaTimbre4
    End Class
    
    ''' <summary>
    ''' Reply type behind validarCompletedEventArgs. It is empty, so a completed validar call tells
    ''' its handler nothing beyond whether Result is Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaValidacion
    End Class
    
    ''' <summary>
    ''' Reply shape that cancelarCompletedEventArgs, cancelarRetencionCompletedEventArgs and
    ''' cancelarPFXSyncCompletedEventArgs all cast their first result to, so one routine taking this
    ''' type can handle all three replies.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaCancelacion
        ''' <summary>
        ''' A String here, unlike the Integer Code members of the ws40AdvansCancelarCFDI reply
        ''' types, so code moving between the two namespaces must change how it compares codes.
        ''' </summary>
        Public Property Code() As String
        Public Property Message() As String
        ''' <summary>
        ''' Acuse arrives as one String and is neither parsed nor checked here.
        ''' </summary>
        Public Property Acuse() As String
    End Class
    
    ''' <summary>
    ''' Has the same three members as RespuestaCancelacion but is a distinct type.
    ''' consultarCompletedEventArgs and consultar_cfdiCompletedEventArgs cast to this class, and an
    ''' instance of one class cannot be cast to the other, so shared handling must name each type or
    ''' copy the fields across.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaConsulta
        Public Property Code() As String
        Public Property Message() As String
        Public Property Acuse() As String
    End Class
    
    ''' <summary>
    ''' Reply type of consultar_horaCompletedEventArgs, with a single member.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaConsultaHora
        ''' <summary>
        ''' Hora comes back as text with no DateTime conversion, so any parsing, including the
        ''' choice of format and culture, rests with whoever reads Result.
        ''' </summary>
        Public Property Hora() As String
    End Class
    
    ''' <summary>
    ''' Empty reply class shared by validar_certificadoCompletedEventArgs and
    ''' confirmacionCompletedEventArgs, so both operations give their handlers the same type with no
    ''' members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:advanswsdl")>  _
    Public Class RespuestaValidarCertificado
    End Class
    
    ''' <summary>
    ''' A handler must match this signature to receive the completion of timbrar: sender is whatever
    ''' object raises the event and e carries the outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrarCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarCompletedEventArgs)
    ''' <summary>
    ''' Wraps one finished timbrar call. Every completion class below repeats this same field,
    ''' constructor and getter, and differs only in the reply type that Result casts to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        ''' <summary>
        ''' The call's return values as they were handed over. Only element 0 is ever read, and
        ''' nothing here copies or checks the array.
        ''' </summary>
        Private results() As Object
        ''' <summary>
        ''' Friend, so only code in this assembly can build the args. The error, cancel flag and
        ''' user state go to AsyncCompletedEventArgs, which exposes them as Error, Cancelled and
        ''' UserState, and UserState lets a handler match the event to the call that started it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Recomputed on every read rather than cached, so the rethrow check and the cast both run
        ''' again on each access.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre
            Get
                ' Has to come first. If Error is set, this throws a TargetInvocationException that
                ' wraps it, and if Cancelled is True it throws InvalidOperationException, so a
                ' failed or cancelled call never reaches the cast.
                Me.RaiseExceptionIfNecessary
                ' CType on a Nothing element gives Nothing, and an element of another class throws
                ' InvalidCastException. A results array that is Nothing throws
                ' NullReferenceException, and an empty array throws IndexOutOfRangeException.
                Return CType(Me.results(0),RespuestaTimbre)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for the completion of validar.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub validarCompletedEventHandler(ByVal sender As Object, ByVal e As validarCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class validarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Typed to the empty RespuestaValidacion, so a successful read yields an object with no
        ''' properties to inspect.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaValidacion
            Get
                ' The rethrow runs on every read, so a handler that reads Result twice after a
                ' failure gets the exception twice.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaValidacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for timbrarRetencion, mirroring the timbrar pair.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrarRetencionCompletedEventHandler(ByVal sender As Object, ByVal e As timbrarRetencionCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarRetencionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Shares RespuestaTimbre with timbrar and timbrar3, so one routine that takes a
        ''' RespuestaTimbre can process the Result of all three.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaTimbre)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for timbrar2.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrar2CompletedEventHandler(ByVal sender As Object, ByVal e As timbrar2CompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrar2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Result is the memberless RespuestaTimbre2, so after the rethrow check there is no Code
        ''' or Message to read, unlike timbrarCompletedEventArgs.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre2
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaTimbre2)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for timbrarRetencion2.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrarRetencion2CompletedEventHandler(ByVal sender As Object, ByVal e As timbrarRetencion2CompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrarRetencion2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Casts to the same RespuestaTimbre2 as timbrar2, so both completions hand over an object
        ''' of one empty class.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre2
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaTimbre2)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for timbrar3.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrar3CompletedEventHandler(ByVal sender As Object, ByVal e As timbrar3CompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrar3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Despite the number in the operation name, Result is RespuestaTimbre, and no class named
        ''' RespuestaTimbre3 exists in this namespace.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaTimbre)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for timbrar4, the only operation here whose reply is RespuestaTimbre4.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub timbrar4CompletedEventHandler(ByVal sender As Object, ByVal e As timbrar4CompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class timbrar4CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' The cast targets RespuestaTimbre4, so a reply deserialized as RespuestaTimbre2 would
        ''' throw InvalidCastException even though both classes are empty.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaTimbre4
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaTimbre4)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for cancelar.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub cancelarCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Yields RespuestaCancelacion, whose Code, Message and Acuse are all Strings.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaCancelacion
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for cancelarRetencion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub cancelarRetencionCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarRetencionCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarRetencionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Same reply class as cancelar, so the two handlers can share the code that reads Code and
        ''' Acuse.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaCancelacion
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for cancelarPFXSync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub cancelarPFXSyncCompletedEventHandler(ByVal sender As Object, ByVal e As cancelarPFXSyncCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class cancelarPFXSyncCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' The third completion that casts to RespuestaCancelacion.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaCancelacion
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaCancelacion)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for consultar.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub consultarCompletedEventHandler(ByVal sender As Object, ByVal e As consultarCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Yields RespuestaConsulta, not RespuestaCancelacion, even though both carry Code, Message
        ''' and Acuse.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaConsulta
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaConsulta)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for consultar_cfdi.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub consultar_cfdiCompletedEventHandler(ByVal sender As Object, ByVal e As consultar_cfdiCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultar_cfdiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Same reply class as consultar.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaConsulta
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaConsulta)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for consultar_hora.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub consultar_horaCompletedEventHandler(ByVal sender As Object, ByVal e As consultar_horaCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultar_horaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Typed to RespuestaConsultaHora, the only reply here whose one member is Hora.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaConsultaHora
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing first element comes back as Nothing, so a handler should check Result
                ' before it reads Hora.
                Return CType(Me.results(0),RespuestaConsultaHora)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for validar_certificado.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub validar_certificadoCompletedEventHandler(ByVal sender As Object, ByVal e As validar_certificadoCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class validar_certificadoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Casts to the empty RespuestaValidarCertificado.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaValidarCertificado
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaValidarCertificado)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion pair for confirmacion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub confirmacionCompletedEventHandler(ByVal sender As Object, ByVal e As confirmacionCompletedEventArgs)
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class confirmacionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        Private results() As Object
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        ''' <summary>
        ''' Uses the same empty RespuestaValidarCertificado as validar_certificado, so nothing in
        ''' the reply type tells the two completions apart.
        ''' </summary>
        Public ReadOnly Property Result() As RespuestaValidarCertificado
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),RespuestaValidarCertificado)
            End Get
        End Property
    End Class
    
End Namespace
