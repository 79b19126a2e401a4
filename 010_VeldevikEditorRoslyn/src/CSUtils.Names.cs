using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using Microsoft.CodeAnalysis.CSharp.Syntax;

namespace Veldevik.Editor.Roslyn
{
    public partial class CSUtils
    {
        /// <summary>
        /// Gets the name of a declaration node.
        /// </summary>
        /// <param name="snode"> the SyntaxNode
        /// </param>
        /// <returns> the declared name, or an empty string for kinds that have none
        /// </returns>
        public static string GetNodeName(SyntaxNode snode)
        {
            // snode must not be null. Namespaces and kinds not listed here give an empty string,
            // which callers use to skip a level in dotted paths.
            switch (snode.Kind())
            {
                case SyntaxKind.Parameter:
                    return ((ParameterSyntax)snode).Identifier.Text;

                case SyntaxKind.ClassDeclaration:
                case SyntaxKind.StructDeclaration:
                case SyntaxKind.InterfaceDeclaration:
                case SyntaxKind.RecordDeclaration:
                case SyntaxKind.RecordStructDeclaration:
                    return ((TypeDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.EnumDeclaration:
                    return ((EnumDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.DelegateDeclaration:
                    return ((DelegateDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.ConstructorDeclaration:
                    return ((ConstructorDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.DestructorDeclaration:
                    return "~" + ((DestructorDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.MethodDeclaration:
                    return ((MethodDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.PropertyDeclaration:
                    return ((PropertyDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.IndexerDeclaration:
                    return ((IndexerDeclarationSyntax)snode).ThisKeyword.Text;

                case SyntaxKind.EventDeclaration:
                    return ((EventDeclarationSyntax)snode).Identifier.Text;

                case SyntaxKind.OperatorDeclaration:
                    return "operator " + ((OperatorDeclarationSyntax)snode).OperatorToken.Text;

                case SyntaxKind.FieldDeclaration:
                case SyntaxKind.EventFieldDeclaration:
                    // The names of one declaration are joined with ", ": "int a, b" gives "a, b".
                    string s = string.Empty;
                    foreach (var v in ((BaseFieldDeclarationSyntax)snode).Declaration.Variables)
                    {
                        s = s != string.Empty ? string.Format("{0}, {1}", s, v.Identifier.Text) : v.Identifier.Text;
                    }

                    return s;
            }

            return string.Empty;
        }
    }
}
