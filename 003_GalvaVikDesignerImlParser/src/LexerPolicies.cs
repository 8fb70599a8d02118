/*
 * Applies the parser policy's attribute rules to one tag at a time. A LexerPolicy is built per
 * configured prefix and sorts its AttributeRestriction objects into specific ones, which name an
 * element, and general ones, whose element is "*". checkAttributes first enforces required and
 * prohibited attributes, then tests each attribute value against a regular expression; in both
 * steps, rules for the specific element take precedence over general ones. Restriction names are
 * upper-cased, so element and attribute names passed in must be upper case to match.
 */
namespace GalvaVik.Designer.ImlParser
{
using System;
using System.Text.RegularExpressions;
using System.Globalization;
using System.Collections;
	internal class LexerPolicy
	{
		string prefix = null;
		IList generalAttrRestrictions = new ArrayList();
		IList specificAttrRestrictions = new ArrayList();
		public LexerPolicy(PrefixType prefixPolicy)
		{
			this.prefix = prefixPolicy.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
			AttributeRestrictionType[] restrictions = prefixPolicy.AttributeRestriction;
			if (restrictions != null)
			{
				int len = restrictions.Length;
				generalAttrRestrictions = new ArrayList();
				for (int i = 0; i < len; ++i)
				{
					AttributeRestriction restriction = new AttributeRestriction(restrictions[i]);
					if (restriction.IsSpecificRestriction())
					{
						specificAttrRestrictions.Add(restriction);
					}
					else
					{
						generalAttrRestrictions.Add(restriction);
					}
				}
			}
		}
		/// <summary>
		/// Returns error strings for one element; the tag is taken from the part after the colon.
		/// If any specific restriction names this tag, the general presence rules are skipped for
		/// it entirely, even for attributes the specific rules do not mention.
		/// </summary>
		public IList checkAttributes(string prefixedTagName, IDictionary attributes)
		{
			IList errors = new ArrayList();
			string[] arr = prefixedTagName.Split(":".ToCharArray());
			string tag    = arr[1];
			
			bool listedInSpecificRestriction = false;
			IEnumerator specificAttrRestrictionsIt = specificAttrRestrictions.GetEnumerator();
			while (specificAttrRestrictionsIt.MoveNext())
			{
				AttributeRestriction attrRestriction = (AttributeRestriction)specificAttrRestrictionsIt.Current;
				if (attrRestriction.elementName.Equals(tag)) 
				{
					listedInSpecificRestriction = true;
					switch (attrRestriction.presenceType)
					{
						case AttributePresenceType.optional:
							break;
						case AttributePresenceType.required:
							if (!attributes.Contains(attrRestriction.attributeName))
							{
								errors.Add("\nError in element [" + prefixedTagName + "] . The attribute [" +
									attrRestriction.attributeName + "] is madatory");
							}
							break;
						case AttributePresenceType.prohibited:
							if (attributes.Contains(attrRestriction.attributeName))
							{
								errors.Add("\nError in element [" + prefixedTagName + "] . The attribute [" +
									attrRestriction.attributeName + "] is prohibited");
							}
							break;
					}
				}
			}
			IEnumerator generalAttrRestrictionsIt = generalAttrRestrictions.GetEnumerator();
			// The flag is tested on each pass, so this loop does nothing once a specific rule
			// matched the tag.
			while (!listedInSpecificRestriction && generalAttrRestrictionsIt.MoveNext())
			{
				AttributeRestriction attrRestriction = (AttributeRestriction)generalAttrRestrictionsIt.Current;
				switch (attrRestriction.presenceType)
				{
					case AttributePresenceType.required:
										
						if (!attributes.Contains(attrRestriction.attributeName))
						{
							errors.Add("\nError in element [" + prefixedTagName + "] . The attribute [" +
								attrRestriction.attributeName + "] is madatory");
						}
						break;
					case AttributePresenceType.prohibited:
						if (attributes.Contains(attrRestriction.attributeName))
						{
							errors.Add("\nError in element [" + prefixedTagName + "] . The attribute [" +
								attrRestriction.attributeName + "] is prohibited");
						}
						break;
					case AttributePresenceType.optional:
						break;
				}
			}
			
			// Every attribute present is value-checked, and all messages for one attribute are
			// joined into a single error entry.
			IDictionaryEnumerator attrsEnumerator = attributes.GetEnumerator();
			while (attrsEnumerator.MoveNext())
			{
				string attrValue     = (string)attrsEnumerator.Value;
				string attrName      = (string)attrsEnumerator.Key;
				string checkMessages = checkAttributeValue(prefixedTagName, attrName, attrValue);
				if (checkMessages.Length != 0)
				{
					errors.Add(checkMessages);
				}
			}
			return errors;
		}
		/// <summary>
		/// If any specific restriction covers this element and attribute, only those are applied;
		/// otherwise every general restriction is tried, and each one ignores attributes other than
		/// its own. For example, a specific FORM:NAME rule hides a general *:NAME rule for FORM
		/// elements only.
		/// </summary>
		private string checkAttributeValue(string elementName, string attributeName, string attributeValue)
		{
			string checkMessages = "";
			bool foundSpecificRestriction = false;
			IEnumerator specificIt = specificAttrRestrictions.GetEnumerator();
			while (specificIt.MoveNext())
			{
				AttributeRestriction restriction = (AttributeRestriction)specificIt.Current;
				if (restriction.elementName.Equals(elementName.Substring(elementName.IndexOf(':') + 1)) && restriction.attributeName.Equals(attributeName))
				{
					foundSpecificRestriction = true;
					checkMessages = checkMessages + restriction.CheckValue(elementName, attributeName, attributeValue);
				}
			}
			if (foundSpecificRestriction) return checkMessages;
			
			IEnumerator generalIt = generalAttrRestrictions.GetEnumerator();
			while (generalIt.MoveNext())
			{
				AttributeRestriction restriction = (AttributeRestriction)generalIt.Current;
				checkMessages = checkMessages + restriction.CheckValue(elementName, attributeName, attributeValue);
			}
			return checkMessages;
		}
		
	}
	
