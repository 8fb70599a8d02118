using System.Collections;
using System.IO;
using System.Reflection;
using System.Text;

namespace CommentExtractor
{
	/// <summary>
	/// Collects the members' comments and writes them as an XML documentation file.
	/// </summary>
	public class DocGenerator
	{
		private Resolver resolver;
		private StringBuilder members = new StringBuilder();

		public DocGenerator(Resolver resolver)
		{
			this.resolver = resolver;
		}

		/// <summary>
		/// Adds a member with its comment; a member without one is left out.
		/// </summary>
		public void writeComments(ArrayList specials, string name, Location location, MemberTypes memberType)
		{
			if (specials == null || specials.Count == 0) {
				return;
			}
			string comment = string.Join("\n", (string[])specials.ToArray(typeof(string)));
			Common.ReplaceSpecialChars(ref comment);
			comment = resolver.ExpandReferences(comment, location);
			members.Append("<member name=\"" + Common.GetPrefix(memberType) + ":" + name + "\">\n" + comment + "\n</member>\n");
		}

		public void Save(string fileName, string assemblyName)
		{
			File.WriteAllText(fileName, "<?xml version=\"1.0\"?>\n<doc>\n<assembly>\n<name>" + assemblyName +
				"</name>\n</assembly>\n<members>\n" + members + "</members>\n</doc>\n");
		}
	}
}
