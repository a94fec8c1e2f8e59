// Cliente SOAP 1.1 RPC/encoded del servicio de timbrado Advans (urn:advanswsdl), el mismo
// contrato que 002_ZalriLio/src/ws40Advans/advanswsdl.vb, con las operaciones que usa la
// biblioteca. El proyecto compila este archivo también como EVVOLIO.ws40pAdvans y
// EVVOLIO.ws33Advans_2 (ver SELBEVIO.csproj). La URL sale de SELBEVIO.Configuracion.AdvansUrl.
using System;
using System.ComponentModel;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;

namespace EVVOLIO.ws40Advans
{
    [DesignerCategory("code")]
    [WebServiceBinding(Name = "advanswsdlBinding", Namespace = "urn:advanswsdl")]
    public class advanswsdl : SoapHttpClientProtocol
    {
        private System.Threading.SendOrPostCallback timbrar2OperationCompleted;

        public advanswsdl()
        {
            Url = SELBEVIO.Configuracion.AdvansUrl;
        }

        public event timbrar2CompletedEventHandler timbrar2Completed;

        [SoapRpcMethod("urn:advanswsdl#timbrar", RequestNamespace = "urn:advanswsdl", ResponseNamespace = "urn:advanswsdl")]
        [return: SoapElement("return")]
        public RespuestaTimbre timbrar(string credential, string cfdi)
        {
            return (RespuestaTimbre)Invoke("timbrar", new object[] { credential, cfdi })[0];
        }

        [SoapRpcMethod("urn:advanswsdl#timbrarRetencion", RequestNamespace = "urn:advanswsdl", ResponseNamespace = "urn:advanswsdl")]
        [return: SoapElement("return")]
        public RespuestaTimbre timbrarRetencion(string credential, string xml)
        {
            return (RespuestaTimbre)Invoke("timbrarRetencion", new object[] { credential, xml })[0];
        }

        [SoapRpcMethod("urn:advanswsdl#timbrar", RequestNamespace = "urn:advanswsdl", ResponseNamespace = "urn:advanswsdl")]
        [return: SoapElement("return")]
        public RespuestaTimbre2 timbrar2(string credential, string cfdi)
        {
            return (RespuestaTimbre2)Invoke("timbrar2", new object[] { credential, cfdi })[0];
        }

        public void timbrar2Async(string credential, string cfdi)
        {
            timbrar2Async(credential, cfdi, null);
        }

        public void timbrar2Async(string credential, string cfdi, object userState)
        {
            if (timbrar2OperationCompleted == null)
                timbrar2OperationCompleted = Ontimbrar2OperationCompleted;
            InvokeAsync("timbrar2", new object[] { credential, cfdi }, timbrar2OperationCompleted, userState);
        }

        private void Ontimbrar2OperationCompleted(object arg)
        {
            var e = (InvokeCompletedEventArgs)arg;
            timbrar2Completed?.Invoke(this, new timbrar2CompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState));
        }
    }

    [SoapType(Namespace = "urn:advanswsdl")]
    public class RespuestaTimbre
    {
        public string Code;
        public string Message;
        public string Timbre;
    }

    [SoapType(Namespace = "urn:advanswsdl")]
    public class RespuestaTimbre2
    {
        public string Code;
        public string Message;
        public string CFDI;
    }

    public delegate void timbrar2CompletedEventHandler(object sender, timbrar2CompletedEventArgs e);

    public class timbrar2CompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal timbrar2CompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public RespuestaTimbre2 Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (RespuestaTimbre2)results[0];
            }
        }
    }
}
