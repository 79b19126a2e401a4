using System;
using System.Collections.Generic;
using Microsoft.CodeAnalysis;
using Microsoft.CodeAnalysis.VisualBasic;
using Microsoft.CodeAnalysis.VisualBasic.Syntax;
using VbKind = Microsoft.CodeAnalysis.VisualBasic.SyntaxKind;

namespace Veldevik.Editor.Roslyn
{
    /// <summary>
    /// VisualBasic utilities class
    /// </summary>
    public class VBUtils
    {
        /// <summary>
        /// Use access modifier images in method navigation's TreeView
        /// </summary>
        public static bool UseAccessModifierImages = true;

        /// <summary>
        /// Name space image index in component tray image list
        /// </summary>
        public static int NameSpaceImage = 2;

        /// <summary>
        /// Dot image index in component tray image list
        /// </summary>
        public static int DotImage = 0;

        /// <summary>
        /// Enum field image index in component tray image list
        /// </summary>
        public static int EnumFieldImage = 1;

        /// <summary>
        /// Class image index in component tray image list
        /// </summary>
        public static int ClassImage = 3;

        /// <summary>
        /// Const image index in component tray image list
        /// </summary>
        public static int ConstImage = 4;

        /// <summary>
        /// Delegate image index in component tray image list
        /// </summary>
        public static int DelegateImage = 5;

        /// <summary>
        /// Enum image index in component tray image list
        /// </summary>
        public static int EnumImage = 6;

        /// <summary>
        /// Event image index in component tray image list
        /// </summary>
        public static int EventImage = 7;

        /// <summary>
        /// Field image index in component tray image list
        /// </summary>
        public static int FieldImage = 8;

        /// <summary>
        /// Interface image index in component tray image list
        /// </summary>
        public static int InterfaceImage = 9;

        /// <summary>
        /// Method image index in component tray image list
        /// </summary>
        public static int MethodImage = 10;

        /// <summary>
        /// Property image index in component tray image list
        /// </summary>
        public static int PropImage = 11;

        /// <summary>
        /// Structure image index in component tray image list
        /// </summary>
        public static int StructImage = 12;

        /// <summary>
        /// Visual Basic image index in component tray image list
        /// </summary>
        public static int VBImage = 45;

        /// <summary>
        /// Public access modifier image offset
        /// </summary>
        public static int ImagePublicDelta = 3 * 10;

        /// <summary>
        /// Between-images offset
        /// </summary>
        public static int ImageDelta = 10;

        /// <summary>
        /// Extracts the required info from the tree node:
        /// For method -- the parameters
        /// For the rest -- the TreeNode's text
        /// </summary>
        /// <param name="node"> the tree node
        /// </param>
        /// <returns> the tree node's text
        /// </returns>
        public static string GetFormattedText(SyntaxNode node)
        {
            // Stays empty for a null node, so callers get an empty string and never null.
            string result = string.Empty;

            if (node != null)
            {
                // Types, properties and events get a dotted path built from their ancestors.
                // Methods and everything else take the else branch and get only their own name
                // plus an optional parameter list.
                if (node.IsKind(VbKind.ClassBlock) ||
                    node.IsKind(VbKind.StructureBlock) ||
                    node.IsKind(VbKind.PropertyBlock) ||
                    node.IsKind(VbKind.EventBlock) ||
                    node.IsKind(VbKind.InterfaceBlock) ||
                    node.IsKind(VbKind.EventStatement))
                {
                    result = GetNodeName(node);

                    // iterate until a root is found
                    for (SyntaxNode p = node.Parent; p != null; p = p.Parent)
                    {
                        string parentName = GetNodeName(p);

                        // Each ancestor name is prepended, so the outermost named ancestor ends up
                        // first.
                        result =
                            parentName != string.Empty ?
                            string.Format("{0}.{1}", parentName, result) :
                            result;
                    }
                }
                else
                {
                    // other things go here
                    string tname = GetNodeName(node);

                    // GetParamText always returns at least "()", so for constructors, Subs and
                    // Functions the next step always appends a list. A parameterless Sub Run
                    // renders as "Run()", and a constructor as "New(...)".
                    result =
                        IsParamNode(node.Kind()) ?
                        GetParamText(node) :
                        string.Empty;
                    result =
                        result != string.Empty ?
                        string.Format("{0}{1}", tname, result) :
                        tname;
                }
            }

            return result;
        }

