namespace DALTANEX{
    /// <remarks/>
    [System.SerializableAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.0.30319.33440")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(AnonymousType=true, Namespace="http://www.sat.gob.mx/Pagos20")]
    public class PagosPagoImpuestosPTrasladoP {
        
        private decimal basePField;
        
        private string impuestoPField;
        
        private string tipoFactorPField;
        
        private decimal tasaOCuotaPField;
        
        private bool tasaOCuotaPFieldSpecified;
        
        private decimal importePField;
        
        private bool importePFieldSpecified;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public decimal BaseP {
            get {
                return this.basePField;
            }
            set {
                this.basePField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string ImpuestoP {
            get {
                return this.impuestoPField;
            }
            set {
                this.impuestoPField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string TipoFactorP {
            get {
                return this.tipoFactorPField;
            }
            set {
                this.tipoFactorPField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public decimal TasaOCuotaP {
            get {
                return this.tasaOCuotaPField;
            }
            set {
                this.tasaOCuotaPField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool TasaOCuotaPSpecified {
            get {
                return this.tasaOCuotaPFieldSpecified;
            }
            set {
                this.tasaOCuotaPFieldSpecified = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public decimal ImporteP {
            get {
                return this.importePField;
            }
            set {
                this.importePField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool ImportePSpecified {
            get {
                return this.importePFieldSpecified;
            }
            set {
                this.importePFieldSpecified = value;
            }
        }
    }
}
