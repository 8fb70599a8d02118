/*
 * Builds a case-insensitive index of the types and members in reflected assemblies, then uses it
 * to turn names from VB source into fully qualified names and member signatures. ReadAssembly has
 * to run for each assembly before anything else, because it fills the shared tables that Resolve,
 * the signature methods and ExpandReferences read. Resolve tries a fixed order of scopes and
 * returns a sentinel string when none of them match. GetMethodSignature and GetPropertySignature
 * resolve a declared name, then choose the reflected overload whose parameter types match.
 * ExpandReferences rewrites cref attributes into prefixed full names.
 */
using System;
using System.Reflection;
using System.Collections;
using System.Text.RegularExpressions;
using BindingFlags = System.Reflection.BindingFlags;
using TypeReference = ICSharpCode.SharpRefactory.Parser.AST.VB.TypeReference;
using ParamDeclExpr = ICSharpCode.SharpRefactory.Parser.AST.VB.ParameterDeclarationExpression;
using MethodDeclaration = ICSharpCode.SharpRefactory.Parser.AST.VB.MethodDeclaration;
using PropertyDeclaration = ICSharpCode.SharpRefactory.Parser.AST.VB.PropertyDeclaration;
using ImportsClause = ICSharpCode.SharpRefactory.Parser.AST.VB.UsingDeclaration;
using ImportsAliasClause = ICSharpCode.SharpRefactory.Parser.AST.VB.UsingAliasDeclaration;
using ParamModifiers = ICSharpCode.SharpRefactory.Parser.VB.ParamModifiers;
using CommentExtractor;

public interface IMessageRecipient
{
	void DisplayStatusMessage(string message);
	void DisplayErrorMessage(string message);
}

public class Resolver : IDisposable
{
	Options options;
	/// <summary>
	/// May be null, in which case failures show up only as the sentinel strings that are returned.
	/// </summary>
	IMessageRecipient messageRecipient;
	/// <summary>
	/// Lowercase full names in insertion order. Both of the places that add to it also add to
	/// elementTypes under the same guard, so it holds exactly the keys of elementTypes.
	/// </summary>
	ArrayList fullNames = new ArrayList();
	/// <summary>
	/// Maps a lowercase full name to its kind. The first kind recorded for a name is kept, so a
	/// later member with the same name leaves it unchanged.
	/// </summary>
	Hashtable elementTypes = new Hashtable();
	/// <summary>
	/// Lowercase method or "#ctor" name mapped to a list of overloads. Each overload is a list of
	/// ParamDeclExpr built from reflection with modifier In and a Type.ToString name, such as
	/// "System.Int32&amp;" for a by-ref int.
	/// </summary>
	Hashtable methodDetails = new Hashtable();
	/// <summary>
	/// Same shape as methodDetails. Each reflected property adds its index parameters, so a
	/// property with no index parameters adds an empty list.
	/// </summary>
	Hashtable propertyDetails = new Hashtable();
	Hashtable standardTypes = new Hashtable();

	public Resolver(Options options, IMessageRecipient messageRecipient)
	{
		this.options = options;
		this.messageRecipient = messageRecipient;
		
		// Keys are lowercase because every lookup lowers the name first, so "Integer" and
		// "INTEGER" both map to "System.Int32".
		standardTypes.Add("object", "System.Object");
		standardTypes.Add("boolean", "System.Boolean");
		standardTypes.Add("byte", "System.Byte");
		standardTypes.Add("char", "System.Char");
		standardTypes.Add("enum", "System.Enum");
		standardTypes.Add("short", "System.Int16");
		standardTypes.Add("integer", "System.Int32");
		standardTypes.Add("long", "System.Int64");
		standardTypes.Add("single", "System.Single");
		standardTypes.Add("double", "System.Double");
		standardTypes.Add("decimal", "System.Decimal");
		standardTypes.Add("string", "System.String");
		standardTypes.Add("date", "System.DateTime");
	}

	public void Dispose()
	{
		// Once the tables are null, Resolve and the method lookups fail with null references.
		fullNames = null;
		elementTypes = null;
		methodDetails = null;
		standardTypes = null;
		options = null;
		messageRecipient = null;
	}

