/*
 * Turns the parsed IML tree into System.Xml nodes and back into IML text. Accept on an
 * IsdRootElement with this visitor walks depth first: the root becomes a root:IsdRootElement
 * element, each markup element becomes a prefixed element in NameSpaceUri whose attributes carry
 * the same prefix, and each text element becomes a text node. xmlDoc only creates the nodes; the
 * built tree is returned rather than attached to it. GetImlDocument walks such a tree to rebuild
 * markup text.
 */
namespace GalvaVik.Designer.ImlParser
{
	using System;
	using System.Collections;
	using System.Xml;
	using System.Xml.Xsl;
	 
	/// <summary>
	/// This is the parser serialization utility.
	/// The parser creates a set of polymorphic IsdElement instances and are the browsable internal 
	/// representation of the IML file's elements. These can be visited in Depth First fashion by calling the Accept method on the 
	/// the root element of the IsdRootElement.
	/// </summary>
	public class IsdXmlSerializer : IIsdElementVisitor {
		
		public static string NameSpaceUri = "http://www.galvavik.com/designer/";
		public XmlDocument xmlDoc  = new XmlDocument();
		/// <summary>
		/// Works recursively. The IsdRootElement wrapper adds no tags, element names keep their
		/// prefix, and attribute names lose it. Text and attribute values are copied as they are,
		/// and nodes other than elements and text are skipped. For &lt;p:a
		/// p:x="1"&gt;hi&lt;/p:a&gt; it yields &lt;p:a x="1"&gt;hi&lt;/p:a&gt;.
		/// </summary>
		public string GetImlDocument(XmlElement w3cDom)
		{
			string buf = "";
			if (!w3cDom.LocalName.Equals("IsdRootElement"))
			{
				buf = buf + "<" + w3cDom.Name;
				XmlAttributeCollection attrs = w3cDom.Attributes;
				IEnumerator it = attrs.GetEnumerator();
				while (it.MoveNext())
				{
					XmlAttribute attr = (XmlAttribute)it.Current;
					buf = buf + " " + attr.LocalName +  "=\"" + attr.Value + "\"";
				}
				buf = buf + ">";
			}
			IEnumerator childrenIt = w3cDom.ChildNodes.GetEnumerator();
			while (childrenIt.MoveNext())
			{
				XmlNode child = (XmlNode)childrenIt.Current;
				if (child is XmlText)
				{
					XmlText txtChild = (XmlText)child;
					buf = buf + txtChild.Value;
				}
				else if (child is XmlElement)
				{
					XmlElement elemChild = (XmlElement)child;
					buf = buf + this.GetImlDocument(elemChild);
				}
			}
			if (!w3cDom.LocalName.Equals("IsdRootElement"))
			{
				buf = buf + "</" + w3cDom.Name + ">";
			}
			return buf;
		}
		public object Visit(IsdRootElement toVisit) 
		{
			XmlNode IsdRootElementNode = xmlDoc.CreateElement("root", "IsdRootElement", NameSpaceUri);
			IEnumerator enumerator = toVisit.GetTopLevelElements().GetEnumerator();
			while (enumerator.MoveNext())
			{
				IsdElement topLevelElement = (IsdElement)enumerator.Current;
				XmlNode topLevelNode = (XmlNode)topLevelElement.Accept(this);
				IsdRootElementNode.AppendChild(topLevelNode);
			}
			return IsdRootElementNode; 
		}
		public object Visit(IsdMarkupElement toVisit) 
		{
			string prefixedName = toVisit.GetPrefixedName();
			int index     = prefixedName.IndexOf(':');
			string prefix = prefixedName.Substring(0, index);
			// For "p:tag" the index is 1 and the length is (5 - 1) - 1 = 3, giving "tag"; only the
			// first colon splits the name.
			string tag    = prefixedName.Substring(index + 1, (prefixedName.Length - 1) - prefix.Length);
			XmlNode toCreate = xmlDoc.CreateElement(prefix, tag, NameSpaceUri);
			IDictionaryEnumerator attrsEnumerator = toVisit.GetAttributes().GetEnumerator();
			while (attrsEnumerator.MoveNext())
			{
				// Attributes get the element's prefix so they share its namespace.
				XmlAttribute toCreateAttr = xmlDoc.CreateAttribute(prefix, (string)attrsEnumerator.Key, NameSpaceUri);
				toCreateAttr.AppendChild(xmlDoc.CreateTextNode((string)attrsEnumerator.Value));
				toCreate.Attributes.Append(toCreateAttr);
			}
			IEnumerator enumerator = toVisit.GetImmediateChildren().GetEnumerator();
			while (enumerator.MoveNext())
			{
				IsdElement child = (IsdElement)enumerator.Current;
				XmlNode childXmlNode = (XmlNode)child.Accept(this);
				toCreate.AppendChild(childXmlNode);
			}
			return toCreate; 
		}
		public object Visit(IsdTextElement toVisit) 
		{
			XmlNode textNode = xmlDoc.CreateTextNode(toVisit.GetText());
			return textNode;
		}
	}
}
