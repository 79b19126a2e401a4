using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.CSharp;
using System.Collections.Generic;
using System.Linq;
using Microsoft.CodeAnalysis.CSharp.Syntax;

namespace Veldevik.Editor.Roslyn
{
    /// <summary>
    /// Provides utility methods for working with C# syntax nodes, including formatting, validation, and image mapping.
    /// </summary>
    public partial class CSUtils
    {
        /// <summary>
        /// Indicates whether to use access modifier images for C# symbols.
        /// </summary>
        public static bool UseAccessModifierImages = true;

        /// <summary>
        /// Indexes into the caller's ImageList. The access-aware offsets assume the plain images
        /// for class to struct (3 to 12) are followed by copies at ImageDelta steps.
        /// </summary>
        public static int NameSpaceImage = 2;
        public static int DotImage = 0;
        public static int EnumFieldImage = 1;
        public static int ClassImage = 3;
        public static int ConstImage = 4;
        public static int DelegateImage = 5;
        public static int EnumImage = 6;
        public static int EventImage = 7;
        public static int FieldImage = 8;
        public static int InterfaceImage = 9;
        public static int MethodImage = 10;
        public static int PropImage = 11;
        public static int StructImage = 12;
        public static int CSharpImage = 44;
        /// <summary>
        /// Offset used when a member has no access keyword.
        /// </summary>
        public static int ImagePublicDelta = 30;
        public static int ImageDelta = 10;

        /// <summary>
        /// Returns a formatted representation of a syntax node for display purposes.
        /// </summary>
        /// <param name="node">The syntax node to format.</param>
        /// <returns>A string representing the node and its context.</returns>
        public static string GetFormattedText(SyntaxNode? node)
        {
            var result = string.Empty;
            if (node is not null)
            {
                if (node.IsKind(SyntaxKind.ClassDeclaration) ||
                    node.IsKind(SyntaxKind.StructDeclaration) ||
                    node.IsKind(SyntaxKind.InterfaceDeclaration) ||
                    node.IsKind(SyntaxKind.PropertyDeclaration) ||
                    node.IsKind(SyntaxKind.EventDeclaration) ||
                    node.IsKind(SyntaxKind.EventFieldDeclaration))
                {
                    // Types, properties and events are shown with their parent chain, for example
                    // Outer.Inner.Prop. Ancestors whose GetNodeName is empty are skipped.
                    result = GetNodeName(node);
                    var parent = node.Parent;
                    while (parent is not null)
                    {
                        var parentName = GetNodeName(parent);
                        result = parentName != string.Empty ? string.Format("{0}.{1}", parentName, result) : result;
                        parent = parent.Parent;
                    }
                }
                else
                {
                    string nodeName = GetNodeName(node);
                    // Methods, constructors and destructors get their parameter list added, for
                    // example Run(int count). Other kinds show their name alone.
                    result = IsParamNode(node.Kind()) ? GetParamText(node) : string.Empty;
                    result = result != string.Empty ? string.Format("{0}{1}", nodeName, result) : nodeName;
                }
            }

            return result;
        }

        /// <summary>
        /// Recursively gets the list of nodes in the specified list of types from node.
        /// </summary>
        /// <param name="list">Output list.</param>
        /// <param name="root">The parent node.</param>
        /// <param name="types">The types to want to be in the output list.</param>
        public static void GetNodeList(IList<SyntaxNode> list, SyntaxNode? root, SyntaxKind[] types)
        {
            // Same pre-order walk as in CodeUtils: a matching node is added once, and its children
            // are still searched.
            if (root is not null)
            {
                foreach (var type in types)
                {
                    if (root.IsKind(type))
                    {
                        list.Add(root);
                        break;
                    }
                }

                foreach (var child in root.ChildNodes())
                    GetNodeList(list, child, types);
            }
        }

        /// <summary>
        /// Returns the class node for the specified node.
        /// </summary>
        /// <param name="node">The syntax node.</param>
        /// <returns>The class node for the specified node.</returns>
        public static SyntaxNode? GetClassNode(SyntaxNode? node)
        {
            while (node is not null)
            {
                SyntaxKind nodeType = node.Kind();
                // Interfaces and records are not stopped at, so the walk goes on to an outer class
                // or returns null.
                if (nodeType == SyntaxKind.ClassDeclaration || nodeType == SyntaxKind.StructDeclaration)
                    return node;
                node = node.Parent;
            }

            return null;
        }