	/// <summary>
	/// For a referenced assembly only public types and their public members are indexed; for the
	/// project's own assembly non-public ones are indexed as well.
	/// </summary>
	public void ReadAssembly(Assembly assembly, bool isReferencedAssembly)
	{
		foreach (Type type in assembly.GetTypes()) {
			if (type.IsPublic || !isReferencedAssembly) {
				// A nested type such as "Ns.Outer+Inner" becomes "ns.outer.inner", which matches
				// the dotted form used in source.
				string typeName = type.FullName.ToLower();
				typeName = typeName.Replace("+", ".");
				if (!elementTypes.ContainsKey(typeName)) {
					elementTypes.Add(typeName, MemberTypes.TypeInfo);
					fullNames.Add(typeName);
				}
				readMemberInfo(type, typeName, isReferencedAssembly);
			}
		}
	}

	void readMemberInfo(Type type, string typeName, bool isReferencedAssembly)
	{
		// Without DeclaredOnly, inherited public instance members are also listed under this
		// type's name.
		BindingFlags bindingFlags = BindingFlags.Public |
									BindingFlags.Static |
									BindingFlags.Instance;
		if (!isReferencedAssembly) {
			bindingFlags |= BindingFlags.NonPublic;
		}

		foreach (MethodInfo method in type.GetMethods(bindingFlags)) {
			// Skips property accessors, event add and remove methods and operator methods, so they
			// are not indexed as plain methods.
			if (!method.IsSpecialName) {
				string methodFullname = Common.CombineNames(typeName, method.Name.ToLower());
				
				if (!elementTypes.Contains(methodFullname)) {
					fullNames.Add(methodFullname);
					elementTypes.Add(methodFullname, MemberTypes.Method);
				}
				
				if (!methodDetails.ContainsKey(methodFullname)) {
					methodDetails.Add(methodFullname, new ArrayList());
				}

				// Each reflected overload adds one parameter list to the name's shared entry, in
				// the order reflection returns them.
				ArrayList parameterList = new ArrayList();

				foreach (ParameterInfo paramInfo in method.GetParameters()) {
					ParamModifiers paramModifier = ParamModifiers.In;
					string paramString = paramInfo.ParameterType.ToString();
					paramString = paramString.Replace("+", ".");
					ParamDeclExpr paramExpr = new ParamDeclExpr(
														new TypeReference(paramString), paramInfo.Name, paramModifier);

					parameterList.Add(paramExpr);
				}
				((ArrayList)methodDetails[methodFullname]).Add(parameterList);
			}
		}

		foreach (ConstructorInfo method in type.GetConstructors(bindingFlags)) {
			// Constructors are keyed as, for example, "ns.widget.#ctor". This is the name Resolve
			// reaches when a constructor declaration named "#ctor" is looked up inside Widget.
			string methodFullname = Common.CombineNames(typeName, "#ctor");
				
			if (!elementTypes.Contains(methodFullname)) {
				fullNames.Add(methodFullname);
				elementTypes.Add(methodFullname, MemberTypes.Constructor);
			}
				
			if (!methodDetails.ContainsKey(methodFullname)) {
				methodDetails.Add(methodFullname, new ArrayList());
			}

			ArrayList parameterList = new ArrayList();

			foreach (ParameterInfo paramInfo in method.GetParameters()) {
				ParamModifiers paramModifier = ParamModifiers.In;
				string paramString = paramInfo.ParameterType.ToString();
				paramString = paramString.Replace("+", ".");
				ParamDeclExpr paramExpr = new ParamDeclExpr(
														new TypeReference(paramString), paramInfo.Name, paramModifier);

				parameterList.Add(paramExpr);
			}
			((ArrayList)methodDetails[methodFullname]).Add(parameterList);
		}

		foreach (PropertyInfo property in type.GetProperties(bindingFlags)) {
			string propertyFullname = Common.CombineNames(typeName, property.Name.ToLower());
			
			if (!propertyDetails.ContainsKey(propertyFullname)) {
				propertyDetails.Add(propertyFullname, new ArrayList());
			}

			ArrayList parameterList = new ArrayList();

			// Index parameters let indexed properties be told apart the same way method overloads
			// are.
			foreach (ParameterInfo paramInfo in property.GetIndexParameters()) {
				ParamModifiers paramModifier = ParamModifiers.In;
				string paramString = paramInfo.ParameterType.ToString();
				paramString = paramString.Replace("+", ".");
				ParamDeclExpr paramExpr = new ParamDeclExpr(
														new TypeReference(paramString), paramInfo.Name, paramModifier);

				parameterList.Add(paramExpr);
			}
			((ArrayList)propertyDetails[propertyFullname]).Add(parameterList);

			if (!elementTypes.Contains(propertyFullname)) {
				fullNames.Add(propertyFullname);
				elementTypes.Add(propertyFullname, MemberTypes.Property);
			}
		}
		
		// Events and fields only get a kind; they have no details, so signatures cannot be built
		// for them.
		foreach (EventInfo eventInfo in type.GetEvents(bindingFlags)) {
			string eventFullname = Common.CombineNames(typeName, eventInfo.Name.ToLower());
				
			if (!elementTypes.Contains(eventFullname)) {
				fullNames.Add(eventFullname);
				elementTypes.Add(eventFullname, MemberTypes.Event);
			}
		}

		foreach (FieldInfo fieldInfo in type.GetFields(bindingFlags)) {
			string fieldFullname = Common.CombineNames(typeName, fieldInfo.Name.ToLower());
				
			if (!elementTypes.Contains(fieldFullname)) {
				fullNames.Add(fieldFullname);
				elementTypes.Add(fieldFullname, MemberTypes.Field);
			}
		}
	}

