/*
 * Walks a parsed VB.NET syntax tree and passes the comment specials of each type, delegate, field,
 * method, constructor, property and event to the DocGenerator, together with a dotted name or a
 * name built by the resolver. The walk starts at the CompilationUnit visit, which sets the root
 * namespace and recurses. Namespace and type visits recurse further, member visits write and
 * return without descending, and most statement and expression visits do nothing. Shared fields
 * carry context down the walk: the current namespace, a stack of enclosing nodes, and the imports
 * collected so far. Each write gets a Location built from that state, so only imports visited
 * earlier in the walk are in its lists.
 */
using System;
using ICSharpCode.SharpRefactory.Parser.AST.VB;
using System.Collections;

namespace CommentExtractor
{
	/// <summary>
	/// Every Visit overload returns null, and the data argument is only passed on to
	/// AcceptChildren, so results travel through the shared fields and DocGenerator calls rather
	/// than return values.
	/// </summary>
	class CommentVisitor : IASTVisitor
	{
		private DocGenerator docGenerator;
		private Resolver resolver;
		/// <summary>
		/// Holds the CompilationUnit at the bottom and the enclosing TypeDeclarations above it,
		/// with the innermost type on top.
		/// </summary>
		private Stack types = new Stack();
		/// <summary>
		/// Both import lists only grow during the walk, so a Location built later sees every using
		/// declaration visited before it.
		/// </summary>
		private ArrayList imports = new ArrayList();
		private ArrayList aliasImports = new ArrayList();
		/// <summary>
		/// Null when there is no root namespace and the walk is outside any namespace block.
		/// </summary>
		private NamespaceDeclaration currentNamespace = null;
		/// <summary>
		/// An empty string means no root namespace, and getRootnamespace then yields null.
		/// </summary>
		private string rootnamespace;

		/// <summary>
		/// Joins the namespace, the enclosing types and the name, e.g. namespace "App.Data", stack
		/// [unit, Outer, Inner], name "Foo" gives "App.Data.Outer.Inner.Foo".
		/// </summary>
		private string getFullyQualifiedName(string name)
		{
			string typeName = getParentType();
            typeName = Common.CombineNames(currentNamespace, typeName);
			typeName = Common.CombineNames(typeName, name);
			return typeName;
		}
		private string getParentType()
		{
			string typeName = "";
            // Stack.ToArray lists the top item first, so the array is reversed to join names from
            // the outermost type inward; the CompilationUnit fails the TypeDeclaration test and
            // adds nothing.
            object[] typeClone = types.ToArray();
            Array.Reverse(typeClone);
            foreach (INode node in typeClone)
            {
                if (node is TypeDeclaration)
                {
                    typeName = Common.CombineNames(typeName, ((TypeDeclaration)node).Name);
                }
            }
			return typeName;
		}
		/// <summary>
		/// Builds a fresh NamespaceDeclaration on each call, so changes made to a namespace node
		/// are never seen by later root-namespace lookups.
		/// </summary>
		private NamespaceDeclaration getRootnamespace()
		{
			if (rootnamespace == "") {
				return null;
			}
			return new NamespaceDeclaration(this.rootnamespace, null);
		}
		/// <summary>
		/// Captures the import lists, the dotted parent-type path and the current namespace, which
		/// the resolver and DocGenerator use to interpret names at this point.
		/// </summary>
		private Location getLocation()
		{
			return new Location(imports, aliasImports, getParentType(), currentNamespace);
		}

		#region constructors
		public CommentVisitor(DocGenerator docGenerator, Resolver resolver, string rootnamespace)
		{
			this.docGenerator = docGenerator;
			this.resolver = resolver;
            this.rootnamespace = rootnamespace;
		}
		#endregion