        /// <summary>
        /// Determines whether the specified syntax node is valid and gets the image index.
        /// </summary>
        /// <param name="node">The syntax node.</param>
        /// <param name="index">The image index.</param>
        public static bool IsValidNode(SyntaxNode node, out int index)
        {
            var result = IsValidNode(node.Kind(), out index);
            // Only the class through struct icons (3 to 12) get an access offset. Namespace, dot
            // and compilation unit icons keep their index. For example, a private method gets 10 +
            // 10 = 20 and a public one 10 + 30 = 40.
            if (UseAccessModifierImages && index > NameSpaceImage && index <= StructImage)
                index += GetImageDelta(node);
            return result;
        }

        /// <summary>
        /// Gets the method parameters from the specified syntax node.
        /// </summary>
        /// <param name="node">The syntax node.</param>
        /// <param name="paramTypes">The output list of parameter types.</param>
        /// <param name="paramNames">The output list of parameter names.</param>
        public static void ProcessMethodParams(SyntaxNode? node, IList<string> paramTypes, IList<string> paramNames)
        {
            while (node is not null)
            {
                var nodeType = node.Kind();
                // Finds the nearest enclosing method, constructor or destructor. Only its first
                // parameter list is read, and a caret outside any of them adds nothing.
                if (nodeType == SyntaxKind.MethodDeclaration ||
                    nodeType == SyntaxKind.ConstructorDeclaration ||
                    nodeType == SyntaxKind.DestructorDeclaration)
                {
                    foreach (var child in node.ChildNodes())
                    {
                        if (child.IsKind(SyntaxKind.ParameterList))
                        {
                            foreach (var childParam in child.ChildNodes())
                            {
                                var param = childParam as ParameterSyntax;
                                if (param != null)
                                {
                                    paramNames.Add(param.Identifier.Text);
                                    paramTypes.Add(param.Type!.ToString());
                                }
                            }

                            break;
                        }
                    }

                    return;
                }

                node = node.Parent;
            }
        }