	public MemberTypes GetTypeForElement(string name)
	{
		// Keywords such as "string" have no entry in elementTypes, so they are checked here first.
		if (standardTypes.Contains(name.ToLower())) {
			return MemberTypes.TypeInfo;
		}
		
		// A name that no read assembly holds was resolved as a standard type or through Type.GetType: a type.
		object memberType = elementTypes[name.ToLower()];
		return memberType == null ? MemberTypes.TypeInfo : (MemberTypes)memberType;
	}
	
	public ArrayList GetMethodDetails(string name)
	{
		// Returns null for an unknown name, which GetMethodSignature turns into an exception.
		return (ArrayList)methodDetails[name.ToLower()];
	}
	
	public ArrayList GetPropertyDetails(string name)
	{
		return (ArrayList)propertyDetails[name.ToLower()];
	}
	
	bool checkMemberType(string name, MemberTypes memberType)
	{
		// MemberTypes.All accepts any kind; ExpandReferences passes it because a cref can name
		// anything.
		return GetTypeForElement(name) == memberType || memberType == MemberTypes.All;
	}
	
	/// <summary>
	/// The first scope that holds the name with an accepted kind wins. Except for the keyword and
	/// Type.GetType branches, the result keeps the caller's casing, because the index itself is
	/// lowercase.
	/// </summary>
	public string Resolve(string name, MemberTypes elementType, Location location)
	{
		if (standardTypes.Contains(name.ToLower()) && checkMemberType(name, elementType)) {
			return (string)standardTypes[name.ToLower()];
		}

		if (fullNames.Contains(name.ToLower()) && checkMemberType(name, elementType) ) {
			return name;
		}
		
		string nameInRootNamespace = Common.CombineNames(options.RootNamespace, name).ToLower();
		
		if (fullNames.Contains(nameInRootNamespace) && checkMemberType(nameInRootNamespace, elementType) ) {
			return Common.CombineNames(options.RootNamespace, name);
		}
		
		// Scope of the enclosing type, which finds its own members and nested types.
		string parent = Common.CombineNames(location.ParentNamespace, location.ParentType);
		string nameInParent = Common.CombineNames(parent, name);
		
		if (fullNames.Contains(nameInParent.ToLower()) && checkMemberType(nameInParent, elementType)) {
			return nameInParent;
		}

		if (location.ParentNamespace != null) {
			string nameInParentNamespace = Common.CombineNames(location.ParentNamespace.NameSpace, name);
			if (fullNames.Contains(nameInParentNamespace.ToLower()) && checkMemberType(nameInParentNamespace, elementType) ) {
				return nameInParentNamespace;
			}
		}

		if (location.Imports != null) {
			foreach (ImportsClause import in location.Imports) {
				string nameInImportedNamespace = Common.CombineNames(import.Namespace, name);
				if (fullNames.Contains(nameInImportedNamespace.ToLower()) && checkMemberType(nameInImportedNamespace, elementType) ) {
					return nameInImportedNamespace;
				}
			}
		}

		if (options.GlobalImports != null) {
			foreach (string importedNamespace in options.GlobalImports) {
				string nameInImportedNamespace = Common.CombineNames(importedNamespace, name);
				if (fullNames.Contains(nameInImportedNamespace.ToLower()) && checkMemberType(nameInImportedNamespace, elementType) ) {
					return nameInImportedNamespace;
				}
			}
		}
		
		if (location.AliasImports != null) {
			foreach (ImportsAliasClause import in location.AliasImports) {
				// Replaces a leading alias only where a dot or the end follows it, so with alias
				// "IO" for "System.IO", "IO.File" becomes "System.IO.File" but "IOX" is left
				// unchanged. The match is case-sensitive.
				string nameInImportedNamespace = Regex.Replace(name, "^" + Regex.Escape(import.Alias) + "(?=\\.|$)", import.Namespace);
				if (fullNames.Contains(nameInImportedNamespace.ToLower()) && checkMemberType(nameInImportedNamespace, elementType) ) {
					return nameInImportedNamespace;
				}
			}
		}
		
		// A plain suffix test on the lowered strings: with parent "MyApp.Form1", the name "Form1"
		// resolves to the enclosing type itself.
		if (fullNames.Contains(parent.ToLower()) && checkMemberType(parent, elementType) && parent.ToLower().EndsWith(name.ToLower())) {
			return parent;
		}
	
		// Type.GetType without an assembly name searches the calling assembly and mscorlib and
		// ignores elementType, so "Int32" gives "System.Int32". Names already starting with
		// "system" are skipped.
		if (!name.ToLower().StartsWith("system")) {
			Type systemType = Type.GetType("System." + name);
			if (systemType != null) {
				return systemType.ToString();
			}
		}
		
		if (messageRecipient != null) {
			messageRecipient.DisplayErrorMessage("Resolving failed: " + name);
		}
	
		// ExpandReferences compares against this exact text.
		return "RESOLVING FAILED";
	}

