/*
 * Classes that XmlSerializer maps to and from the parser configuration XML, all in one XML
 * namespace. The configuration holds a list of per-prefix lexer policies. Each policy names the
 * tags it supports, says what happens to unsupported tags, and lists restrictions on attributes.
 * The configuration also holds a parser policy, which has no settings.
 */
using System.Xml.Serialization;

namespace GalvaVik.Designer.ImlParser 
{
    [XmlRootAttribute(Namespace = "http://www.imlparser.example/designer/", IsNullable = false), 
     XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class ParserConfigurationXml 
    {
        /// <summary>
        /// Serialized as a LexerPolicy wrapper element that contains one Prefix element per entry.
        /// </summary>
        [System.Xml.Serialization.XmlArrayItemAttribute("Prefix", IsNullable = false)]
        public PrefixType[] LexerPolicy;
        public ParserType ParserPolicy;

    }


    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class PrefixType 
    {
        public string Name;
        public SupportedTagsType SupportedTags;
        public UnSupportedTagsType UnSupportedTags;
        /// <summary>
        /// Serialized without a wrapper: each restriction is its own AttributeRestriction element
        /// directly under the prefix.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("AttributeRestriction")]
        public AttributeRestrictionType[] AttributeRestriction;
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class SupportedTagsType 
    {
        public string Tags;
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class ParserType 
    {
    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class AttributeRestrictionType 
    {
        public string Name;
        public AttributePresenceType Presence;
        public string ValueRestriction;

    }

    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://www.imlparser.example/designer/")]
    public class UnSupportedTagsType 
    {
        public UnsupportedTagActionType Action;
    }

    /// <summary>
    /// Member names are written as they stand, so the XML values are the lower-case words optional,
    /// required and prohibited.
    /// </summary>
    public enum AttributePresenceType
    {
        optional, required, prohibited
    }

    /// <summary>
    /// What a tag of a configured prefix becomes when its prefix lists SupportedTags without it.
    /// </summary>
    public enum UnsupportedTagActionType
    {
        /// <summary>
        /// Serialized as the words passthrough or error in the XML.
        /// </summary>
        passthrough, error
    }
}
