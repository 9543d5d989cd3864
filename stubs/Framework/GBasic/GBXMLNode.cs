// Stand-in for the framework's GBasic.GBXMLNode: an XML element (or attribute) with a name, a value,
// attributes and children, each list with its own first/next cursor; parsed and written with System.Xml.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using GBasic.GDeclaration;

namespace GBasic
{
    public partial class GBXMLNode
    {
        private readonly List<GBXMLNode> _attributes = new List<GBXMLNode>();
        private readonly List<GBXMLNode> _children = new List<GBXMLNode>();
        private int _attributeCursor;
        private int _childCursor;

        public GBXMLNode() { Name = ""; Value = ""; }

        public string Name { get; set; }
        /// <summary>An element's text (or an attribute's value).</summary>
        public string Value { get; set; }

        public IEnumerable<GBXMLNode> Attributes { get { return _attributes; } }

        public bool AddAttribute(GBXMLNode attribute)
        {
            if (attribute == null || string.IsNullOrEmpty(attribute.Name)) return false;
            _attributes.Add(attribute);
            return true;
        }

        public bool AddChild(GBXMLNode child)
        {
            if (child == null || string.IsNullOrEmpty(child.Name)) return false;
            _children.Add(child);
            return true;
        }

        public GBXMLNode GetAttribute(string name) { return _attributes.Find(a => a.Name == name); }

        public GBXMLNode GetChildFromName(string name) { return _children.Find(c => c.Name == name); }

        public GBXMLNode GetFirstAttribute() { _attributeCursor = 0; return GetNextAttribute(); }

        public GBXMLNode GetNextAttribute()
        {
            return _attributeCursor < _attributes.Count ? _attributes[_attributeCursor++] : null;
        }

        public GBXMLNode GetFirstChild() { _childCursor = 0; return GetNextChild(); }

        public GBXMLNode GetNextChild()
        {
            return _childCursor < _children.Count ? _children[_childCursor++] : null;
        }

        public string ConvertToXMLString()
        {
            var doc = new XmlDocument();
            doc.AppendChild(ToXml(doc));
            var sb = new StringBuilder();
            var settings = new XmlWriterSettings { Indent = true, OmitXmlDeclaration = true };
            using (var writer = XmlWriter.Create(sb, settings)) doc.Save(writer);
            return sb.ToString();
        }

        /// <summary>Replaces this node's content by the XML's root element; False (and GB.Error) if the text is not XML.</summary>
        public bool ConvertFromXMLString(string xml)
        {
            var doc = new XmlDocument();
            try { doc.LoadXml(xml ?? ""); }
            catch (XmlException ex)
            {
                GBGlobal.GB.SetError(ex.Message, EErrorLevel.EError, "GBXMLNode", "ConvertFromXMLString", "");
                return false;
            }
            FromXml(doc.DocumentElement);
            return true;
        }

        public bool Save(string path)
        {
            try
            {
                File.WriteAllText(GBasicGlobal.NativePath(path), ConvertToXMLString(), Encoding.UTF8);
                return true;
            }
            catch (Exception ex)
            {
                GBGlobal.GB.SetError(ex.Message, EErrorLevel.EError, "GBXMLNode", "Save", path);
                return false;
            }
        }

        public bool Load(string path)
        {
            string text;
            try { text = File.ReadAllText(GBasicGlobal.NativePath(path)); }
            catch (Exception ex)
            {
                GBGlobal.GB.SetError(ex.Message, EErrorLevel.EError, "GBXMLNode", "Load", path);
                return false;
            }
            return ConvertFromXMLString(text);
        }

        private XmlElement ToXml(XmlDocument doc)
        {
            XmlElement element = doc.CreateElement(Name);
            foreach (GBXMLNode a in _attributes) element.SetAttribute(a.Name, a.Value ?? "");
            if (!string.IsNullOrEmpty(Value)) element.AppendChild(doc.CreateTextNode(Value));
            foreach (GBXMLNode c in _children) element.AppendChild(c.ToXml(doc));
            return element;
        }

        private void FromXml(XmlElement element)
        {
            Name = element.Name;
            _attributes.Clear();
            _children.Clear();
            _attributeCursor = _childCursor = 0;
            var text = new StringBuilder();
            foreach (XmlAttribute a in element.Attributes)
                _attributes.Add(new GBXMLNode { Name = a.Name, Value = a.Value });
            foreach (XmlNode n in element.ChildNodes)
            {
                if (n is XmlElement e)
                {
                    var child = new GBXMLNode();
                    child.FromXml(e);
                    _children.Add(child);
                }
                else if (n is XmlText || n is XmlCDataSection) text.Append(n.Value);
            }
            Value = text.ToString();
        }
    }
}