		#region VisualBasic.NET AST Visitor methods
		public object Visit(INode node, object data)
        {
            return null;
        }
		public object Visit(DeclareDeclaration declareDeclaration, object data)
		{
			return null;
		}
		public object Visit(CompilationUnit compilationUnit, object data)
		{
			// Set before the children are visited, so top-level types outside any namespace block
			// are still qualified with the root namespace.
			currentNamespace = getRootnamespace();
            types.Push(compilationUnit);
			compilationUnit.AcceptChildren(this, data);
			return null;
		}
		public object Visit(NamespaceDeclaration namespaceDeclaration, object data)
		{
			// The node's NameSpace is overwritten in place, e.g. with root "App", "Data" becomes
			// "App.Data" while "Global.Data" becomes "Data", since 7 is the length of "Global.".
			currentNamespace = namespaceDeclaration;
            // A Global. namespace stands outside the root namespace.
            currentNamespace.NameSpace = currentNamespace.NameSpace.StartsWith("Global.") ? currentNamespace.NameSpace.Substring(7) : Common.CombineNames(rootnamespace, currentNamespace.NameSpace);
			namespaceDeclaration.AcceptChildren(this, data);
			// Resets to the root namespace instead of an outer namespace, so declarations after
			// this block are qualified by the root alone.
			currentNamespace = getRootnamespace();
			return null;
		}
		public object Visit(UsingDeclaration usingDeclaration, object data)
		{
			imports.Add(usingDeclaration);
			return null;
		}
		public object Visit(UsingAliasDeclaration usingAliasDeclaration, object data)
		{
			aliasImports.Add(usingAliasDeclaration);
			return null;
		}
		public object Visit(AttributeSection attributeSection, object data)
		{
			return null;
		}
		public object Visit(TypeDeclaration typeDeclaration, object data)
		{
			// The name is built before the push so the type does not appear as its own parent.
			string typeName = getFullyQualifiedName(typeDeclaration.Name);
			// Pushed before getLocation and the child visits, so the Location written here and
			// every member name inside carry this type in their parent path.
			types.Push(typeDeclaration);
			// write comments
			docGenerator.writeComments(typeDeclaration.Specials, typeName, getLocation(), System.Reflection.MemberTypes.TypeInfo);
			// process children
			typeDeclaration.AcceptChildren(this, data);
			// remove self from stack
			types.Pop();
			return null;
		}
		/// <summary>
		/// Delegates are written with the type prefix and are not descended into.
		/// </summary>
		public object Visit(DelegateDeclaration delegateDeclaration, object data)
		{
			// write comments
			docGenerator.writeComments(delegateDeclaration.Specials, getFullyQualifiedName(delegateDeclaration.Name), getLocation(), System.Reflection.MemberTypes.TypeInfo);
			return null;
		}
		public object Visit(Field field, object data)
		{
			docGenerator.writeComments(field.Specials, getFullyQualifiedName(field.Name), getLocation(), System.Reflection.MemberTypes.Field);
			return null;
		}
		public object Visit(FieldDeclaration fieldDeclaration, object data)
		{
			// Every field in one declaration gets the declaration's Specials, so a single comment
			// block above a declaration that lists two fields is written once for each name.
			foreach (Field field in fieldDeclaration.Fields) {
				docGenerator.writeComments(fieldDeclaration.Specials, getFullyQualifiedName(field.Name), getLocation(), System.Reflection.MemberTypes.Field);
			}
			return null;
		}
		public object Visit(MethodDeclaration methodDeclaration, object data)
		{
			// The same Location goes to the resolver and to writeComments, so the signature and
			// the written entry agree on imports and scope.
			Location location = getLocation();
			string signature = resolver.GetMethodSignature(methodDeclaration, location);

			docGenerator.writeComments(methodDeclaration.Specials, signature, location, System.Reflection.MemberTypes.Method);
			return null;
		}
		public object Visit(PropertyDeclaration propertyDeclaration, object data)
		{
			Location location = getLocation();
			string signature = resolver.GetPropertySignature(propertyDeclaration, location);

			docGenerator.writeComments(propertyDeclaration.Specials, signature, location, System.Reflection.MemberTypes.Property);
			return null;
		}
		public object Visit(PropertyGetRegion propertyGetRegion, object data)
		{
			return null;
		}
		public object Visit(PropertySetRegion PropertySetRegion, object data)
		{
			return null;
		}
		/// <summary>
		/// Events are keyed by EventName through the same dotted qualification used for fields.
		/// </summary>
		public object Visit(EventDeclaration eventDeclaration, object data)
		{
			docGenerator.writeComments(eventDeclaration.Specials, getFullyQualifiedName(eventDeclaration.EventName), getLocation(), System.Reflection.MemberTypes.Event);
			return null;
		}
		public object Visit(ConstructorDeclaration constructorDeclaration, object data)
		{
            Location location = getLocation();
            // Wraps the constructor as a method named "#ctor" with a null return type so the
            // resolver can build its signature the same way as for a method, and the entry is
            // written as a method.
            MethodDeclaration methodDeclaration = new MethodDeclaration("#ctor", constructorDeclaration.Modifier, null, constructorDeclaration.Parameters, constructorDeclaration.Attributes);
			string signature = resolver.GetMethodSignature(methodDeclaration, location);

