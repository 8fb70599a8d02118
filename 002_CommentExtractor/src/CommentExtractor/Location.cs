using System.Collections;
using ICSharpCode.SharpRefactory.Parser.AST.VB;

namespace CommentExtractor
{
	/// <summary>
	/// Where a declaration stands: the imports of its file, its parent type and its namespace.
	/// </summary>
	public class Location
	{
		public ArrayList Imports;
		public ArrayList AliasImports;
		public string ParentType;
		public NamespaceDeclaration ParentNamespace;

		public Location(ArrayList imports, ArrayList aliasImports, string parentType, NamespaceDeclaration parentNamespace)
		{
			Imports = imports;
			AliasImports = aliasImports;
			ParentType = parentType;
			ParentNamespace = parentNamespace;
		}
	}
}
