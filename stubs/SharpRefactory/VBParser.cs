// Stand-in for the Visual Basic parser of ICSharpCode.SharpRefactory: it hands the parsing on to Roslyn's
// Visual Basic parser and builds the declaration nodes of Ast.cs, each with its ''' comment lines in Specials.
using System;
using System.Collections;
using System.IO;
using ICSharpCode.SharpRefactory.Parser.AST.VB;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;
using Microsoft.CodeAnalysis.VisualBasic.Syntax;

namespace ICSharpCode.SharpRefactory.Parser.VB
{
    public enum ParamModifiers { In, Ref }

    public static class VBParser
    {
        /// <summary>
        /// This stub takes whatever tree Roslyn recovers from a file with syntax errors and never
        /// reports those errors, unlike the library's parser, which collects them.
        /// </summary>
        public static CompilationUnit ParseFile(string fileName)
        {
            CompilationUnitSyntax root = (CompilationUnitSyntax)VisualBasicSyntaxTree.ParseText(File.ReadAllText(fileName)).GetRoot();
            CompilationUnit unit = new CompilationUnit();
            foreach (ImportsStatementSyntax imports in root.Imports) {
                foreach (ImportsClauseSyntax clause in imports.ImportsClauses) {
                    SimpleImportsClauseSyntax simple = clause as SimpleImportsClauseSyntax;
                    if (simple != null && simple.Alias == null) {
                        unit.Children.Add(new UsingDeclaration(simple.Name.ToString()));
                    } else if (simple != null) {
                        unit.Children.Add(new UsingAliasDeclaration(simple.Alias.Identifier.ValueText, simple.Name.ToString()));
                    }
                }
            }
            AddMembers(unit, root.Members, "");
            return unit;
        }

        static void AddMembers(AbstractNode parent, SyntaxList<StatementSyntax> members, string nameSpace)
        {
            foreach (StatementSyntax member in members) {
                AbstractNode node = Build(member, nameSpace);
                if (node == null) continue;
                foreach (SyntaxTrivia trivia in member.GetLeadingTrivia()) {
                    if (trivia.IsKind(SyntaxKind.DocumentationCommentTrivia)) {
                        foreach (string line in trivia.ToFullString().Split('\n')) {
                            string text = line.TrimStart();
                            if (text.StartsWith("'''")) node.Specials.Add(text.Substring(3).TrimEnd('\r'));
                        }
                    }
                }
                parent.Children.Add(node);
            }
        }

        static AbstractNode Build(StatementSyntax member, string nameSpace)
        {
            switch (member) {
                case NamespaceBlockSyntax block:
                    string name = block.NamespaceStatement.Name.ToString();
                    name = nameSpace == "" ? name : nameSpace + "." + name;
                    NamespaceDeclaration namespaceDeclaration = new NamespaceDeclaration(name, null);
                    AddMembers(namespaceDeclaration, block.Members, name);
                    return namespaceDeclaration;
                case TypeBlockSyntax block:
                    TypeDeclaration type = new TypeDeclaration(block.BlockStatement.Identifier.ValueText);
                    AddMembers(type, block.Members, nameSpace);
                    return type;
                case EnumBlockSyntax block:
                    TypeDeclaration enumType = new TypeDeclaration(block.EnumStatement.Identifier.ValueText);
                    AddMembers(enumType, block.Members, nameSpace);
                    return enumType;
                case EnumMemberDeclarationSyntax enumMember:
                    FieldDeclaration enumField = new FieldDeclaration();
                    enumField.Fields.Add(new Field(enumMember.Identifier.ValueText));
                    return enumField;
                case FieldDeclarationSyntax fields:
                    FieldDeclaration fieldDeclaration = new FieldDeclaration();
                    foreach (VariableDeclaratorSyntax declarator in fields.Declarators) {
                        foreach (ModifiedIdentifierSyntax identifier in declarator.Names) {
                            fieldDeclaration.Fields.Add(new Field(identifier.Identifier.ValueText));
                        }
                    }
                    return fieldDeclaration;
                case DelegateStatementSyntax statement:
                    return new DelegateDeclaration(statement.Identifier.ValueText);
                case MethodBlockSyntax block:
                    return Build(block.SubOrFunctionStatement, nameSpace);
                case MethodStatementSyntax statement:
                    return new MethodDeclaration(statement.Identifier.ValueText, 0, null, Parameters(statement.ParameterList), null);
                case ConstructorBlockSyntax block:
                    return new ConstructorDeclaration(Parameters(block.SubNewStatement.ParameterList));
                case PropertyBlockSyntax block:
                    return Build(block.PropertyStatement, nameSpace);
                case PropertyStatementSyntax statement:
                    return new PropertyDeclaration(statement.Identifier.ValueText, Parameters(statement.ParameterList));
                case EventBlockSyntax block:
                    return Build(block.EventStatement, nameSpace);
                case EventStatementSyntax statement:
                    return new EventDeclaration(statement.Identifier.ValueText);
                case DeclareStatementSyntax statement:
                    return new DeclareDeclaration();
                // Members of any other kind, such as operators, are left out of the tree. No
                // method or property body becomes statement nodes here, unlike in the library's
                // parser.
                default:
                    return null;
            }
        }

        /// <summary>ParameterDeclarationExpression items, or null when there are none.</summary>
        static ArrayList Parameters(ParameterListSyntax parameterList)
        {
            if (parameterList == null || parameterList.Parameters.Count == 0) return null;
            ArrayList parameters = new ArrayList();
            foreach (ParameterSyntax parameter in parameterList.Parameters) {
                TypeReference typeReference = null;
                string rank = parameter.Identifier.ArrayRankSpecifiers.ToString();
                TypeSyntax type = parameter.AsClause == null ? null : parameter.AsClause.Type;
                ArrayTypeSyntax arrayType = type as ArrayTypeSyntax;
                if (arrayType != null) {
                    type = arrayType.ElementType;
                    rank += arrayType.RankSpecifiers.ToString();
                }
                if (type != null) {
                    typeReference = new TypeReference(type.ToString().Replace("[", "").Replace("]", ""));
                    typeReference.RankSpecifier = rank.Replace(" ", "");
                }
                ParamModifiers modifier = parameter.Modifiers.Any(SyntaxKind.ByRefKeyword) ? ParamModifiers.Ref : ParamModifiers.In;
                parameters.Add(new ParameterDeclarationExpression(typeReference, parameter.Identifier.Identifier.ValueText, modifier));
            }
            return parameters;
        }
    }
}
