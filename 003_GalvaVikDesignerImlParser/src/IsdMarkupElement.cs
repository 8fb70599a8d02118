/*
 * Holds one prefixed IML markup element built from an ImlToken, along with its attributes and the
 * children added through Add, and checks it against an XML schema chosen by its prefix and tag.
 * CheckSchema rebuilds a small XML document from the element and its direct markup children, then
 * validates it if the matching .xsd is cached or on disk. It then recurses into markup children,
 * so errors come back depth first. Loaded schemas are kept in a process-wide cache keyed by file
 * path.
 */
namespace GalvaVik.Designer.ImlParser
{
	using System;
	using System.Collections;
	using System.Xml;
    using System.Xml.Xsl;
    using System.Xml.Schema;
	
	/// <summary>
	/// Represents an IML action element.
	/// </summary>
	public class IsdMarkupElement : IsdElement
	{
		/// <summary>
		/// Shared by all instances, this maps a schema file path to the XmlSchema loaded from it,
		/// so each .xsd is read from disk once per process and later edits to it are not seen.
		/// </summary>
		private static Hashtable _XmlSchemaCache = new Hashtable();
		private string prefixedName;
		private string prefix = null;
		private string tag    = null;
		private IDictionary attributes    = new Hashtable();		
		private IList immediateChildren = new ArrayList();
		private ImlToken myToken = null;
		public override object Accept(IIsdElementVisitor visitor)
		{
			return visitor.Visit(this);
		}
		public IsdMarkupElement(ImlToken imlToken)
		{
			myToken      = imlToken;
			prefixedName = imlToken.prefixedName;
			
			// A name such as "p:form" yields prefix "p" and tag "form"; a name that does not split
			// into exactly two parts leaves both null.
			string[] attrs = prefixedName.Split(":".ToCharArray());
			if (attrs.Length == 2)
			{
				prefix = attrs[0];
				tag    = attrs[1];
			}
			attributes = imlToken.attributes;
		}
		/// <summary>
		/// True when there are no children or exactly one child that is an IsdTextElement; a markup
		/// child, or two or more children, makes it false.
		/// </summary>
		public bool IsSimple()
		{
			if (this.immediateChildren.Count == 0) return true;
			if (this.immediateChildren.Count == 1)
			{
				IEnumerator it = this.immediateChildren.GetEnumerator();
				it.MoveNext();
				IsdElement elem = (IsdElement)it.Current;
				if (elem is IsdTextElement) return true;
			}
			return false;
		}
		/// <summary>
		/// The cache key is the path alone, so the namespace argument only matters on the first
		/// load; later calls add the cached XmlSchema object instead of reading the file again.
		/// </summary>
		private static void AddCachedSchema(XmlValidatingReader xvr, String schemaNamespace, String schemaFile)
		{
			XmlSchema existingSchema = null;
			if (_XmlSchemaCache.Contains(schemaFile)) 
			{
				existingSchema = (XmlSchema) _XmlSchemaCache[schemaFile];
				xvr.Schemas.Add(existingSchema);
				return;
			}
			XmlSchema schema = xvr.Schemas.Add(schemaNamespace, schemaFile);
			_XmlSchemaCache.Add(schemaFile, schema);
		}
		/// <summary>
		/// Returns ImlParseMessage objects for this element and every markup descendant; an element
		/// with no cached or existing schema file is not validated itself, but its children still
		/// are.
		/// </summary>
		public IList CheckSchema()
		{
			IList errors = new ArrayList();
			
			string installDirectory = ImlParserUtil.GetInstallDirectory();
			String schemaFile = installDirectory+"\\Designer\\"+"XML\\Schema\\"+prefix+"\\"+tag+".xsd";
			if (_XmlSchemaCache.Contains(schemaFile) || System.IO.File.Exists(schemaFile))
			{
				System.IO.StringReader strReader = new System.IO.StringReader(this.GetTopLevelStructureAsXmlStr());
				System.Xml.XmlTextReader textReader = new System.Xml.XmlTextReader(strReader);
				XmlValidatingReader xvr = new XmlValidatingReader(textReader);    
				xvr.ValidationType = ValidationType.Schema;
				AddCachedSchema(xvr, String.Empty, schemaFile);
				try
				{
					// Reading to the end drives validation; with no validation event handler the
					// reader throws on the first schema error, so at most one message is recorded
					// per element.
					while (xvr.Read())
					{
					}
				}
				catch (Exception e)
				{
					ImlParseMessage imlParseMessage = new ImlParseMessage();
					imlParseMessage.token = myToken;
					// Keeps only the text before the location suffix, or the whole message if the
					// suffix is missing or at index 0; the location comes from this element's
					// token instead.
					int index = e.Message.IndexOf(" An error occurred at");
					if (index > 0) imlParseMessage.rawErrorMessage = e.Message.Substring(0, index);
					else imlParseMessage.rawErrorMessage = e.Message;
					errors.Add(imlParseMessage);
				}
				finally
				{
					textReader.Close();
					xvr.Close();
				}
			}
			// Schema check any contained tags
			IEnumerator childrenIt = this.immediateChildren.GetEnumerator();
			while (childrenIt.MoveNext())
			{
				IsdElement child = (IsdElement)childrenIt.Current;
				if (child is IsdMarkupElement) 
				{
					IsdMarkupElement childMarkupElement = (IsdMarkupElement)child;
					IList childErrors = childMarkupElement.CheckSchema();
					IEnumerator errorIt = childErrors.GetEnumerator();
					while (errorIt.MoveNext())
					{
						ImlParseMessage errorMessage = (ImlParseMessage)errorIt.Current;
						errors.Add(errorMessage);
					}
				}
			}
			return errors;
		}
		public string GetPrefixedName() { return this.prefixedName; }
		public string GetTag() { return tag; }
		public string GetPrefix() { return prefix; }
		public override string ToString() { return ""; }
		public IList GetImmediateChildren() { return this.immediateChildren; }
		public void Add(IsdElement child) { this.immediateChildren.Add(child); }
		
