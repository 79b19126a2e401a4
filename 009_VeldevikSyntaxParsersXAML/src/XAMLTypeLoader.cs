/*
 * Fills the repository's dictionaries with type information, either by reflecting over .NET types
 * or by reading XML whose root element is Types. Each XML Type or resource becomes a TypeInfo
 * whose Members list holds TypeMemberInfo entries, and Binding and BindingTypes extensions become
 * lists of value names. The embedded-resource loader clears types and both binding tables and then
 * fills all five tables. The file loader clears only when keepExisting is false and reads three
 * sections; the string loader reads types only. A namespace entry can also be filled from the
 * public types of an assembly found among those loaded in the current AppDomain.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;

namespace Veldevik.Syntax.Parsers.XAML
{
    internal class XAMLTypeLoader
    {
        /// <summary>
        /// The reflected type is stored under its simple Name, replacing any existing entry, so
        /// same-named types from different namespaces overwrite each other.
        /// </summary>
        public static void LoadTypeInfoFromType(IDictionary<string, XAMLRepository.TypeInfo> typeInfos, Type type)
        {
            var typeInfo = LoadTypeInfoFromType(type);

            if (!typeInfos.ContainsKey(type.Name))
                typeInfos.Add(type.Name, typeInfo);
            else
                typeInfos[type.Name] = typeInfo;
        }

        public static void LoadTypesFromXml(IDictionary<string, XAMLRepository.TypeInfo> types, IDictionary<string, IList<string>> bindings, IDictionary<string, IList<string>> bindingTypes, string path, bool keepExisting)
        {
            // Clearing happens before the existence check, so a missing path combined with
            // keepExisting false leaves all three tables empty.
            if (!keepExisting)
            {
                types.Clear();
                bindings.Clear();
                bindingTypes.Clear();
            }

            if (!File.Exists(path))
                return;

            using (var stream = File.OpenRead(path))
            {
                if (stream == null)
                    return;

                var document = new XmlDocument();

                document.Load(stream);

                // The XPath is relative to the document, so the root element must be named Types
                // for anything to match.
                var nodes = document.SelectNodes("Types/Type");

                foreach (XmlNode node in nodes)
                    LoadType(types, node);

                nodes = document.SelectNodes("Types/Binding/Extension");

                foreach (XmlNode node in nodes)
                    LoadBinding(bindings, node);

                nodes = document.SelectNodes("Types/BindingTypes/Extension");

                foreach (XmlNode node in nodes)
                    LoadBindingTypes(bindingTypes, node);
            }
        }

        /// <summary>
        /// Only the Type section is read; keepExisting false clears types only, and binding tables
        /// are never touched here.
        /// </summary>
        public static void LoadTypesFromXmlString(IDictionary<string, XAMLRepository.TypeInfo> types, string xml, bool keepExisting)
        {
            if (!keepExisting)
                types.Clear();

            var document = new XmlDocument();

            document.LoadXml(xml);

            var nodes = document.SelectNodes("Types/Type");

            foreach (XmlNode node in nodes)
                LoadType(types, node);
        }

        /// <summary>
        /// Reads the embedded types.xml resource. Types and both binding tables are cleared even if
        /// the resource is missing, while resources and namespaces are never cleared.
        /// </summary>
        public static void LoadTypesFromXml(IDictionary<string, XAMLRepository.TypeInfo> types, IDictionary<string, IList<string>> bindings, IDictionary<string, IList<string>> bindingTypes, IDictionary<string, XAMLRepository.TypeInfo> resources, IDictionary<string, XAMLRepository.NameSpaceInfo> namespaces)
        {
            types.Clear();
            bindings.Clear();
            bindingTypes.Clear();

            using (var stream = Assembly.GetAssembly(typeof(XAMLRepository)).GetManifestResourceStream("Veldevik.Syntax.Parsers.XAML.types.xml"))
            {
                if (stream == null)
                    return;

                var document = new XmlDocument();

                document.Load(stream);

                var nodes = document.SelectNodes("Types/Type");

                foreach (XmlNode node in nodes)
                    LoadType(types, node);

                nodes = document.SelectNodes("Types/Binding/Extension");

                foreach (XmlNode node in nodes)
                    LoadBinding(bindings, node);

                nodes = document.SelectNodes("Types/BindingTypes/Extension");

                foreach (XmlNode node in nodes)
                    LoadBindingTypes(bindingTypes, node);

                nodes = document.SelectNodes("Types/Resources/Type");

                foreach (XmlNode node in nodes)
                    LoadResource(resources, node);

                // Namespaces are read after the Binding section, so their generated
                // "name:namespace" binding keys replace any equal key loaded from Binding.
                nodes = document.SelectNodes("Types/Namespaces/Namespace");

                foreach (XmlNode node in nodes)
                    LoadNamespaces(namespaces, bindings, node);
            }
        }

        public static Type[] GetTypes(Assembly assembly)
        {
            try
            {
                return assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException ex)
            {
                // When some types fail to load, the partial array from the exception is returned
                // instead, and it holds null in place of each type that failed.
                return ex.Types;
            }
        }

        /// <summary>
        /// Returns false and leaves spaceInfo untouched when no assembly resolves. Otherwise it
        /// renames spaceInfo to the assembly's simple name and appends a TypeInfo for each public
        /// type.
        /// </summary>
        public static bool LoadNameSpaceTypesFromAssemby(XAMLRepository.NameSpaceInfo spaceInfo, string fullName)
        {
            var assembly = ResolveAssembly(fullName);

            if (assembly == null)
                return false;

            var name = assembly.GetName().Name;

            spaceInfo.Name = name;

            var types = GetTypes(assembly);

            foreach (var type in types)
            {
                var attr = type.Attributes;

                // NestedFamORAssem covers the whole visibility field, so this keeps top-level
                // public types and nested public types; an internal class has visibility 0 and is
                // skipped.
                if ((attr & TypeAttributes.NestedFamORAssem) == TypeAttributes.Public || (attr & TypeAttributes.NestedFamORAssem) == TypeAttributes.NestedPublic)
                {
                    var typeInfo = LoadTypeInfoFromType(type);
                    spaceInfo.Elements.Add(typeInfo);
                }
            }

            return true;
        }

        /// <summary>
        /// Collects public instance properties, public static methods and public instance events.
        /// Only static methods named Get... become attachable entries; other static methods are
        /// kept under their own name with no flags.
        /// </summary>
        private static XAMLRepository.TypeInfo LoadTypeInfoFromType(Type type)
        {
            var typeInfo = new XAMLRepository.TypeInfo();

            typeInfo.Name = type.Name;

            var properties = type.GetProperties(BindingFlags.Public | BindingFlags.Instance);

            foreach (var property in properties)
                LoadMember(property, typeInfo);

            var members = type.GetMethods(BindingFlags.Public | BindingFlags.Static);

            foreach (var member in members)
                LoadMember(member, typeInfo);

            var events = type.GetEvents(BindingFlags.Public | BindingFlags.Instance);

            foreach (var member in events)
                LoadMember(member, typeInfo);

            return typeInfo;
        }

        /// <summary>
        /// Only base types are checked, not the type itself, and the match is by simple name, so
        /// any base class called MarkupExtension counts.
        /// </summary>
        private static bool IsMarkupType(Type type)
        {
            for (var t = type.BaseType; t != null; t = t.BaseType)
            {
                if (string.Compare(t.Name, "MarkupExtension") == 0)
                    return true;
            }

            return false;
        }

        private static Assembly ResolveAssembly(string fullName)
        {
            // For "clr-namespace:App.Views;assembly=App.Core", the text after ";assembly" loses
            // its spaces and has '=' and quotes trimmed, leaving "App.Core". That name is matched
            // by simple name among loaded assemblies, and more than one match makes
            // SingleOrDefault throw.
            var index = fullName.IndexOf(";assembly");
            if (index >= 0)
            {
                var assemblyName = fullName.Substring(index + ";assembly".Length).Replace(" ", string.Empty).Trim('=', '"');

                // A ";assembly" part with an empty name returns null without trying the
                // clr-namespace search below.
                if (!string.IsNullOrEmpty(assemblyName))
                    return AppDomain.CurrentDomain.GetAssemblies().SingleOrDefault(x => x.GetName().Name == assemblyName);
            }
            else
            {
                // Without an assembly part, "clr-namespace:App.Views" becomes "App.Views", and the
                // first loaded assembly with a type in exactly that namespace is returned.
                index = fullName.IndexOf("clr-namespace");
                if (index >= 0)
                {
                    var namespaceName = fullName.Substring(index + "clr-namespace".Length).Replace(" ", string.Empty).Trim(':', '"');

                    foreach (var a in AppDomain.CurrentDomain.GetAssemblies())
                    {
                        var t = GetTypes(a).FirstOrDefault(t => t.Namespace == namespaceName);
                        if (t != null)
                            return a;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Nodes without a Name attribute are ignored. A repeated name replaces the whole earlier
        /// TypeInfo, so members are not merged.
        /// </summary>
        private static void LoadType(IDictionary<string, XAMLRepository.TypeInfo> types, XmlNode node)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var name = attribute.Value;
                
                var typeInfo = new XAMLRepository.TypeInfo();
                typeInfo.Name = name;

                var membersNodes = node.SelectNodes("Members/Member");

                foreach (XmlNode memberNode in membersNodes)
                    LoadMember(memberNode, typeInfo);

                if (!types.ContainsKey(name))
                    types.Add(name, typeInfo);
                else
                    types[name] = typeInfo;
            }
        }

        /// <summary>
        /// Values are split on commas without trimming: "Path, Mode" gives "Path" and " Mode". A
        /// missing Values attribute gives an empty list, and a repeated name replaces the earlier
        /// list.
        /// </summary>
        private static void LoadBinding(IDictionary<string, IList<string>> bindings, XmlNode node)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var name = attribute.Value;

                IList<string> parameters = new List<string>();
                attribute = node.Attributes["Values"];
                if (attribute != null)
                    parameters = attribute.Value.Split(',');

                if (!bindings.ContainsKey(name))
                    bindings.Add(name, parameters);
                else
                    bindings[name] = parameters;
            }
        }

        /// <summary>
        /// Built the same way as bindings, with the same comma split, empty-list default and
        /// replacement on a repeated name.
        /// </summary>
        private static void LoadBindingTypes(IDictionary<string, IList<string>> bindingTypes, XmlNode node)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var name = attribute.Value;

                IList<string> parameters = new List<string>();
                attribute = node.Attributes["Values"];
                if (attribute != null)
                    parameters = attribute.Value.Split(',');

                if (!bindingTypes.ContainsKey(name))
                    bindingTypes.Add(name, parameters);
                else
                    bindingTypes[name] = parameters;
            }
        }

        /// <summary>
        /// The first entry for a name keeps its members. A later duplicate only appends its
        /// ParentName after a comma: "A" then "B" gives "A,B", and a first entry without a parent
        /// gives ",B".
        /// </summary>
        private static void LoadResource(IDictionary<string, XAMLRepository.TypeInfo> resources, XmlNode node)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var name = attribute.Value;
                
                var typeInfo = new XAMLRepository.TypeInfo();
                typeInfo.Name = name;

                attribute = node.Attributes["ParentName"];
                if (attribute != null)
                    typeInfo.ParentName = attribute.Value;

                var membersNodes = node.SelectNodes("Members/Member");

                foreach (XmlNode memberNode in membersNodes)
                    LoadMember(memberNode, typeInfo);

                if (!resources.ContainsKey(name))
                {
                    resources.Add(name, typeInfo);
                }
                else
                {
                    var old = resources[name];
                    old.ParentName = $"{old.ParentName},{typeInfo.ParentName}";
                }
            }
        }

        /// <summary>
        /// Elements children become entries marked IsStaticParam, and StaticElements children
        /// become entries marked IsStatic. BindingElements children become unflagged entries and
        /// also register bindings. Names are split on commas without trimming, so empty inner text
        /// yields one entry with an empty name.
        /// </summary>
        private static void LoadNamespaces(IDictionary<string, XAMLRepository.NameSpaceInfo> namespaces, IDictionary<string, IList<string>> bindings, XmlNode node)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var name = attribute.Value;
                
                var namespaceInfo = new XAMLRepository.NameSpaceInfo();
                namespaceInfo.Name = name;

                foreach (XmlNode child in node.ChildNodes)
                {
                    string[] elementNames;
                    string[] staticNames;
                    string[] bindingNames;

                    switch (child.Name)
                    {
                        case "Elements":
                            elementNames = child.InnerText.Split(',');
                            foreach (var elementName in elementNames)
                            {
                                var info = new XAMLRepository.TypeMemberInfo();
                                info.Name = elementName;
                                info.IsStaticParam = true;
                                namespaceInfo.Elements.Add(info);
                            }
                            break;
                        case "StaticElements":
                            staticNames = child.InnerText.Split(',');
                            foreach (var staticName in staticNames)
                            {
                                var info = new XAMLRepository.TypeMemberInfo();
                                info.Name = staticName;
                                info.IsStatic = true;
                                namespaceInfo.Elements.Add(info);
                            }
                            break;
                        case "BindingElements":
                            bindingNames = child.InnerText.Split(',');
                            foreach (var bindingName in bindingNames)
                            {
                                var info = new XAMLRepository.TypeMemberInfo();
                                // A binding element Foo in namespace ns is registered under
                                // "Foo:ns" with the single value "System.Object", replacing any
                                // earlier list under that key.
                                var fullName = $"{bindingName}:{namespaceInfo.Name}";
                                info.Name = bindingName;
                                var parameters = new List<string>();
                                parameters.Add("System.Object");
                                if (!bindings.ContainsKey(fullName))
                                    bindings.Add(fullName, parameters);
                                else
                                    bindings[fullName] = parameters;
                                namespaceInfo.Elements.Add(info);
                            }
                            break;
                    }
                }

                // A namespace already present keeps its first definition; the new one is dropped,
                // but the bindings it wrote above remain.
                if (!namespaces.ContainsKey(name))
                    namespaces.Add(name, namespaceInfo);
            }
        }

        /// <summary>
        /// Nodes without a Name attribute are ignored, and the Type attribute is optional. The flag
        /// children go through bool.Parse, so their text must read true or false in any letter case
        /// or a FormatException follows. Values is kept as raw text, and unknown children are
        /// ignored.
        /// </summary>
        private static void LoadMember(XmlNode node, XAMLRepository.TypeInfo typeInfo)
        {
            var attribute = node.Attributes["Name"];
            if (attribute != null)
            {
                var memberInfo = new XAMLRepository.TypeMemberInfo();
                
                memberInfo.Name = attribute.Value;

                var typeAttr = node.Attributes["Type"];
                
                if (typeAttr != null)
                {
                    memberInfo.TypeName = typeAttr.Value.ToString();
                }

                foreach (XmlNode child in node.ChildNodes)
                {
                    switch (child.Name)
                    {
                        case "IsStatic":
                            memberInfo.IsStatic = bool.Parse(child.InnerText);
                            break;
                        case "IsInstanceParam":
                            memberInfo.IsInstanceParam = bool.Parse(child.InnerText);
                            break;
                        case "IsStaticParam":
                            memberInfo.IsStaticParam = bool.Parse(child.InnerText);
                            break;
                        case "Values":
                            memberInfo.Values = child.InnerText;
                            break;
                    }
                }

                typeInfo.Members.Add(memberInfo);
            }
        }

        /// <summary>
        /// Every flag starts false. A property becomes an instance parameter typed by its property
        /// type's FullName, an event becomes an instance parameter, and a static method named like
        /// GetRow is stored as Row with both static flags set.
        /// </summary>
        private static void LoadMember(MemberInfo memInfo, XAMLRepository.TypeInfo typeInfo)
        {
            var memberInfo = new XAMLRepository.TypeMemberInfo();
            
            memberInfo.Name = memInfo.Name;
            memberInfo.IsStatic = false;
            memberInfo.IsInstanceParam = false;
            memberInfo.IsStaticParam = false;

            if (memInfo is PropertyInfo)
            {
                memberInfo.IsInstanceParam = true;
                memberInfo.TypeName = ((PropertyInfo)memInfo).PropertyType.FullName;
                
                var valueType = (((PropertyInfo)memInfo).PropertyType);
                
                if (valueType.IsEnum)
                {
                    // For an enum property, the names are joined with commas, so an enum with
                    // members A and B gives "A,B"; an enum with no names leaves Values unset.
                    var values = string.Join(",", Enum.GetNames(valueType).ToList());
                    if (!string.IsNullOrEmpty(values))
                        memberInfo.Values = values;
                }
            }
            else if (memInfo is MethodInfo)
            {
                var method = memInfo as MethodInfo;
                if (method.Name.StartsWith("Get"))
                {
                    var name = method.Name.Substring("Get".Length);
                    memberInfo.Name = name;
                    memberInfo.IsStatic = true;
                    memberInfo.IsStaticParam = true;
                }
            }
            else if (memInfo is EventInfo)
            {
                memberInfo.IsInstanceParam = true;
            }
            
            typeInfo.Members.Add(memberInfo);
        }
    }
}
