// Stand-in for the Visual Basic AST of ICSharpCode.SharpRefactory, with only what part 002's CommentVisitor,
// Common and Resolver use. VBParser builds these nodes; Specials holds a declaration's ''' comment lines.
// The statement and expression types are empty: nothing builds them.
using System.Collections;

namespace ICSharpCode.SharpRefactory.Parser.AST.VB
{
    public interface INode
    {
        object AcceptVisitor(IASTVisitor visitor, object data);
    }

    public interface IASTVisitor
    {
        object Visit(INode node, object data);
        object Visit(CompilationUnit compilationUnit, object data);
        object Visit(NamespaceDeclaration namespaceDeclaration, object data);
        object Visit(UsingDeclaration usingDeclaration, object data);
        object Visit(UsingAliasDeclaration usingAliasDeclaration, object data);
        object Visit(TypeDeclaration typeDeclaration, object data);
        object Visit(DelegateDeclaration delegateDeclaration, object data);
        object Visit(FieldDeclaration fieldDeclaration, object data);
        object Visit(MethodDeclaration methodDeclaration, object data);
        object Visit(ConstructorDeclaration constructorDeclaration, object data);
        object Visit(PropertyDeclaration propertyDeclaration, object data);
        object Visit(EventDeclaration eventDeclaration, object data);
        object Visit(DeclareDeclaration declareDeclaration, object data);
    }

    public abstract class AbstractNode : INode
    {
        public ArrayList Children = new ArrayList();
        /// <summary>The lines of the ''' comment above the declaration, without the '''.</summary>
        public ArrayList Specials = new ArrayList();

        public virtual object AcceptVisitor(IASTVisitor visitor, object data)
        {
            return visitor.Visit(this, data);
        }

        public object AcceptChildren(IASTVisitor visitor, object data)
        {
            foreach (INode child in Children) {
                child.AcceptVisitor(visitor, data);
            }
            return data;
        }
    }

    public class CompilationUnit : AbstractNode
    {
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class NamespaceDeclaration : AbstractNode
    {
        public string NameSpace;
        /// <summary>
        /// The parent argument is ignored, and no node in this stub has a parent link, unlike the
        /// library's nodes, which keep their parent.
        /// </summary>
        public NamespaceDeclaration(string nameSpace, INode parent) { NameSpace = nameSpace; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class UsingDeclaration : AbstractNode
    {
        public string Namespace;
        public UsingDeclaration(string nameSpace) { Namespace = nameSpace; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class UsingAliasDeclaration : AbstractNode
    {
        public string Alias;
        public string Namespace;
        public UsingAliasDeclaration(string alias, string nameSpace) { Alias = alias; Namespace = nameSpace; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class TypeDeclaration : AbstractNode
    {
        public string Name;
        /// <summary>
        /// Only the name is kept, so this stub cannot tell a class from a module, structure,
        /// interface or enum, while the library's TypeDeclaration records the kind of type along
        /// with its modifiers and base types.
        /// </summary>
        public TypeDeclaration(string name) { Name = name; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class DelegateDeclaration : AbstractNode
    {
        public string Name;
        public DelegateDeclaration(string name) { Name = name; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class Field : AbstractNode
    {
        public string Name;
        public Field(string name) { Name = name; }
    }

    public class FieldDeclaration : AbstractNode
    {
        public ArrayList Fields = new ArrayList();
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class MethodDeclaration : AbstractNode
    {
        public string Name;
        /// <summary>The ParameterDeclarationExpression items, or null without parameters.</summary>
        public ArrayList Parameters;
        /// <summary>
        /// Only the name and the parameters are kept here; modifier, typeReference and attributes
        /// are dropped, whereas the library's MethodDeclaration stores all of them.
        /// </summary>
        public MethodDeclaration(string name, int modifier, TypeReference typeReference, ArrayList parameters, ArrayList attributes)
        {
            Name = name;
            Parameters = parameters;
        }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class ConstructorDeclaration : AbstractNode
    {
        public int Modifier;
        public ArrayList Parameters;
        public ArrayList Attributes;
        public ConstructorDeclaration(ArrayList parameters) { Parameters = parameters; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class PropertyDeclaration : AbstractNode
    {
        public string Name;
        public ArrayList Parameters;
        public PropertyDeclaration(string name, ArrayList parameters) { Name = name; Parameters = parameters; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class EventDeclaration : AbstractNode
    {
        public string EventName;
        public EventDeclaration(string eventName) { EventName = eventName; }
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class DeclareDeclaration : AbstractNode
    {
        public override object AcceptVisitor(IASTVisitor visitor, object data) { return visitor.Visit(this, data); }
    }

    public class TypeReference
    {
        private readonly string type;
        /// <summary>The array parentheses of the type, such as "()" or "(,)".</summary>
        public string RankSpecifier;
        public TypeReference(string type) { this.type = type; }
        public override string ToString() { return type; }
    }

    public class ParameterDeclarationExpression
    {
        public TypeReference TypeReference;
        public string ParameterName;
        public ICSharpCode.SharpRefactory.Parser.VB.ParamModifiers ParamModifiers;
        public ParameterDeclarationExpression(TypeReference typeReference, string parameterName, ICSharpCode.SharpRefactory.Parser.VB.ParamModifiers paramModifiers)
        {
            TypeReference = typeReference;
            ParameterName = parameterName;
            ParamModifiers = paramModifiers;
        }
    }

    public class BlockStatement : AbstractNode { }
    public class AttributeSection { }
    public class PropertyGetRegion { }
    public class PropertySetRegion { }
    public class StatementExpression { }
    public class VariableDeclaration { }
    public class EmptyStatement { }
    public class ReturnStatement { }
    public class IfStatement { }
    public class IfElseStatement { }
    public class WhileStatement { }
    public class DoWhileStatement { }
    public class ForStatement { }
    public class LabelStatement { }
    public class GotoStatement { }
    public class SelectStatement { }
    public class ExitStatement { }
    public class ResumeStatement { }
    public class ForeachStatement { }
    public class LockStatement { }
    public class UsingStatement { }
    public class TryCatchStatement { }
    public class ThrowStatement { }
    public class FixedStatement { }
    public class OnErrorStatement { }
    public class PrimitiveExpression { }
    public class BinaryOperatorExpression { }
    public class ParenthesizedExpression { }
    public class MethodInvokeExpression { }
    public class IdentifierExpression { }
    public class TypeReferenceExpression { }
    public class UnaryOperatorExpression { }
    public class AssignmentExpression { }
    public class SizeOfExpression { }
    public class TypeOfExpression { }
    public class CheckedExpression { }
    public class UncheckedExpression { }
    public class PointerReferenceExpression { }
    public class CastExpression { }
    public class ArrayCreationExpression { }
    public class StackAllocExpression { }
    public class ComposedCast { }
    public class IndexerExpression { }
    public class ThisReferenceExpression { }
    public class BaseReferenceExpression { }
    public class ObjectCreateExpression { }
    public class FieldReferenceExpression { }
}
