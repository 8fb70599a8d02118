/*
 * Keeps the parser policy in static state shared across every parse: the file paths set by Init,
 * the last-write times of those files, the deserialized ParserConfigurationXml and one LexerPolicy
 * per upper-cased prefix. Callers run Init, then ValidatePolicy, then ReadPolicy, as Parse does.
 * Both steps skip their work while the files are unchanged since the last success, so the policy
 * is re-read only after an edit. CheckAttributes and IsConfiguedPrefix answer from the loaded
 * lexer policies.
 */
namespace GalvaVik.Designer.ImlParser
{
	using System;
	using System.Collections;
	using System.Xml;
	using System.Xml.Serialization;
	using System.IO;

	public class PolicyManager
	{
		private static string policySchemaFile;
		private static string policyFile;
		private static DateTime policySchemaLastModification;
		private static DateTime policyLastModification;
		public static ParserConfigurationXml parserPolicy;
		
		public static void Init(string policySchemaFile, string policyFile)
		{
			PolicyManager.policySchemaFile = policySchemaFile;
			PolicyManager.policyFile       = policyFile;
		}
		
		/// <summary>
		/// Keys are prefixes upper-cased with the invariant culture, and a SortedList rejects
		/// duplicate keys, so two policies for the same prefix in any letter case make ReadPolicy
		/// fail.
		/// </summary>
		static IDictionary lexerPolicies = new SortedList();
		
		public static bool IsConfiguedPrefix(string prefix)
		{			
			if (lexerPolicies.Contains(prefix.ToUpper(System.Globalization.CultureInfo.InvariantCulture)))
			{
				return true;
			}
			return false;
		}
		
		/// <summary>
		/// Upper-cases the whole name to match the stored keys; a prefix with no policy yields an
		/// empty list.
		/// </summary>
		public static IList CheckAttributes(string prefixedTagName, IDictionary attributes)
		{
			IList lexerErrors = new ArrayList();
			// The policies' prefixes and tags are kept upper-cased.
			prefixedTagName = prefixedTagName.ToUpper(System.Globalization.CultureInfo.InvariantCulture);
			string[] arr = prefixedTagName.Split(":".ToCharArray());
			string prefix = arr[0];
			string tag    = arr[1];
			LexerPolicy lexerPolicy = null;				
			IDictionaryEnumerator it = lexerPolicies.GetEnumerator();
			while (it.MoveNext())
			{
				string enteredPrefix = (string)it.Key;
				if (enteredPrefix.Equals(prefix))
				{
					lexerPolicy = (LexerPolicy)it.Value;
					break;
				}
			}
			if (lexerPolicy != null)
			{
				return lexerPolicy.checkAttributes(prefixedTagName, attributes);
			}
			return lexerErrors;
		}
		
		public static IList ValidatePolicy()
		{
			IList errors = new ArrayList();
			DateTime newModificationTime = File.GetLastWriteTime(policySchemaFile);
			// Validation is skipped only when the schema is no newer than the last successful
			// validation and the policy file is no newer than the last successful read.
			if (newModificationTime.CompareTo(policySchemaLastModification) <= 0 &&
				File.GetLastWriteTime(policyFile).CompareTo(policyLastModification) <= 0)
			{
				return errors;
			}
			
			
			System.Xml.XmlTextReader reader = new System.Xml.XmlTextReader(policyFile);
			XmlValidatingReader xvr = new XmlValidatingReader(reader);    
			xvr.ValidationType = ValidationType.Schema;
			xvr.Schemas.Add("http://www.imlparser.example/designer/", policySchemaFile);  
			try
			{
				while (xvr.Read())
				{
				}
			}
			catch (Exception e)
			{
				ImlParserUtil.GetAllExceptionMessages(e, errors);
				return errors;
			}
			finally
			{
				reader.Close();
				xvr.Close();
			}
			// Only the schema time is recorded here; ReadPolicy sets the policy time, so an edited
			// policy is revalidated until it has been read successfully.
			policySchemaLastModification = File.GetLastWriteTime(policySchemaFile);
			return errors;
		}
		
		public static IList ReadPolicy()
		{
			IList errors = new ArrayList();
			DateTime newModificationTime = File.GetLastWriteTime(policyFile);
			// A newer policy file discards the previous policy first, so a failed read leaves it
			// empty or partly filled rather than restoring the old one.
			if (newModificationTime.CompareTo(policyLastModification) > 0)
			{
				parserPolicy = null;
				lexerPolicies.Clear();
			}
			else
			{
				return errors;
			}
			XmlSerializer xmlSerializer = new XmlSerializer(typeof(ParserConfigurationXml));
			XmlTextReader reader = new System.Xml.XmlTextReader(policyFile);
			// With no resolver, the reader does not fetch external resources referenced by the
			// policy file.
			reader.XmlResolver = null;
			try 
			{
				parserPolicy = (ParserConfigurationXml)xmlSerializer.Deserialize(reader);

				PrefixType[] prefixPolicies = parserPolicy.LexerPolicy;
				if (prefixPolicies != null)
				{
					for (int i = 0; i < prefixPolicies.Length; ++i)
					{
						lexerPolicies.Add(prefixPolicies[i].Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture), 
							new LexerPolicy(prefixPolicies[i]));
					}
				}
			}
			catch (Exception e)
			{
				// Deserialization errors and ArgumentExceptions from building a LexerPolicy are
				// returned as messages, and the recorded time stays old, so the next call tries
				// again.
				ImlParserUtil.GetAllExceptionMessages(e, errors);
				return errors;
			}
			finally 
			{
				reader.Close();
			}
			policyLastModification = File.GetLastWriteTime(policyFile);
			return errors;
		}
		
		public static IList RunSemanticValidations(IsdRootElement rootElement)
		{
			IList errors = new ArrayList();
			IsdXmlSerializer xmlSerializer = new IsdXmlSerializer();
			xmlSerializer.Visit(rootElement);
			return errors;
		}
	}
}
