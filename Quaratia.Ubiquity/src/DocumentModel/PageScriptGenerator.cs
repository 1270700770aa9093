/*
 * Builds one page's script text by filling named fragments from a template XmlDocument.
 * GeneratePageScript writes the document, page, current element annotation, element id, link
 * target and field key into static fields, then calls AppendToSpec for a tag name. AppendToSpec
 * takes the CDATA text of each element with that tag and passes it to PopulateData, which replaces
 * {Ubiquity:...} placeholders using whatever those fields hold at that moment. The order of
 * setting and clearing the fields around each AppendToSpec call therefore decides what each
 * fragment receives, and since the fields are static, that state is shared by every call.
 */
using System;
using System.Collections;
using System.Xml;
using System.Reflection;
using Quaratia.Ubiquity.DocumentModel.DiagramEditor;

namespace Quaratia.Ubiquity.DocumentModel {
	public class PageScriptGenerator
	{
        /// <summary>
        /// PopulateData reads these fields, and GeneratePageScript sets and resets them around each
        /// fragment it writes.
        /// </summary>
        static DesignDocument _Document = null;
        static Page _Page = null;
        static Annotation _Annotation = null;
        static string _DiagramObjectID = "";
        static Target _Target = null;
        /// <summary>
        /// When non-empty, PopulateData also fills the Field and FieldValue placeholders for this
        /// key, so the field loops must reset it to empty afterwards.
        /// </summary>
        static string KeyName = "";

        const float WFTOPOFFSET = 20.0f;
        const float WFLEFTOFFSET = -25.0f;

		public PageScriptGenerator()
		{			
        }

        private static string GetCData(XmlElement x)
        {
            // The template element's first child must be a CDATA section, or this cast throws
            // InvalidCastException.
            XmlCDataSection d = (XmlCDataSection)x.FirstChild;
            return d.Value;
        }

        private static string ReplaceFields(string s, Annotation ann, string keyName, string objType)
        {
            string value = ann.GetPropertyValue(keyName);
            // Line breaks become <BR>, and backslashes and double quotes are backslash-escaped, so
            // the value can sit inside a double-quoted script string. An empty or null value blanks both
            // placeholders.
            if ((value != null) && (value.Length >0))
                s = s.Replace("{Ubiquity:" + objType + ".Field}", keyName).Replace("{Ubiquity:" + objType + ".FieldValue}", value.Replace("\\", "\\\\").Replace("\r\n", "<BR>").Replace("\"", "\\\""));
            else
                s = s.Replace("{Ubiquity:" + objType + ".Field}", "").Replace("{Ubiquity:" + objType + ".FieldValue}", "");
            return s;
        }

        private static string PopulateData(string s)
        {
            if (_Document != null)
            {
                // The document id is replaced whenever a document is set, even if no page is set.
                s = s.Replace("{Ubiquity:DesignDocument.ID}", _Document.Name);

                if (KeyName.Length > 0)
                { 
                }

                if (_Page != null)
                {
                    // Spaces are removed from the page id, so "Home Page" becomes "HomePage", and
                    // turned into underscores for IDNoSpace, so "Nav Bar 1" becomes "Nav_Bar_1".
                    // The sitemap path is the document name plus ".html".
                    s = s.Replace("{Ubiquity:Page:ID}", _Page.Name.Replace(" ", "")).Replace("{Ubiquity:SiteMap:Path}", _Document.Name + ".html")
                        .Replace("{Ubiquity:Element:ID}", _DiagramObjectID).Replace("{Ubiquity:Element:IDNoSpace}", _DiagramObjectID.Replace(" ", "_"));

                    if (KeyName.Length > 0)
                        s = ReplaceFields(s, _Document.GetAnnotation(_Page), KeyName , "Page");

                    if (_Annotation != null)
                    {
                     // Every element gets the same fixed 300 by 300 description size.
                     s = s.Replace("{Ubiquity:Description.Width}", "300").Replace("{Ubiquity:Description.Height}", "300").
                        Replace("{Ubiquity:Element:Name}", _Annotation.Name).Replace("{Ubiquity:Element:Label}", _Annotation.Label);
                     if (KeyName.Length > 0)
                        s = ReplaceFields(s, _Annotation , KeyName, "Element");
                    }

                    if (_Target != null)
                    {
                        string fname = _Target.HyperlinkDisplay;

                        s = s.Replace("{Ubiquity:Link:TargetHyperLink}", fname).Replace("{Ubiquity:Link:TargetText}", _Target.Text);
                    }
                 }
            }
            return s;
        }
  