        /// <summary>
        /// Creates a list of certain Types
        /// </summary>
        /// <param name="list"> the list that will hold the right types
        /// </param>
        /// <param name="root"> the SyntaxNode
        /// </param>
        /// <param name="types"> the Types
        /// </param>
        public static void GetNodeList(
            IList<SyntaxNode> list,
            SyntaxNode root,
            VbKind[] types)
        {
            // A null root adds nothing. A non-null list and a non-null types array are required.
            if (root != null)
            {
                // The break stops a node from being added twice when types holds the same kind
                // more than once, or several kinds the node matches.
                foreach (VbKind j in types)
                {
                    if (root.IsKind(j))
                    {
                        list.Add(root);
                        break;
                    }
                }

                // Children are searched whether or not the parent matched, so nested matches are
                // collected too. The order is pre-order: a class block comes before the methods
                // inside it.
                foreach (SyntaxNode childNode in root.ChildNodes())
                {
                    GetNodeList(list, childNode, types);
                }
            }
        }

        /// <summary>
        /// Gets the containing class of a certain node.
        /// </summary>
        /// <param name="node"> the SyntaxNode
        /// </param>
        /// <returns> the parent class node
        /// </returns>
        public static SyntaxNode GetClassNode(SyntaxNode node)
        {
            // The search starts at the node itself, so passing a class or structure block returns
            // that same block. Modules and interfaces are not matched, so for a node inside a
            // module the result is the enclosing class or structure, or null if there is none.
            for (SyntaxNode p = node; p != null; p = p.Parent)
            {
                VbKind k = p.Kind();

                if (k == VbKind.StructureBlock ||
                    k == VbKind.ClassBlock)
                {
                    return p;
                }
            }

            return null;
        }

        /// <summary>
        /// Decides if a node is significant or not.
        /// </summary>
        /// <param name="node"> the SyntaxNode
        /// </param>
        /// <param name="index"> the resulting image index
        /// </param>
        /// <returns> true if the node is significant
        /// </returns>
        public static bool IsValidNode(SyntaxNode node, out int index)
        {
            // node must not be null. For kinds that are not recognised, index is -1 and the result
            // is false.
            bool result = IsValidNode(node.Kind(), out index);

            if (UseAccessModifierImages)
            {
                // Only indices strictly above NameSpaceImage and up to StructImage get an access
                // offset. Namespace, using, compilation unit and the lower images keep their base
                // index. These are comparisons against the current field values, so reassigning
                // the image fields moves this range.
                if (index > NameSpaceImage)
                {
                    // Example: a Private Sub gives 10 + 10 = 20. A Public Function gives 10 + 30 =
                    // 40. A Sub with no access keyword also gets ImagePublicDelta, 30, so it
                    // shares 40 with Public.
                    if (index <= StructImage) // only process certain nodes
                        index = index + GetImageDelta(node); // get the color
                }
            }

            return result;
        }

        /// <summary>
        /// To be supplied with operations like GoInto or Show
        /// </summary>
        /// <param name="node"> the selected node
        /// </param>
        /// <param name="paramTypes"> ParamType list
        /// </param>
        /// <param name="paramNames"> ParamName list
        /// </param>
        public static void ProcessMethodParams(
            SyntaxNode node,
            IList<string> paramTypes,
            IList<string> paramNames)
        {
            // This walks up from the given node to the nearest enclosing Sub, Function or
            // constructor block. A node inside a method body therefore reports that method's
            // parameters. Multi-line lambdas have other kinds, so they are passed over.
            for (; node != null; node = node.Parent)
            {
                switch (node.Kind())
                {
                    case VbKind.FunctionBlock:
                    case VbKind.SubBlock:
                    case VbKind.ConstructorBlock:
                        // the node is a method
                        foreach (SyntaxNode paramNode in node.ChildNodes())
                        {
                            // find the params list
                            if (paramNode.IsKind(VbKind.ParameterList))
                            {
                                // Results are appended, not replacing what is there. Callers must
                                // pass empty, non-null lists if they want only this method's
                                // parameters. Names and types stay aligned by index.
                                foreach (SyntaxNode pnode in paramNode.ChildNodes())
                                {
                                    var vp = pnode as ParameterSyntax;

                                    if (vp != null)
                                    {
                                        paramNames.Add(vp.Identifier.Identifier.Text);
                                        // A parameter without an As clause adds an empty type
                                        // string, which keeps both lists the same length.
                                        paramTypes.Add(vp.AsClause != null ? vp.AsClause.Type.ToString() : string.Empty);
                                    }
                                }

                                // Only the method's own parameter list is read. The return then
                                // ends the upward walk at the first method found, so outer methods
                                // are never reached.
                                break;
                            }
                        }

                        return;
                }
            }
        }

