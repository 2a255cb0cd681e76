using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Xml.Linq;
namespace ObraDex.My {
    [GeneratedCode("MyTemplate", "10.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal class MyApplication : Microsoft.VisualBasic.ApplicationServices.ConsoleApplicationBase
    {
        [DebuggerNonUserCode()]
        public MyApplication()
        {
        }
    }
}
namespace ObraDex.My {
    [GeneratedCode("MyTemplate", "10.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    internal class MyComputer : Microsoft.VisualBasic.Devices.Computer
    {
        [DebuggerHidden()]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public MyComputer()
        {
        }
    }
}
namespace ObraDex.My {
    internal static class MyProject
    {
        internal static MyComputer Computer { get; } = new MyComputer();
    }
}
namespace ObraDex.My {
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DebuggerNonUserCode()]
    internal sealed partial class InternalXmlHelper
    {
        // This type should only contain static members.
        [EditorBrowsable(EditorBrowsableState.Never)]
        private InternalXmlHelper()
        {
        }
        
        public static string get_Value(IEnumerable<XElement> source)
        {
            foreach (var item in source)
            {
                return item.Value;
            }
            return null;
        }
        
        public static void set_Value(IEnumerable<XElement> source, string value)
        {
            foreach (var item in source)
            {
                item.Value = value;
                break;
            }
        }
        
        public static string get_AttributeValue(IEnumerable<XElement> source, XName name)
        {
            foreach (var item in source)
                return (string)item.Attribute(name);
            return null;
        }
        
        public static void set_AttributeValue(IEnumerable<XElement> source, XName name, string value)
        {
            foreach (var item in source)
            {
                item.SetAttributeValue(name, value);
                break;
            }
        }
        
        public static string get_AttributeValue(XElement source, XName name)
        {
            return (string)source.Attribute(name);
        }
        
        public static void set_AttributeValue(XElement source, XName name, string value)
        {
            source.SetAttributeValue(name, value);
        }
        
        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XAttribute CreateAttribute(XName name, object value)
        {
            if ((value == null))
            {
                return null;
            }
            return new XAttribute(name, RuntimeHelpers.GetObjectValue(value));
        }
        
        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XAttribute CreateNamespaceAttribute(XName name, XNamespace ns)
        {
            XAttribute a = new XAttribute(name, ns.NamespaceName);
            a.AddAnnotation(ns);
            return a;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public static object RemoveNamespaceAttributes(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes, object obj)
        {
            if ((obj != null))
            {
                XElement element = obj as XElement;
                if ((element != null))
                    return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, element);

                System.Collections.IEnumerable enm = obj as System.Collections.IEnumerable;
                if ((enm != null))
                    return RemoveNamespaceAttributes(inScopePrefixes, inScopeNs, attributes, enm);
            }
            return obj;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        public static XElement RemoveNamespaceAttributes(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes, XElement e)
        {
            if ((e != null))
            {
                for (XAttribute a = e.FirstAttribute, b;
                (a != null);
                a = b)
                {
                    b = a.NextAttribute;
                    if (a.IsNamespaceDeclaration)
                    {
                        XNamespace ns = a.Annotation<XNamespace>();
                        string p = a.Name.LocalName;
                        if (ns != null)
                        {
                            if (inScopePrefixes != null && inScopeNs != null)
                            {
                                for (int i = 0, stop = (inScopePrefixes.Length - 1); i <= stop; i++)
                                {
                                    string prefix = inScopePrefixes[i];
                                    XNamespace nsInScope = inScopeNs[i];
                                    if ((p.Equals(prefix) == true))
                                    {
                                        if ((ns == nsInScope))
                                            a.Remove();
                                        a = null;
                                        break;
                                    }
                                }
                            }
                            if ((a != null))
                            {
                                if ((attributes != null))
                                {
                                    for (int index = 0, last = (attributes.Count - 1); index <= last; index++)
                                    {
                                        XAttribute foundInWS = attributes[index];
                                        string l = foundInWS.Name.LocalName;
                                        XNamespace foundInWSAns = foundInWS.Annotation<XNamespace>();
                                        if ((foundInWSAns != null))
                                        {
                                            if ((p.Equals(l) == true))
                                            {
                                                if ((ns == foundInWSAns))
                                                    a.Remove();
                                                a = null;
                                                break;
                                            }
                                        }
                                    }
                                }
                                if ((a != null))
                                {
                                    a.Remove();
                                    attributes.Add(a);
                                }
                            }
                        }
                    }
                }
            }
            return e;
        }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [DebuggerNonUserCode()]
        private sealed class RemoveNamespaceAttributesClosure
        {
            private readonly string[] m_inScopePrefixes;
            private readonly XNamespace[] m_inScopeNs;
            private readonly List<XAttribute> m_attributes;

            [EditorBrowsable(EditorBrowsableState.Never)]
            internal RemoveNamespaceAttributesClosure(string[] inScopePrefixes, XNamespace[] inScopeNs, List<XAttribute> attributes)
            {
                m_inScopePrefixes = inScopePrefixes;
                m_inScopeNs = inScopeNs;
                m_attributes = attributes;
            }

            [EditorBrowsable(EditorBrowsableState.Never)]
            internal XElement ProcessXElement(XElement elem)
            {
                return RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, elem);
            }

            [EditorBrowsable(EditorBrowsableState.Never)]
            internal object ProcessObject(object obj)
            {
                XElement element = obj as XElement;
                if ((element != null))
                    return RemoveNamespaceAttributes(m_inScopePrefixes, m_inScopeNs, m_attributes, element);
                else
                    return obj;
            }
        }
    }
}