        private static void AppendToSpec(XmlDocument tdoc, System.IO.StringWriter s, string tagName)
        {
            // Each element with this tag is written in document order, and a tag with no matching
            // elements writes nothing.
            foreach (XmlElement x in tdoc.GetElementsByTagName(tagName))
                s.Write(PopulateData(GetCData(x)));
        }
        private static void AppendToElementHash(DiagramObject dObj, DiagramObject parent, HtmlRenderingContext hrc, Hashtable elementHash)
        {
            // Only leaf objects go into the hash. Objects inside a reference are recursed with the
            // reference as parent, so GetScriptObjectId can tell apart the same object reached
            // through different references, while template contents get no parent. Hashtable.Add
            // throws ArgumentException if two objects produce the same id.
            if (typeof(Objects.ReferenceDiagramObject).IsInstanceOfType(dObj))
            {
                Objects.ReferenceDiagramObject robj = (Objects.ReferenceDiagramObject)dObj;
                foreach (DiagramObject o in robj.ContainedReference.Diagram.DiagramObjects)
                    AppendToElementHash(o, robj, hrc, elementHash);
            }
            else if (typeof(Objects.TemplateDiagramObject).IsInstanceOfType(dObj))
            {
                Objects.TemplateDiagramObject tobj = (Objects.TemplateDiagramObject)dObj;
                foreach (DiagramObject o in tobj.ContainedReference.Diagram.DiagramObjects)
                    AppendToElementHash(o, null, hrc, elementHash);
            }
            else elementHash.Add(hrc.GetScriptObjectId(parent, dObj), dObj);
        }

        public static string GeneratePageScript(DesignDocument udoc, Page p, XmlDocument tdoc, string FilePath, bool showAnnotations, ArrayList elementFields, PrototypeLinkStyle linkStyle,HtmlRenderingContext hrc)
		{
            _Document = udoc;
            _Page = p;

            System.IO.StringWriter s = new System.IO.StringWriter();
            // Page_Each is written once, then Page_Field_Each once per page key with a non-empty
            // value, with KeyName set so that key's placeholders resolve, then Page_Preview with
            // KeyName cleared.
            AppendToSpec(tdoc, s, "Page_Each");
            foreach (string name in _Document.GetPropertyKey(p.PropertyIdentifier).KeyNames)
            {
                KeyName = name;
                string value = udoc.GetAnnotation(p).GetPropertyValue(name);
                if ((value != null) && (value.Length > 0))
                    AppendToSpec(tdoc, s, "Page_Field_Each");
            }
            KeyName = "";
            AppendToSpec(tdoc, s, "Page_Preview");

            // Master (template) elements go first
            Hashtable elementHash = new Hashtable();

            if (p.Diagram.ActiveTemplate != null)
            {
                foreach (DiagramObject o in p.Diagram.ActiveTemplate.Diagram.DiagramObjects)
                    AppendToElementHash(o, null, hrc, elementHash);
            }

            // The remaining elements

            foreach (DiagramObject o in p.Diagram.DiagramObjects)
                AppendToElementHash(o, null, hrc, elementHash);

            foreach (string diagramObjectID in elementHash.Keys)
            {
                DiagramObject o = ((DiagramObject)(elementHash[diagramObjectID]));
                // The annotation and id are set before Element_Init. If GetAnnotation returns
                // null, the name, label and field placeholders stay unreplaced, and only
                // Element_Init and any link fragments are written.
                _Annotation = _Document.GetAnnotation(o);
                _DiagramObjectID = diagramObjectID;

                AppendToSpec(tdoc, s, "Element_Init");
                if (_Annotation != null)
                {
                    if (showAnnotations)
                    {
                        AppendToSpec(tdoc, s, "Element_Each");
                        AppendToSpec(tdoc, s, "Element_Preview");
                        // Only selected fields that have a non-empty value on this annotation
                        // produce an Element_Field_Each fragment.
                        foreach (SelectObject field in elementFields)
                            if (field.Selected)
                            {
                                KeyName = field.TextValue;
                                string value = _Annotation.GetPropertyValue(KeyName);
                                if ((value != null) && (value.Length > 0))
                                    AppendToSpec(tdoc, s, "Element_Field_Each");
                            }
                        KeyName = "";
                    }
                }

                if (o.HasLinks(true))
                {
                    Link l = o.GetEditingLink();
                    // With NeverDisplayTargets, or with DisplayMultipleTargetsOnly and fewer than
                    // two targets, only the first target is written, through the NoDisplay
                    // fragment. Otherwise Element_Hyperlink is written once and
                    // Element_Hyperlink_Target once per target, so DisplayMultipleTargetsOnly with
                    // 3 targets writes four fragments.
                    if ((linkStyle == PrototypeLinkStyle.DisplayMultipleTargetsOnly && (l.Targets.Length < 2))||(linkStyle == PrototypeLinkStyle.NeverDisplayTargets))
                    {
                        _Target = l.Targets[0];
                        AppendToSpec(tdoc, s, "Element_Hyperlink_Target_NoDisplay");
                        _Target = null;
                    }
                    else
                    {
                        AppendToSpec(tdoc, s, "Element_Hyperlink");
                        foreach (Target t in l.Targets)
                        {
                            _Target = t;
                            AppendToSpec(tdoc, s, "Element_Hyperlink_Target");
                        }
                        // The target is cleared so fragments written for the next element don't
                        // replace link placeholders with this element's target.
                        _Target = null;
                    }
                }
            }
            // Cleared so the next call's page fragments don't pick up this element's name and
            // label, because PopulateData substitutes them whenever _Annotation is set.
            _Annotation = null;

            return s.ToString();            
		}
	}
}