        /// <summary>
        /// Gets the method name from the specified syntax node.
        /// </summary>
        /// <param name="node">The syntax node.</param>
        /// <returns>The method name from the specified syntax node.</returns>
        public static string GetMethodName(SyntaxNode? node)
        {
            while (node is not null)
            {
                var nodeType = node.Kind();
                if (nodeType == SyntaxKind.MethodDeclaration ||
                    nodeType == SyntaxKind.ConstructorDeclaration ||
                    nodeType == SyntaxKind.DestructorDeclaration)
                {
                    // The result reads ClassName.MemberName. The class part is empty when no
                    // enclosing class or struct exists.
                    return string.Format("{0}.{1}", ClassNodeName(node), GetNodeName(node));
                }

                node = node.Parent;
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the class name from the specified syntax node.
        /// </summary>
        /// <param name="snode">The syntax node.</param>
        /// <returns>The class name from the specified syntax node.</returns>
        private static string ClassNodeName(SyntaxNode? snode)
        {
            if (snode != null)
            {
                switch (snode.Kind())
                {
                    case SyntaxKind.ClassDeclaration:
                        var classNode = snode as ClassDeclarationSyntax;
                        if (classNode != null)
                            return classNode.Identifier.Text;
                        return string.Empty;
                    case SyntaxKind.StructDeclaration:
                        var structNode = snode as StructDeclarationSyntax;
                        if (structNode != null)
                            return structNode.Identifier.Text;
                        return string.Empty;
                    default:
                        // Climbs until a class or struct is found, so a method in an interface
                        // takes the name of an outer class, if there is one.
                        return ClassNodeName(snode.Parent);
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Method sets the index of the image to be displayed in the navigation combobox.
        /// </summary>
        /// <param name="nodeType">The type of the syntax node.</param>
        /// <param name="index">Index of image in the image list.</param>
        /// <returns>True if the node type is supported; otherwise, false.</returns>
        private static bool IsValidNode(SyntaxKind nodeType, out int index)
        {
            var result = false;

            switch (nodeType)
            {
                case SyntaxKind.ClassDeclaration:
                    result = true;
                    index = ClassImage;
                    break;
                case SyntaxKind.ConstructorDeclaration:
                    result = true;
                    index = MethodImage;
                    break;
                case SyntaxKind.DelegateDeclaration:
                    result = true;
                    index = DelegateImage;
                    break;
                case SyntaxKind.DestructorDeclaration:
                    result = true;
                    index = MethodImage;
                    break;
                case SyntaxKind.EnumDeclaration:
                    result = true;
                    index = EnumImage;
                    break;
                case SyntaxKind.EventDeclaration:
                case SyntaxKind.EventFieldDeclaration:
                    result = true;
                    index = EventImage;
                    break;
                case SyntaxKind.FieldDeclaration:
                    result = true;
                    index = FieldImage;
                    break;
                case SyntaxKind.IndexerDeclaration:
                    result = true;
                    index = PropImage;
                    break;
                case SyntaxKind.InterfaceDeclaration:
                    result = true;
                    index = InterfaceImage;
                    break;
                case SyntaxKind.MethodDeclaration:
                    result = true;
                    index = MethodImage;
                    break;
                case SyntaxKind.NamespaceDeclaration:
                    result = true;
                    index = NameSpaceImage;
                    break;
                case SyntaxKind.PropertyDeclaration:
                    result = true;
                    index = PropImage;
                    break;
                case SyntaxKind.StructDeclaration:
                    result = true;
                    index = StructImage;
                    break;
                case SyntaxKind.CompilationUnit:
                    result = true;
                    index = CSharpImage;
                    break;
                case SyntaxKind.UsingDirective:
                    result = true;
                    index = NameSpaceImage;
                    break;
                default:
                    result = false;
                    index = -1;
                    break;
            }

            return result;
        }

        private static int GetImageDelta(SyntaxNode? snode)
        {
            // The first access keyword decides. For "protected internal" or "private protected"
            // this is the first of the pair, so the same access can map to different icons
            // depending on keyword order.
            static int GetScope(SyntaxTokenList modifiers)
            {
                foreach (var modifier in modifiers)
                {
                    switch (modifier.Kind())
                    {
                        case SyntaxKind.PrivateKeyword:
                            return ImageDelta;
                        case SyntaxKind.ProtectedKeyword:
                        case SyntaxKind.InternalKeyword:
                            return ImageDelta * 2;
                        case SyntaxKind.PublicKeyword:
                            return ImageDelta * 3;
                    }
                }

                // No access keyword gives ImagePublicDelta, which with the defaults equals the
                // public offset, 3 × 10.
                return ImagePublicDelta;
            }

            // A node that is not a member declaration, such as a using directive, also gets the
            // keyword-less offset.
            if (snode is MemberDeclarationSyntax m)
                return GetScope(m.Modifiers);

            return ImagePublicDelta;
        }

        private static string JoinWithSpace(string[] arr)
        {
            var result = string.Empty;
            // The first element is kept even when it is empty, and later empty parts are skipped.
            // Here mod is always empty, so the result is the type followed by the name.
            foreach (string x in arr)
            {
                if (result == string.Empty)
                    result = x;
                else
                if (x != string.Empty)
                    result = result + " " + x;
            }

            return result;
        }

        /// <summary>
        /// Returns the string representation of the parameter list of the method node.
        /// </summary>
        /// <param name="node">The parent node of the parameter list.</param>
        /// <returns>The parameter list of the method node.</returns>
        private static string GetParamText(SyntaxNode? node)
        {
            var list = string.Empty;
            SyntaxNode? children = null;
            foreach (var child in node!.ChildNodes())
            {
                if (child.IsKind(SyntaxKind.ParameterList))
                {
                    children = child;
                    break;
                }
            }

            if (children is not null)
            {
                foreach (var child in children.ChildNodes())
                {
                    if (child.IsKind(SyntaxKind.Parameter))
                    {
                        var param = (ParameterSyntax)child;
                        string mod = string.Empty;
                        string type = string.Empty;
                        // GetText includes trailing trivia, so the whitespace after the type can
                        // show in the text.
                        type = param.Type!.GetText().ToString();
                        var name = JoinWithSpace([mod, type, GetNodeName(param)]);
                        list = list != string.Empty ? list + ", " + name : name;
                    }
                }
            }

            // Always wrapped in parentheses, so a method without parameters shows as Name().
            return "(" + list + ")";
        }

        private static bool IsParamNode(Microsoft.CodeAnalysis.CSharp.SyntaxKind nodeType)
        {
            switch (nodeType)
            {
                case Microsoft.CodeAnalysis.CSharp.SyntaxKind.MethodDeclaration:
                case Microsoft.CodeAnalysis.CSharp.SyntaxKind.ConstructorDeclaration:
                case Microsoft.CodeAnalysis.CSharp.SyntaxKind.DestructorDeclaration:
                    return true;
            }

            return false;
        }
    }
}
