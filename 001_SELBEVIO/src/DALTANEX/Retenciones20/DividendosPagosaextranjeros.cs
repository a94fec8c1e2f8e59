using System.Xml.Serialization;

// Complementos de Retenciones Dividendos y Pagos a extranjeros (espacio de nombres global): los
// usan el motor (typeof) y el PDF de la parte VB (modPDF.DividendosPagosAExtranjeros.vb los lee de JSON).

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos")]
[XmlRoot(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos", IsNullable = false)]
public class Dividendos
{
    public DividendosDividOUtil DividOUtil { get; set; }
    public DividendosRemanente Remanente { get; set; }
    [XmlAttribute] public string Version { get; set; } = "1.0";
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos")]
public class DividendosDividOUtil
{
    [XmlAttribute] public c_TipoDividendoOUtilidadDistribuida CveTipDivOUtil { get; set; }
    [XmlAttribute] public decimal MontISRAcredRetMexico { get; set; }
    [XmlAttribute] public decimal MontISRAcredRetExtranjero { get; set; }
    [XmlAttribute] public decimal MontRetExtDivExt { get; set; }
    [XmlIgnore] public bool MontRetExtDivExtSpecified { get; set; }
    [XmlAttribute] public DividendosDividOUtilTipoSocDistrDiv TipoSocDistrDiv { get; set; }
    [XmlAttribute] public decimal MontISRAcredNal { get; set; }
    [XmlIgnore] public bool MontISRAcredNalSpecified { get; set; }
    [XmlAttribute] public decimal MontDivAcumNal { get; set; }
    [XmlIgnore] public bool MontDivAcumNalSpecified { get; set; }
    [XmlAttribute] public decimal MontDivAcumExt { get; set; }
    [XmlIgnore] public bool MontDivAcumExtSpecified { get; set; }
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos")]
public enum DividendosDividOUtilTipoSocDistrDiv
{
    [XmlEnum("Sociedad Nacional")] SociedadNacional,
    [XmlEnum("Sociedad Extranjera")] SociedadExtranjera,
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/dividendos")]
public class DividendosRemanente
{
    [XmlAttribute] public decimal ProporcionRem { get; set; }
    [XmlIgnore] public bool ProporcionRemSpecified { get; set; }
}

[XmlType(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/catalogos")]
public enum c_TipoDividendoOUtilidadDistribuida
{
    [XmlEnum("01")] _01____Proviene_de_CUFIN,
    [XmlEnum("02")] _02____No_proviene_de_CUFIN,
    [XmlEnum("03")] _03____Reembolso_o_reducción_de_capital,
    [XmlEnum("04")] _04____Liquidación_de_la_persona_moral,
    [XmlEnum("05")] _05____CUFINRE,
    [XmlEnum("06")] _06____Proviene_de_CUFIN_al_31_de_diciembre_2013,
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros")]
[XmlRoot(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros", IsNullable = false)]
public class Pagosaextranjeros
{
    public PagosaextranjerosNoBeneficiario NoBeneficiario { get; set; }
    public PagosaextranjerosBeneficiario Beneficiario { get; set; }
    [XmlAttribute] public string Version { get; set; } = "1.0";
    [XmlAttribute] public PagosaextranjerosEsBenefEfectDelCobro EsBenefEfectDelCobro { get; set; }
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros")]
public enum PagosaextranjerosEsBenefEfectDelCobro
{
    [XmlEnum("SI")] _0__Si,
    [XmlEnum("NO")] _1__No,
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros")]
public class PagosaextranjerosNoBeneficiario
{
    [XmlAttribute] public string PaisDeResidParaEfecFisc { get; set; }
    [XmlAttribute] public c_TipoContribuyenteSujetoRetencion ConceptoPago { get; set; }
    [XmlAttribute] public string DescripcionConcepto { get; set; }
}

[XmlType(AnonymousType = true, Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/pagosaextranjeros")]
public class PagosaextranjerosBeneficiario
{
    [XmlAttribute] public string RFC { get; set; }
    [XmlAttribute] public string CURP { get; set; }
    [XmlAttribute] public string NomDenRazSocB { get; set; }
    [XmlAttribute] public c_TipoContribuyenteSujetoRetencion ConceptoPago { get; set; }
    [XmlAttribute] public string DescripcionConcepto { get; set; }
}

/// <summary>
/// Clave del tipo de contribuyente sujeto a retención, 1 a 9 (ordinales 0 a 8).
/// </summary>
[XmlType(Namespace = "http://www.sat.gob.mx/esquemas/retencionpago/1/catalogos")]
public enum c_TipoContribuyenteSujetoRetencion
{
    [XmlEnum("1")] Item1,
    [XmlEnum("2")] Item2,
    [XmlEnum("3")] Item3,
    [XmlEnum("4")] Item4,
    [XmlEnum("5")] Item5,
    [XmlEnum("6")] Item6,
    [XmlEnum("7")] Item7,
    [XmlEnum("8")] Item8,
    [XmlEnum("9")] Item9,
}