			docGenerator.writeComments(constructorDeclaration.Specials, signature, location, System.Reflection.MemberTypes.Method);
			return null; // no recursive method. (it is empty)
		}
		public object Visit(BlockStatement blockStatement, object data)
		{
			// Block statements pass the walk on to their children, which all reach visits that do
			// nothing.
			blockStatement.AcceptChildren(this, data);
			return null;
		}
		/// <summary>
		/// This and the following statement and expression visits write nothing and do not descend,
		/// so no comments are collected from inside method bodies.
		/// </summary>
		public object Visit(StatementExpression statementExpression, object data)
		{
			return null;
		}
		public object Visit(VariableDeclaration variableDeclaration, object data)
		{
			return null;
		}
		public object Visit(EmptyStatement emptyStatement, object data)
		{
			return null;
		}
		public object Visit(ReturnStatement returnStatement, object data)
		{
			return null;
		}
		public object Visit(IfStatement ifStatement, object data)
		{
			return null;
		}
		public object Visit(IfElseStatement ifElseStatement, object data)
		{
			return null;
		}
		public object Visit(WhileStatement whileStatement, object data)
		{
			return null;
		}
		public object Visit(DoWhileStatement doWhileStatement, object data)
		{
			return null;
		}
		public object Visit(ForStatement forStatement, object data)
		{
			return null;
		}
		public object Visit(LabelStatement labelStatement, object data)
		{
			return null;
		}
		public object Visit(GotoStatement gotoStatement, object data)
		{
			return null;
		}
		public object Visit(SelectStatement switchStatement, object data)
		{
			return null;
		}
		public object Visit(ExitStatement exitStatement, object data)
		{
			return null;
		}
        public object Visit(ResumeStatement resumeStatement, object data)
        {
            return null;
        }
        public object Visit(ForeachStatement foreachStatement, object data)
        {
            return null;
        }
		public object Visit(LockStatement lockStatement, object data)
		{
			return null;
		}
		public object Visit(UsingStatement usingStatement, object data)
		{
			return null;
		}
		public object Visit(TryCatchStatement tryCatchStatement, object data)
		{
			return null;
		}
		public object Visit(ThrowStatement throwStatement, object data)
		{
			return null;
		}
		public object Visit(FixedStatement fixedStatement, object data)
		{
			return null;
		}
		public object Visit(PrimitiveExpression expression, object data)
		{
			return null;
		}
		public object Visit(BinaryOperatorExpression expression, object data)
		{
			return null;
		}
		public object Visit(ParenthesizedExpression expression, object data)
		{
			return null;
		}
        public object Visit(MethodInvokeExpression methodInvokeExpression, object data)
        {
            return null;
        }
        public object Visit(OnErrorStatement onErrorStatement, object data)
        {
            return null;
        }
        public object Visit(IdentifierExpression expression, object data)
        {
            return null;
        }
        public object Visit(TypeReferenceExpression typeReferenceExpression, object data)
        {
			return null;
        }
        public object Visit(UnaryOperatorExpression unaryOperatorExpression, object data)
        {
            return null;
        }
        public object Visit(AssignmentExpression assignmentExpression, object data)
        {
            return null;
        }
        public object Visit(SizeOfExpression sizeOfExpression, object data)
        {
            return null;
        }
        public object Visit(TypeOfExpression typeOfExpression, object data)
        {
            return null;
        }
        public object Visit(CheckedExpression checkedExpression, object data)
        {
            return null;
        }
        public object Visit(UncheckedExpression uncheckedExpression, object data)
        {
            return null;
        }
        public object Visit(PointerReferenceExpression pointerReferenceExpression, object data)
        {
            return null;
        }
        public object Visit(CastExpression castExpression, object data)
        {
            return null;
        }
        public object Visit(ArrayCreationExpression arrayCreationExpression, object data)
        {
            return null;
        }
        public object Visit(StackAllocExpression stackAllocExpression, object data)
        {
            return null;
        }
        public object Visit(ComposedCast composedCast, object data)
        {
            return null;
        }
        public object Visit(IndexerExpression indexerExpression, object data)
        {
            return null;
        }
		public object Visit(ThisReferenceExpression thisReferenceExpression, object data)
		{
			return null;
		}
		public object Visit(BaseReferenceExpression baseReferenceExpression, object data)
		{
			return null;
		}
		public object Visit(ObjectCreateExpression objectCreateExpression, object data) 
		{
			return null;
		}
		public object Visit(ParameterDeclarationExpression parameterDeclarationExpression, object data)
		{
			return null;
		}
		public object Visit(FieldReferenceExpression fieldReferenceExpression, object data)
		{
			return null;
		}
        #endregion
	}
}