	public string GetMethodSignature(MethodDeclaration method, Location location)
	{
		// Constructor declarations carry the name "#ctor", which matches how readMemberInfo keys
		// constructors.
		MemberTypes memberType = method.Name.ToLower() == "#ctor" ? MemberTypes.Constructor : MemberTypes.Method;
		string methodFullname = Resolve(method.Name, memberType, location);
		
		ArrayList details = GetMethodDetails(methodFullname);
		// A failed Resolve returns "RESOLVING FAILED", which has no details entry, so it ends up
		// here as well.
		if (details == null) {
			string message = "No details for method '" + method.Name + "' found.\n";
			message       += "You have probably forgotten to specify the rootnamespace for the project.";
			throw new Exception(message);
		}
		return GetSignature(methodFullname, method.Parameters, details, location);
	}
	
	public string GetPropertySignature(PropertyDeclaration property, Location location)
	{
		string propertyFullname = Resolve(property.Name, MemberTypes.Property, location);
		ArrayList details = GetPropertyDetails(propertyFullname);
		if (details == null) {
			string message = "No details for property '" + property.Name + "' found.\n";
			message       += "You have probably forgotten to specify the rootnamespace for the project.";
			throw new Exception(message);
		}
		return GetSignature(propertyFullname, property.Parameters, details, location);
	}
	