	/// <summary>
	/// One rule of the form Element:Attribute, with a presence type and an optional value
	/// expression; an element of "*" makes the rule general.
	/// </summary>
	internal class AttributeRestriction 
	{
		private Regex valueRestrictionRegex = null;
		public AttributeRestriction(AttributeRestrictionType restriction)
		{
			string elemAttr = restriction.Name;
			string[] arr = elemAttr.Split(":".ToCharArray());
			// A Name such as "FORM" or "A:B:C" that does not split into exactly two parts is
			// rejected, and so is an empty or invalid value expression; each ArgumentException
			// carries the restriction's Name.
			if (arr.Length !=2)
			{
				string msg = "Problem with <AttributeRestriction> element <Name> value [" + restriction.Name + "].";
				msg = msg + "\nPlease make sure this is of form <Element Name>:<Attribute Name>";
				throw new ArgumentException(msg, restriction.Name);
			}
			this.elementName = arr[0].ToUpper(System.Globalization.CultureInfo.InvariantCulture);
			this.attributeName = arr[1].ToUpper(System.Globalization.CultureInfo.InvariantCulture);
			this.presenceType = restriction.Presence;
			if (restriction.ValueRestriction != null)
			{
				if (restriction.ValueRestriction == null || restriction.ValueRestriction.Length == 0)
				{
					string msg = "Empty value not allowed for attribute value restriction regular expression";
					throw new ArgumentException(msg, restriction.Name);
				}
				try
				{
					valueRestrictionRegex = new Regex(restriction.ValueRestriction);
				}
				catch (Exception)
				{
					string msg = "Problem with attribute value restriction regular expression " +
						restriction.ValueRestriction;
					throw new ArgumentException(msg, restriction.Name);
				}
			}
		}
		public string attributeName;
		public string elementName;
		public AttributePresenceType presenceType;

		public bool IsSpecificRestriction()
		{
			if (elementName.Equals("*")) return false;
			return true;
		}
		/// <summary>
		/// Returns an empty string when the rule does not target this attribute (and, unless
		/// general, this element) or when the value passes; otherwise it returns a message naming
		/// the value and the expression.
		/// </summary>
		public string CheckValue (string elementName, string attributeName, string attributeValue)
		{
			if (this.elementName.Equals("*"))
			{
				if (!this.attributeName.Equals(attributeName))
				{
					return "";
				}
			}
			else if (!this.elementName.Equals(elementName.Substring(elementName.IndexOf(':') + 1)) || !this.attributeName.Equals(attributeName))
			{
				return "";
			}
			if (valueRestrictionRegex != null)
			{
				Match m = valueRestrictionRegex.Match(attributeValue);
				// The first match must span the whole value. With [0-9]+, "123" matches at length
				// 3 and passes, while "12a" matches at length 2 and fails. An empty value passes
				// when nothing matches, because the failed match also has length 0.
				if (m.Length == attributeValue.Length)
				{
					return "";
				}
				else 
				{
					string msg = "Bad value [" + attributeValue + "] for attribute [" + 
						attributeName + "] of element [" + elementName + "].";
					msg = msg + "\nThe value [" + attributeValue + "] does not conform to regular " +
						"expression " + valueRestrictionRegex.ToString();
					return msg;
				}
			}
			return "";
		}
	}	
}