		public IDictionary GetAttributes() {return this.attributes; }
		
		/// <summary>
		/// For p:form with name="a", one p:field child with id="1" and a text child, this builds
		/// &lt;form name="a"&gt;&lt;CONTENT&gt;&lt;field id="1" /&gt;&lt;/CONTENT&gt;&lt;/form&gt;.
		/// Tags are unprefixed, text and grandchildren are dropped, and CONTENT appears only if
		/// some direct child is markup.
		/// </summary>
		private string GetTopLevelStructureAsXmlStr()
		{
			XmlDocument xmlDoc    = new XmlDocument();
			XmlElement rootElement  = xmlDoc.CreateElement(tag);
			foreach (DictionaryEntry entry in attributes)
			{
				string attrValue = (string)entry.Value;
				string attrName  = (string)entry.Key;
				XmlAttribute attr = xmlDoc.CreateAttribute(attrName);
				attr.Value = attrValue;
				rootElement.Attributes.Append(attr);
			}
			xmlDoc.AppendChild(rootElement);
			{
				bool containsMarkupChild = false;
				IEnumerator childrenIt = this.immediateChildren.GetEnumerator();
				while (childrenIt.MoveNext())
				{
					IsdElement child = (IsdElement)childrenIt.Current;
					if (child is IsdMarkupElement) containsMarkupChild = true;
				}
				if (containsMarkupChild)
				{
					XmlElement contentElement  = xmlDoc.CreateElement("CONTENT");
					rootElement.AppendChild(contentElement);
					IEnumerator childrenIt2 = this.immediateChildren.GetEnumerator();
					while (childrenIt2.MoveNext())
					{
						IsdElement child = (IsdElement)childrenIt2.Current;
						if (child is IsdMarkupElement) 
						{
							IsdMarkupElement markupElem = (IsdMarkupElement)child;							
							XmlElement entryElement  = xmlDoc.CreateElement(markupElem.tag);
							foreach (DictionaryEntry entry in markupElem.attributes)
							{
								string attrValue = (string)entry.Value;
								string attrName  = (string)entry.Key;
								XmlAttribute attr = xmlDoc.CreateAttribute(attrName);
								attr.Value = attrValue;
								entryElement.Attributes.Append(attr);
							}
							contentElement.AppendChild(entryElement);
						}
					}
				}
			}
			return xmlDoc.OuterXml;
		}
	}
}