	/// <summary>
	/// Tries each reflected overload in turn and returns the first whose parameter count and
	/// resolved types all match, for example "Ns.Type.M(System.Int32[]@,System.String)".
	/// </summary>
	string GetSignature(string fullname, ArrayList parameters, ArrayList details, Location location)
	{
		string methodSignature = String.Empty;

		foreach (ArrayList paramList in details) {
			methodSignature = fullname;
			bool foundMatch = true;

			// A null parameter list paired with a parameterless overload gives the bare name
			// without parentheses. An empty but non-null list goes on and yields "name()".
			if (parameters == null && paramList.Count == 0) {
				return methodSignature;
			}
			
			methodSignature += "(";
			
			if (parameters == null || paramList.Count != parameters.Count) {
				continue;
			}
			
			int paramIndex = 0;

			foreach (ParamDeclExpr paramVb in parameters) {
				// A VB parameter with no As clause counts as Object, and the declaration itself is
				// changed to say so.
				if (paramVb.TypeReference == null) {
					paramVb.TypeReference = new TypeReference("System.Object");
				}
				
				// A type that fails to resolve becomes the sentinel, which never equals a
				// reflected type, so this overload is rejected.
				string type = Resolve(paramVb.TypeReference.ToString(), MemberTypes.TypeInfo, location);

				if (paramList.Count <= paramIndex) {
					foundMatch = false;
					break;
				}

				ParamDeclExpr paramCs = (ParamDeclExpr)paramList[paramIndex];
				string rankSpec = paramVb.TypeReference.RankSpecifier;
				
				if (rankSpec == null) {
					rankSpec = "";
				}
				
				// VB "(,)" becomes "[,]" and ByRef adds "&", so ByRef x() As Integer is compared
				// as "system.int32[]&".
				rankSpec = rankSpec.Replace("(", "[");
				rankSpec = rankSpec.Replace(")", "]");

				if (paramVb.ParamModifiers == ParamModifiers.Ref) {
					rankSpec += "&";
				}

				if (type.ToLower() + rankSpec != paramCs.TypeReference.ToString().ToLower()) {
					foundMatch = false;
					break;
				}

				// In the output, a by-ref marker is written as "@" instead of "&".
				rankSpec = rankSpec.Replace("&", "@");
				// Uses the resolved casing, not the reflected one.
				methodSignature += type + rankSpec;

				// Commas go between parameters only, with none after the last one.
				if (parameters.Count > paramIndex + 1) {
					methodSignature += ",";
				}
				
				paramIndex++;
			}
			
			if (foundMatch) {
				methodSignature += ")";
				return methodSignature;
			}
		}

		// Reached when no overload matched, including the case where details is empty.
		if (messageRecipient != null) {
			messageRecipient.DisplayErrorMessage("No matching member found: " + fullname);
		}
		return "NO MATCHING MEMBER FOUND";
	}

	public string ExpandReferences(string comment, Location location)
	{
		string[] tags = new string[] {
			"<see cref=\"(.*?)\"\\s{0,}(/?)>",
			"<seealso cref=\"(.*?)\"\\s{0,}(/?)>",
			"<exception cref=\"(.*?)\"\\s{0,}(/?)>",
			"<permission cref=\"(.*?)\"\\s{0,}(/?)>",
			"<event cref=\"(.*?)\"\\s{0,}(/?)>",
			"<exception cref=\"(.*?)\"\\s{0,}(/?)>",
			"<permission cref=\"(.*?)\"\\s{0,}(/?)>",
		};
		
		foreach (string tag in tags) {
			Regex r = new Regex(tag, RegexOptions.IgnoreCase | RegexOptions.Multiline);
			// The element name is the text between "<" and the first space, for example "see" from
			// the see pattern.
			string newTag = tag.Substring(1, tag.IndexOf(" ") - 1);
			
			// Matches are taken from the comment as it stood before this pattern's replacements
			// began.
			foreach (Match m in r.Matches(comment)) {
				string name = m.Groups[1].Value;
				// A failed name becomes "!:" plus the original text; otherwise the kind's prefix
				// from Common.GetPrefix is put in front of the full name.
				string fullname = Resolve(name, MemberTypes.All, location);
				
				if (fullname == "RESOLVING FAILED") {
					fullname = "!:" + name;
				} else {
					fullname = Common.GetPrefix(GetTypeForElement(fullname)) + ":" + fullname;
				}

				// The name is escaped so that characters like "(" or "." in a cref match
				// literally. Group 2 keeps a self-closing slash in place.
				Regex t = new Regex("<" + newTag + " cref=\"" +
									Regex.Escape(name) + "\"\\s{0,}" +
									m.Groups[2].Value + ">", RegexOptions.IgnoreCase);

				// The "<#" marker stops later passes and repeated patterns from matching a tag
				// that has already been rewritten.
				comment = t.Replace(comment, "<#" + newTag + " cref=\"" + fullname + "\"" + m.Groups[2].Value + ">");
			}
		}
		
		// Removes the markers, and with them any "<#" that was already in the comment.
		comment = comment.Replace("<#", "<");
		return comment;
	}
}