        /// <summary>
        /// Gets the method name with the class included the name is rendered
        /// as Type.MethodName.
        /// </summary>
        /// <param name="node"> the SyntaxNode
        /// </param>
        /// <returns> the name of the method
        /// </returns>
        public static string GetMethodName(SyntaxNode node)
        {
            // This finds the nearest enclosing Sub, Function or constructor block, starting with
            // the node itself.
            for (; node != null; node = node.Parent)
            {
                switch (node.Kind())
                {
                    case VbKind.FunctionBlock:
                    case VbKind.SubBlock:
                    case VbKind.ConstructorBlock:
                        // ClassNodeName starts from the method block and climbs to the nearest
                        // class or structure. A constructor in class Foo gives "Foo.New". A method
                        // in a module, where no class or structure encloses it, gives ".Name".
                        // Outside any method the result is an empty string.
                        return string.Format(
                            "{0}.{1}",
                            ClassNodeName(node),
                            GetNodeName(node));
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the identifier name.
        /// </summary>
        /// <param name="node"> the identifier node
        /// </param>
        /// <returns> the identifier name
        /// </returns>
        public static string GetIdentifierName(NameSyntax node)
        {
            // Qualified names recurse on both sides, so A.B.C is rebuilt from its identifiers as
            // "A.B.C".
            if (node is IdentifierNameSyntax)
            {
                return ((IdentifierNameSyntax)node).Identifier.Text;
            }
            else if (node is QualifiedNameSyntax)
            {
                return GetIdentifierName(((QualifiedNameSyntax)node).Left) +
                    "." +
                    GetIdentifierName(((QualifiedNameSyntax)node).Right);
            }

            // Other name kinds, such as generic or Global-qualified names, fall back to the node's
            // source text, trivia included.
            return node.GetText().ToString();
        }

        /// <summary>
        /// Gets a human-readable name from the node.
        /// </summary>
        /// <param name="snode"> the SyntaxNode
        /// </param>
        /// <returns> the name
        /// </returns>
        public static string GetNodeName(SyntaxNode snode)
        {
            // snode must not be null. Kinds not listed here, and namespace, event block and using
            // blocks, all give an empty string. Callers rely on that empty string to skip a level
            // in dotted paths.
            switch (snode.Kind())
            {
                case VbKind.Parameter:
                    var p = snode as ParameterSyntax;

                    if (p != null)
                    {
                        return p.Identifier.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.ClassBlock:
                    var c = snode as ClassBlockSyntax;

                    if (c != null)
                    {
                        return c.ClassStatement.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.ConstructorBlock:
                    var cs = snode as ConstructorBlockSyntax;

                    if (cs != null)
                    {
                        // Constructors have no identifier, so the New keyword's text is used as
                        // their name.
                        return cs.SubNewStatement.NewKeyword.Text;
                    }

                    return string.Empty;

                case VbKind.EnumBlock:
                    var ep = snode as EnumBlockSyntax;

                    if (ep != null)
                    {
                        return ep.EnumStatement.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.EventBlock:
                    return string.Empty;

                case VbKind.EventStatement:
                    var eq = snode as EventStatementSyntax;

                    if (eq != null)
                    {
                        return eq.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.FieldDeclaration:
                    var f = snode as FieldDeclarationSyntax;

                    if (f != null)
                    {
                        string s = string.Empty;

                        // Within one declarator the names are joined with ", ". For example, "Dim
                        // a, b As Integer" gives "a, b".
                        for (int i = 0; i < f.Declarators.Count; i++)
                        {
                            string t = string.Empty;

                            foreach (ModifiedIdentifierSyntax ids in f.Declarators[i].Names)
                            {
                                t =
                                    t != string.Empty ?
                                    string.Format("{0}, {1}", t, ids.Identifier.Text) :
                                    ids.Identifier.Text;
                            }

                            s += t;
                        }

                        return s;
                    }

                    return string.Empty;

                case VbKind.InterfaceBlock:
                    var i1 = snode as InterfaceBlockSyntax;

                    if (i1 != null)
                    {
                        return i1.InterfaceStatement.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.FunctionBlock:
                case VbKind.SubBlock:
                    var m = snode as MethodBlockSyntax;

                    if (m != null)
                    {
                        return m.SubOrFunctionStatement.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.NamespaceBlock:
                    return string.Empty;

                case VbKind.PropertyBlock:
                    var pr = snode as PropertyBlockSyntax;

                    if (pr != null)
                    {
                        return pr.PropertyStatement.Identifier.Text;
                    }

                    // This falls through to the empty-string return after the switch, the same
                    // result as the other cases.
                    break;

                case VbKind.StructureBlock:
                    var s1 = snode as StructureBlockSyntax;

                    if (s1 != null)
                    {
                        return s1.StructureStatement.Identifier.Text;
                    }

                    return string.Empty;

                case VbKind.UsingBlock:
                    return string.Empty;
            }

            return string.Empty;
        }

        /// <summary>
        /// Finds the immediate class node name of an arbitrary node.
        /// </summary>
        /// <param name="snode"> the SyntaxNode
        /// </param>
        /// <returns> the name of the class
        /// </returns>
        private static string ClassNodeName(SyntaxNode snode)
        {
            if (snode != null)
            {
                // This climbs parents until a structure or class block is found. A null parent
                // ends the climb with an empty string.
                switch (snode.Kind())
                {
                    case VbKind.StructureBlock:
                        var s = snode as StructureBlockSyntax;

                        if (s != null)
                        {
                            return s.StructureStatement.Identifier.Text;
                        }

                        return string.Empty;

                    case VbKind.ClassBlock:
                        var c = snode as ClassBlockSyntax;

                        if (c != null)
                        {
                            return c.ClassStatement.Identifier.Text;
                        }

                        return string.Empty;

                    default:
                        return ClassNodeName(snode.Parent);
                }
            }

            return string.Empty;
        }

        /// <summary>
        /// Decides if a node is significant or not.
        /// </summary>
        /// <param name="nodeType"> the VisualBasic.Syntax.SyntaxKind
        /// </param>
        /// <param name="index"> the resulting image index
        /// </param>
        /// <returns> true if the node is significant
        /// </returns>
        private static bool IsValidNode(VbKind nodeType, out int index)
        {
            bool result = false;

            // Sub, Function and constructor blocks all share MethodImage. Using blocks reuse
            // NameSpaceImage, so they fall outside the range that gets an access offset.
            switch (nodeType)
            {
                case VbKind.ClassBlock:
                    result = true;
                    index = ClassImage;
                    break;

                case VbKind.ConstructorBlock:
                    result = true;
                    index = MethodImage;
                    break;

                case VbKind.SubBlock:
                    result = true;
                    index = MethodImage;
                    break;

                case VbKind.EnumBlock:
                    result = true;
                    index = EnumImage;
                    break;

                case VbKind.EventBlock:
                case VbKind.EventStatement:
                    result = true;
                    index = EventImage;
                    break;

                case VbKind.FieldDeclaration:
                    result = true;
                    index = FieldImage;
                    break;

                case VbKind.InterfaceBlock:
                    result = true;
                    index = InterfaceImage;
                    break;

                case VbKind.FunctionBlock:
                    result = true;
                    index = MethodImage;
                    break;

                case VbKind.NamespaceBlock:
                    result = true;
                    index = NameSpaceImage;
                    break;

                case VbKind.PropertyBlock:
                    result = true;
                    index = PropImage;
                    break;

                case VbKind.StructureBlock:
                    result = true;
                    index = StructImage;
                    break;

                case VbKind.CompilationUnit:
                    result = true;
                    index = VBImage;
                    break;

                case VbKind.UsingBlock:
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

        /// <summary>
        /// Get the color for a certain image
        /// </summary>
        /// <param name="snode"> the node in question
        /// </param>
        /// <returns> the offset for the given image
        /// </returns>
        private static int GetImageDelta(SyntaxNode snode)
        {
            // The first access keyword found decides the offset. In "Protected Friend" that is
            // Protected, giving 2 * ImageDelta. Keywords such as Shared or Overrides are skipped,
            // and the search goes on past them.
            int GetScope(SyntaxTokenList modifiers)
            {
                foreach (SyntaxToken st in modifiers)
                {
                    switch (st.Kind())
                    {
                        case VbKind.PrivateKeyword:
                            return ImageDelta;

                        case VbKind.FriendKeyword:
                        case VbKind.ProtectedKeyword:
                            // Friend and Protected share one offset, so they render with the same
                            // image.
                            return ImageDelta * 2;

                        case VbKind.PublicKeyword:
                            return ImageDelta * 3;

                        case VbKind.PropertyKeyword:
                            break;
                    }
                }

                // No access keyword means the public offset. It is ImagePublicDelta, not
                // ImageDelta * 3, so changing either field alone makes the two diverge.
                return ImagePublicDelta;
            }

            switch (snode.Kind())
            {
                case VbKind.Parameter:
                    var p = snode as ParameterSyntax;

                    if (p != null)
                    {
                        return GetScope(p.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.ClassBlock:
                    var c = snode as ClassBlockSyntax;

                    if (c != null)
                    {
                        return GetScope(c.ClassStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.ConstructorBlock:
                    var cs = snode as ConstructorBlockSyntax;

                    if (cs != null)
                    {
                        return GetScope(cs.SubNewStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.EnumBlock:
                    var ep = snode as EnumBlockSyntax;

                    if (ep != null)
                    {
                        return GetScope(ep.EnumStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.EventBlock:
                    var e = snode as EventBlockSyntax;

                    if (e != null)
                    {
                        return GetScope(e.EventStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.EventStatement:
                    var es = snode as EventStatementSyntax;

                    if (es != null)
                    {
                        return GetScope(es.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.FieldDeclaration:
                    var f = snode as FieldDeclarationSyntax;

                    if (f != null)
                    {
                        return GetScope(f.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.InterfaceBlock:
                    var i = snode as InterfaceBlockSyntax;

                    if (i != null)
                    {
                        return GetScope(i.InterfaceStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.FunctionBlock:
                case VbKind.SubBlock:
                    var m = snode as MethodBlockSyntax;

                    if (m != null)
                    {
                        return GetScope(m.SubOrFunctionStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.NamespaceBlock:
                    // A zero offset leaves these indices unchanged. These kinds also sit outside
                    // the range adjusted by IsValidNode.
                    return 0;

                case VbKind.PropertyBlock:
                    var pr = snode as PropertyBlockSyntax;

                    if (pr != null)
                    {
                        return GetScope(pr.PropertyStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.StructureBlock:
                    var s = snode as StructureBlockSyntax;

                    if (s != null)
                    {
                        return GetScope(s.StructureStatement.Modifiers);
                    }

                    return ImagePublicDelta;

                case VbKind.UsingBlock:
                    return 0;

                default:
                    return 0;
            }
        }

        private static string JoinWithSpace(string[] arr)
        {
            // The first element is always taken as it is, even if empty. Later elements are
            // skipped when empty. Example: { "", "x", "As", "Integer" } gives "x As Integer". The
            // leading empty element becomes replaced by "x", so no leading space appears.
            string status = string.Empty;

            foreach (string s in arr)
            {
                if (status == string.Empty)
                {
                    status = s;
                }
                else if (s != string.Empty)
                {
                    status = status + " " + s;
                }
            }
            return status;
        }

        private static SyntaxNode GetParamList(SyntaxNode node)
        {
            // This is a depth-first search for the first ParameterList. A method block's header
            // statement is its first child, so the header's list is found before any list inside
            // the body, such as a lambda's.
            foreach (SyntaxNode sn in node.ChildNodes())
            {
                if (sn.IsKind(VbKind.ParameterList))
                {
                    return sn;
                }
                else
                {
                    SyntaxNode snc = GetParamList(sn);

                    if (snc != null)
                    {
                        return snc;
                    }
                }
            }

            return null;
        }

        private static string GetParamText(SyntaxNode node)
        {
            string result = string.Empty;

            SyntaxNode nodeParam = GetParamList(node);

            if (nodeParam != null)
            {
                // Only Parameter children are rendered. They are joined with ", ", as in "(a As
                // Integer, b As String)".
                foreach (SyntaxNode child in nodeParam.ChildNodes())
                {
                    if (child.IsKind(VbKind.Parameter))
                    {
                        var param = (ParameterSyntax)child;
                        string cs = string.Empty;
                        string cs2 = string.Empty;

                        // Only a SimpleAsClause supplies the type text. Without one, cs2 stays
                        // empty and JoinWithSpace drops it.
                        foreach (SyntaxNode csNode in ((SyntaxNode)param).ChildNodes())
                        {
                            if (csNode.IsKind(VbKind.SimpleAsClause))
                            {
                                var sasc = (SimpleAsClauseSyntax)csNode;
                                cs2 = sasc.Type.ToString();
                                break;
                            }
                        }

                        string csStr = JoinWithSpace(new string[] { cs, GetNodeName(child), "As", cs2 });
                        result = result != string.Empty ? result + ", " + csStr : csStr;
                    }
                }
            }

            // The parentheses are added even when there is no parameter list or it is empty,
            // giving "()".
            return "(" + result + ")";
        }

        private static bool IsParamNode(VbKind nodeType)
        {
            // These are the same three kinds that ProcessMethodParams and GetMethodName treat as
            // methods.
            return nodeType == VbKind.ConstructorBlock ||
                   nodeType == VbKind.SubBlock ||
                   nodeType == VbKind.FunctionBlock;
        }
    }
}
