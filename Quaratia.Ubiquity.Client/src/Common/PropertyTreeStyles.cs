/*
 * Lists named tree-list style schemes from an XML file and applies a chosen one to a DevExpress
 * TreeList. The constructor reads the file from the system folder, or from beside the assembly
 * when that folder is empty. It collects the name attribute of every StyleName element, at any
 * depth, after a leading "(Default)" entry, and Styles exposes that list. LoadScheme then either
 * restores the grid's built-in styles or walks the loaded XML to the matching StyleName and
 * applies each child element in order.
 */
using System;
using System.Xml;
using System.Collections;
using System.Windows.Forms;
using DevExpress.XtraTreeList;
using DevExpress.Utils;
using System.Drawing;
using System.IO;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// PropertyTreeStyles is used to control the visual style for the property tree.  
    /// </summary>
	public class PropertyTreeStyles
	{
		/// <summary>
		/// Builds a new array on each read, so callers cannot change the internal list; "(Default)"
		/// is always its first item.
		/// </summary>
		public object[] Styles
		{
			get
			{
				return styles.ToArray();
			}
		}

		private XmlDocument xmlStyles=new XmlDocument();
		private XmlNode nStyles=null;
		private ArrayList styles=new ArrayList();
		private string DefStyle="(Default)";
		public PropertyTreeStyles()
		{
			// Mono has no system folder (""): the file is then looked for beside the program.
			string folder=System.Environment.GetFolderPath(Environment.SpecialFolder.System);
			if (folder.Length==0) folder=Path.GetDirectoryName(typeof(PropertyTreeStyles).Assembly.Location);
			string filename=Path.Combine(folder, "DevExpress.XtraTreeList.Styles.xml");
			styles.Add(DefStyle);
			if (File.Exists(filename))
			{
				// With no resolver, external resources referenced by the file are not fetched
				// while loading.
				xmlStyles.XmlResolver=null;
				xmlStyles.Load(filename);
				nStyles=xmlStyles.DocumentElement;
				CreateStyleNames(nStyles, styles);
			}
			else MessageBox.Show("File " + filename + " is not found","Error",MessageBoxButtons.OK,MessageBoxIcon.Error);
		}
		private void CreateStyleNames (XmlNode node, ArrayList styles)
		{
			// A StyleName element without a name attribute throws here and stops the constructor.
			if(node.Name=="StyleName") styles.Add(node.Attributes["name"].Value);
			node=node.FirstChild;
			while (node is XmlNode) { CreateStyleNames (node, styles); node=node.NextSibling;}
		}
		/// <summary>
		/// Sets or clears only the StyleEnabled bit and leaves the other option flags as they were.
		/// </summary>
		private void SetStyleEnabled(DevExpress.Utils.ViewStyle vs, bool b)
		{
			if (vs==null) return;
			if (b) vs.Options |= StyleOptions.StyleEnabled;
			else vs.Options &= ~StyleOptions.StyleEnabled;
		}			
		private void LoadSchemeRow (XmlNode node, TreeList treeList)
		{
			if  (node.Name=="Style")
			{
				XmlNode n=node.FirstChild;
				// The element's text names an existing TreeList style; if no style has that name,
				// the whole element is skipped.
				DevExpress.Utils.ViewStyle vs=treeList.Styles[n.Value];
				if (vs==null) return;
				FontStyle fs=0;
				if (Convert.ToBoolean(node.Attributes["b"].Value)) fs |= FontStyle.Bold;
				if (Convert.ToBoolean(node.Attributes["i"].Value)) fs |= FontStyle.Italic;
				if (Convert.ToBoolean(node.Attributes["u"].Value)) fs |= FontStyle.Underline;
				if (Convert.ToBoolean(node.Attributes["s"].Value)) fs |= FontStyle.Strikeout;
				string fontname = node.Attributes["fontname"].Value;
				int fontsize = Convert.ToInt32(node.Attributes["fontsize"].Value);
				// Colors are hex ARGB text: "FF000080" parses to 4278190208, and the cast to int
				// gives -16777088, which is opaque navy.
				vs.BackColor=Color.FromArgb((int)Convert.ToInt64("0x"+node.Attributes["backcolor"].Value,16));
				vs.ForeColor=Color.FromArgb((int)Convert.ToInt64("0x"+node.Attributes["forecolor"].Value,16));
                try
                {
                    vs.Font = new Font(fontname, (float)fontsize, fs);
                }
                catch
                {
                    vs.Font = new Font("Arial", (float)fontsize, fs);
                }
            }
			if (node.Name=="EvenRowEnabled") SetStyleEnabled(treeList.Styles["EvenRow"], Convert.ToBoolean(node.FirstChild.Value));
			if (node.Name=="OddRowEnabled") SetStyleEnabled(treeList.Styles["OddRow"], Convert.ToBoolean(node.FirstChild.Value));
			if (node.Name=="BorderStyle") SetBorderStyle(treeList,Convert.ToInt32(node.FirstChild.Value));
		}
		private void SetBorderStyle(TreeList treeList, int bs)
		{
		}
		private void LoadSchemeMain(XmlNode node, string stylename,TreeList treeList)
		{			
			// Every StyleName with a matching name is applied in document order, so later
			// duplicates override earlier ones.
			if (node.Name=="StyleName" && node.Attributes["name"].Value==stylename)
			{
				node=node.FirstChild;
				while (node is XmlNode) {LoadSchemeRow (node, treeList); node=node.NextSibling;}
			}
			else
			{
				node=node.FirstChild;				
				while (node is XmlNode) {LoadSchemeMain(node, stylename,treeList); node=node.NextSibling;}
			}
		}
		public void LoadScheme(XmlNode node, string stylename, TreeList treeList)
		{
			if (stylename==DefStyle) 
			{
				treeList.RestoreDefaultStyles();
				SetBorderStyle(treeList, 3);
			}
			else
			{
				// A null node falls back to the loaded file, and the call does nothing if that
				// file was never found.
				if (node==null) node = nStyles;
				if (node==null) return;
				treeList.BeginUpdate();
				LoadSchemeMain(node, stylename, treeList);
				treeList.EndUpdate();
			}
		}
	}

}
