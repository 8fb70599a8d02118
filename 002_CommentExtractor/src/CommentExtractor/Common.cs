/*
 * Static helpers for the comment extractor: a table that rewrites listed accented and Cyrillic
 * letters as XML numeric character references, loaders that read an assembly file into memory and
 * load it from the bytes, a mapping from MemberTypes to documentation-ID prefix letters, and
 * dotted-name joining. The static constructor fills the table once before any member is first
 * used, and afterwards ReplaceSpecialChars only reads it. The CombineNames overloads that take a
 * NamespaceDeclaration turn null arguments into empty strings and then call the string overload,
 * which adds no dot next to an empty part.
 */
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using ICSharpCode.SharpRefactory.Parser.AST.VB;

namespace CommentExtractor
{
	/// <summary>
	/// Holds common methods and variables.
	/// </summary>
	class Common
	{
		/// <summary>
		/// Maps single-character strings to numeric character references; keys and values are
		/// strings.
		/// </summary>
		private static Hashtable specialChars;

		/// <summary>
		/// Runs once, before the first use of any Common member; Hashtable.Add throws
		/// ArgumentException on a duplicate key, so adding a letter that is already present makes
		/// the type fail to initialize.
		/// </summary>
		static Common()
		{
			specialChars = new Hashtable();
			specialChars.Add("ä", "&#228;");
			specialChars.Add("Ä", "&#196;");
			specialChars.Add("ü", "&#252;");
			specialChars.Add("Ü", "&#220;");
			specialChars.Add("ö", "&#246;");
			specialChars.Add("Ö", "&#214;");
			specialChars.Add("ß", "&#223;");
			specialChars.Add("€", "&#8364;");
            // cyrillic (serb, bulgar, macedon, russ)
            specialChars.Add("А", "&#1040;");
            specialChars.Add("Б", "&#1041;");
            specialChars.Add("В", "&#1042;");
            specialChars.Add("Г", "&#1043;");
            specialChars.Add("Д", "&#1044;");
            specialChars.Add("Е", "&#1045;");
            specialChars.Add("Ж", "&#1046;");
            specialChars.Add("З", "&#1047;");
            specialChars.Add("И", "&#1048;");
            specialChars.Add("Й", "&#1049;");
            specialChars.Add("К", "&#1050;");
            specialChars.Add("Л", "&#1051;");
            specialChars.Add("М", "&#1052;");
            specialChars.Add("Н", "&#1053;");
            specialChars.Add("О", "&#1054;");
            specialChars.Add("П", "&#1055;");
            specialChars.Add("Р", "&#1056;");
            specialChars.Add("С", "&#1057;");
            specialChars.Add("Т", "&#1058;");
            specialChars.Add("У", "&#1059;");
            specialChars.Add("Ф", "&#1060;");
            specialChars.Add("Х", "&#1061;");
            specialChars.Add("Ц", "&#1062;");
            specialChars.Add("Ч", "&#1063;");
            specialChars.Add("Ш", "&#1064;");
            specialChars.Add("Щ", "&#1065;");
            specialChars.Add("Ъ", "&#1066;");
            specialChars.Add("Ы", "&#1067;");
            specialChars.Add("Ь", "&#1068;");
            specialChars.Add("Э", "&#1069;");
            specialChars.Add("Ю", "&#1070;");
            specialChars.Add("Я", "&#1071;");
            specialChars.Add("а", "&#1072;");
            specialChars.Add("б", "&#1073;");
            specialChars.Add("в", "&#1074;");
            specialChars.Add("г", "&#1075;");
            specialChars.Add("д", "&#1076;");
            specialChars.Add("е", "&#1077;");
            specialChars.Add("ж", "&#1078;");
            specialChars.Add("з", "&#1079;");
            specialChars.Add("и", "&#1080;");
            specialChars.Add("й", "&#1081;");
            specialChars.Add("к", "&#1082;");
            specialChars.Add("л", "&#1083;");
            specialChars.Add("м", "&#1084;");
            specialChars.Add("н", "&#1085;");
            specialChars.Add("о", "&#1086;");
            specialChars.Add("п", "&#1087;");
            specialChars.Add("р", "&#1088;");
            specialChars.Add("с", "&#1089;");
            specialChars.Add("т", "&#1090;");
            specialChars.Add("у", "&#1091;");
            specialChars.Add("ф", "&#1092;");
            specialChars.Add("х", "&#1093;");
            specialChars.Add("ц", "&#1094;");
            specialChars.Add("ч", "&#1095;");
            specialChars.Add("ш", "&#1096;");
            specialChars.Add("щ", "&#1097;");
            specialChars.Add("ъ", "&#1098;");
            specialChars.Add("ы", "&#1099;");
            specialChars.Add("ь", "&#1100;");
            specialChars.Add("э", "&#1101;");
            specialChars.Add("ю", "&#1102;");
            specialChars.Add("я", "&#1103;");
            // French (Fr)
            specialChars.Add("À", "&#192;");
            specialChars.Add("Á", "&#193;");
            specialChars.Add("Â", "&#194;");
            specialChars.Add("Ç", "&#199;");
            specialChars.Add("È", "&#200;");
            specialChars.Add("É", "&#201;");
            specialChars.Add("Ê", "&#202;");
            specialChars.Add("Ë", "&#203;");
            specialChars.Add("Ì", "&#204;");
            specialChars.Add("Í", "&#205;");
            specialChars.Add("Î", "&#206;");
            specialChars.Add("Ï", "&#207;");
            specialChars.Add("Ò", "&#210;");
            specialChars.Add("Ó", "&#211;");
            specialChars.Add("Ô", "&#212;");
            specialChars.Add("Õ", "&#213;");
            specialChars.Add("Ù", "&#217;");
            specialChars.Add("Ú", "&#218;");
            specialChars.Add("Û", "&#219;");
            specialChars.Add("à", "&#224;");
            specialChars.Add("á", "&#225;");
            specialChars.Add("â", "&#226;");
            specialChars.Add("ç", "&#231;");
            specialChars.Add("è", "&#232;");
            specialChars.Add("é", "&#233;");
            specialChars.Add("ê", "&#234;");
            specialChars.Add("ë", "&#235;");
            specialChars.Add("ì", "&#236;");
            specialChars.Add("í", "&#237;");
            specialChars.Add("î", "&#238;");
            specialChars.Add("ï", "&#239;");
            specialChars.Add("ò", "&#242;");
            specialChars.Add("ó", "&#243;");
            specialChars.Add("ô", "&#244;");
            specialChars.Add("õ", "&#245;");
            specialChars.Add("ù", "&#249;");
            specialChars.Add("ú", "&#250;");
            specialChars.Add("û", "&#251;");
		}

