/*
 * Defines the XAML completion store: type information comes from reflected types or from an XML
 * file or string, can be cleared, and answers completion requests for a node and name.
 */
using System;
using System.Drawing;
using Veldevik.Syntax.CodeCompletion;

namespace Veldevik.Syntax.Parsers.XAML
{
    public interface IXAMLRepository : ICodeCompletionRepository, IDisposable
    {
        void AddTypeInfoFromTypes(Type[] types);
        
        void AddTypeInfoFromType(Type type);

        void LoadTypesFromXml(string path, bool keepExisting = true);

        void LoadTypesFromXmlString(string xml, bool keepExisting = true);

        void ClearTypeInfos();

        void CodeCompletion(Point position, CodeCompletionArgs e, ISyntaxNode node, string text, ref string name);
    }
}
