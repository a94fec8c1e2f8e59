/*
 * Declares empty classes whose only job is to fix a root element name and XML namespace for each
 * complement, with CartaPorte in a namespace of its own. Having no members, serializing one writes
 * an empty element with no attributes or children, and deserializing into one discards whatever
 * the element held.
 */
using System.Xml.Serialization;

// Complementos que el motor nombra sólo por typeof o como tipo de propiedad: la clase raíz con
// su XmlRoot.
namespace DALTANEX
{
    [XmlRoot(Namespace = "http://www.sat.gob.mx/donat", IsNullable = false)] public class Donatarias { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/implocal", IsNullable = false)] public class ImpuestosLocales { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/leyendasFiscales", IsNullable = false)] public class LeyendasFiscales { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/notariospublicos", IsNullable = false)] public class NotariosPublicos { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/vehiculousado", IsNullable = false)] public class VehiculoUsado { }
    [XmlRoot("parcialesconstruccion", Namespace = "http://www.sat.gob.mx/servicioparcialconstruccion", IsNullable = false)] public class parcialesconstruccion { }
    /// <summary>
    /// Points at the ComercioExterior11 namespace and shares its simple name with
    /// ComercioExterior20.ComercioExterior, so code importing both namespaces must qualify the one
    /// it means.
    /// </summary>
    [XmlRoot(Namespace = "http://www.sat.gob.mx/ComercioExterior11", IsNullable = false)] public class ComercioExterior { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/ine", IsNullable = false)] public class INE { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/iedu", IsNullable = false)] public class instEducativas { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/terceros", IsNullable = false)] public class PorCuentadeTerceros { }
    [XmlRoot(Namespace = "http://www.sat.gob.mx/nomina12", IsNullable = false)] public class Nomina { }
}

namespace CartaPorte20
{
    [XmlRoot(Namespace = "http://www.sat.gob.mx/CartaPorte20", IsNullable = false)] public class CartaPorte { }
}
