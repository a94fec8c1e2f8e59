' Client of SAT's CFDI status service (ConsultaCFDIService, document/literal SOAP 1.1): the one
' operation modSAT calls, Consulta(expresionImpresa), and its Acuse. The address is the setting
' ZalriLio_wsSAT_CFDI_ConsultaCFDIService.
Option Strict Off
Option Explicit On

Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsSAT_CFDI

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IConsultaCFDIService", [Namespace]:="http://tempuri.org/")>
    Public Class ConsultaCFDIService
        Inherits SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.ZalriLio_wsSAT_CFDI_ConsultaCFDIService
        End Sub

        ''' <summary>expresionImpresa: "?re=RFC emisor&amp;rr=RFC receptor&amp;tt=total&amp;id=UUID".</summary>
        <SoapDocumentMethodAttribute("http://tempuri.org/IConsultaCFDIService/Consulta", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/",
                                     Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function Consulta(<XmlElementAttribute(IsNullable:=True)> ByVal expresionImpresa As String) As <XmlElementAttribute(IsNullable:=True)> Acuse
            Dim results() As Object = Me.Invoke("Consulta", New Object() {expresionImpresa})
            Return CType(results(0), Acuse)
        End Function
    End Class

    <System.SerializableAttribute(),
     XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio")>
    Public Class Acuse
        <XmlElementAttribute(IsNullable:=True)> Public Property CodigoEstatus As String
        <XmlElementAttribute(IsNullable:=True)> Public Property EsCancelable As String
        <XmlElementAttribute(IsNullable:=True)> Public Property Estado As String
        <XmlElementAttribute(IsNullable:=True)> Public Property EstatusCancelacion As String
    End Class
End Namespace