		#region helper methods
		/// <summary>
		/// Replaces some special chars (umlauts).
		/// </summary>
		public static void ReplaceSpecialChars(ref string comment)
		{
			// Hashtable enumeration order is not fixed, but each replacement text is plain ASCII
			// and contains no key, so the order of replacements does not change the result.
			foreach (DictionaryEntry entry in specialChars) {
				// String.Replace returns a new string, which is why the value is reassigned
				// through the ref parameter; a null comment throws here.
				comment = comment.Replace((string)entry.Key, (string)specialChars[entry.Key]);
			}
		}
		/// <summary>
		/// Loads an assembly from the bytes of the given file.
		/// </summary>
		/// <param name="filename">The filename of the assembly.</param>
		/// <returns>The loaded assembly.</returns>
		public static Assembly LoadAssemblyFile(string filename)
		{
			// The file is read fully into a byte array and closed before loading, so the loaded
			// assembly is not tied to the open file.
			FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read);
			// The length is cast to int because arrays are indexed by int, which limits this to
			// files below 2 GB.
			byte[] b = new byte[(int)fs.Length];
			fs.Read(b, 0, b.Length);
			fs.Close();

			// Assembly.Load with bytes loads the image into the current AppDomain.
			return Assembly.Load(b);
		}
        /// <summary>
        /// Same as the overload above, but loads the bytes into the given AppDomain.
        /// </summary>
        public static Assembly LoadAssemblyFile(AppDomain domain, string filename)
        {
            FileStream fs = new FileStream(filename, FileMode.Open, FileAccess.Read);
            byte[] b = new byte[(int)fs.Length];
            fs.Read(b, 0, b.Length);
            fs.Close();

            return domain.Load(b);
        }
		/// <summary>
		/// Returns a prefix (String) for a given MemberTypes object.
		/// </summary>
		public static string GetPrefix(MemberTypes memberType)
		{
			// The letters match the prefixes of .NET XML documentation member IDs, e.g. Method
			// gives "M" for an ID like "M:App.Foo.Bar".
			switch(memberType) {
                case MemberTypes.Method:
                case MemberTypes.Constructor:
                    return "M";
                case MemberTypes.TypeInfo:
                case MemberTypes.NestedType:
                    return "T";
                case MemberTypes.Field:
                    return "F";
                case MemberTypes.Event:
                    return "E";
                case MemberTypes.Property:
                    return "P";
				// Any other MemberTypes value, such as Custom or All, throws instead of producing
				// an ID.
				default:
					throw new NotSupportedException("You tried to get the prefix for an unsupported type.");
			}
		}
        /// <summary>
        /// Combines two strings with a ".". It can handle strings 
        /// that are empty.
        /// </summary>
        public static string CombineNames(string a, string b)
        {
            // Examples: ("A", "B") gives "A.B", ("", "B") gives "B", ("A", "") gives "A".
            string c = a;
            if (b != "")
            {
                if (c == "") {
                    c = b;
                } else {
                    c = c + "." + b;
                }
            }
            return c;
        }
        /// <summary>
        /// Calls CombineNames(string, string), but takes NamespaceDeclaration
        /// and string as arguments.
        /// </summary>
        public static string CombineNames(NamespaceDeclaration ns, string type)
        {
            // Defaults let a null namespace or type name count as an empty part, so no dot is
            // added for it.
            string n = "";
            string t = "";
            if (ns != null) {
                n = ns.NameSpace;
            }
            if (type != null) {
                t = type;
            }
            return CombineNames(n, t);
        }
        /// <summary>
        /// Calls CombineNames(string, string), but takes NamespaceDeclaration
        /// and TypeDeclaration as arguments.
        /// </summary>
        public static string CombineNames(NamespaceDeclaration ns, TypeDeclaration type)
        {
            // As in the overload above, but the type part comes from TypeDeclaration.Name, e.g.
            // namespace "App" and type Foo give "App.Foo".
            string n = "";
            string t = "";
            if (ns != null) {
                n = ns.NameSpace;
            }
            if (type != null) {
                t = type.Name;
            }
            return CombineNames(n, t);
        }
		#endregion
	}
}
