// Stand-in for DevExpress.Utils.Serializing (saving an object's layout to XML or the registry
// and loading it back), written from the calls in the tree list (001), not from DevExpress's
// code. Properties marked XtraSerializableProperty are written as text through their type
// converters; collections are written item by item and rebuilt through the owner's
// XtraClear<Name>, XtraFind<Name>Item and XtraCreate<Name>Item methods.
using System;
using System.Collections;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Xml;
using DevExpress.Utils.Serializing.Helpers;

namespace DevExpress.Utils.Serializing {
	public interface IXtraSerializable {
		void OnStartSerializing();
		void OnEndSerializing();
		void OnStartDeserializing();
		void OnEndDeserializing();
	}

	public enum XtraSerializationVisibility { Visible, Hidden, Content, Collection }

	[AttributeUsage(AttributeTargets.Property)]
	public class XtraSerializablePropertyAttribute : Attribute {
		XtraSerializationVisibility visibility;
		public XtraSerializablePropertyAttribute() : this(XtraSerializationVisibility.Visible) { }
		public XtraSerializablePropertyAttribute(XtraSerializationVisibility visibility) { this.visibility = visibility; }
		public XtraSerializationVisibility Visibility { get { return visibility; } }
	}

	public class XtraItemEventArgs : EventArgs {
		object collection;
		XtraPropertyInfo item;
		/// <summary>
		/// In this stub the rootObject argument is dropped and no RootObject property is offered,
		/// unlike DevExpress's XtraItemEventArgs, which keeps the root object and exposes it as
		/// RootObject.
		/// </summary>
		public XtraItemEventArgs(object rootObject, object collection, XtraPropertyInfo item) {
			this.collection = collection;
			this.item = item;
		}
		public object Collection { get { return collection; } }
		public XtraPropertyInfo Item { get { return item; } }
	}

	/// <summary>
	/// Turns an object's marked properties into a tree of XtraPropertyInfo and back; the
	/// subclasses decide where the XML text is kept.
	/// </summary>
	public abstract class XtraSerializer {
		public void SerializeObject(object obj, Stream stream, string appName) {
			XmlDocument doc = Serialize(obj, appName);
			doc.Save(stream);
		}
		public void SerializeObject(object obj, string path, string appName) {
			SaveText(path, appName, Serialize(obj, appName).OuterXml);
		}
		public void DeserializeObject(object obj, Stream stream, string appName) {
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.Load(stream);
			Deserialize(obj, doc);
		}
		public void DeserializeObject(object obj, string path, string appName) {
			XmlDocument doc = new XmlDocument();
			doc.XmlResolver = null;
			doc.LoadXml(LoadText(path, appName));
			Deserialize(obj, doc);
		}
		protected abstract void SaveText(string path, string appName, string xml);
		protected abstract string LoadText(string path, string appName);

		XmlDocument Serialize(object obj, string appName) {
			IXtraSerializable xs = obj as IXtraSerializable;
			if(xs != null) xs.OnStartSerializing();
			try {
				XmlDocument doc = new XmlDocument();
				XmlElement root = doc.CreateElement("XtraSerializer");
				root.SetAttribute("version", "1.0");
				root.SetAttribute("application", appName);
				doc.AppendChild(root);
				WriteProperties(root, obj);
				return doc;
			}
			finally {
				if(xs != null) xs.OnEndSerializing();
			}
		}
		static XtraSerializablePropertyAttribute GetAttribute(PropertyInfo p) {
			object[] attrs = p.GetCustomAttributes(typeof(XtraSerializablePropertyAttribute), true);
			return attrs.Length == 0 ? null : (XtraSerializablePropertyAttribute)attrs[0];
		}
		static void WriteProperties(XmlElement parent, object obj) {
			foreach(PropertyInfo p in obj.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public)) {
				XtraSerializablePropertyAttribute attr = GetAttribute(p);
				if(attr == null || attr.Visibility == XtraSerializationVisibility.Hidden || p.GetIndexParameters().Length != 0) continue;
				object value = p.GetValue(obj, null);
				XmlElement e = parent.OwnerDocument.CreateElement("property");
				e.SetAttribute("name", p.Name);
				parent.AppendChild(e);
				if(value == null) {
					e.SetAttribute("isnull", "true");
				}
				else if(attr.Visibility == XtraSerializationVisibility.Collection) {
					e.SetAttribute("iskey", "true");
					int i = 0;
					IEnumerable items = value is IDictionary ? ((IDictionary)value).Values : (IEnumerable)value;
					foreach(object item in items) {
						XmlElement ie = parent.OwnerDocument.CreateElement("property");
						ie.SetAttribute("name", "Item" + (++i));
						ie.SetAttribute("iskey", "true");
						e.AppendChild(ie);
						WriteProperties(ie, item);
					}
					e.SetAttribute("value", i.ToString());
				}
				else if(attr.Visibility == XtraSerializationVisibility.Content) {
					e.SetAttribute("iskey", "true");
					WriteProperties(e, value);
				}
				else {
					e.InnerText = TypeDescriptor.GetConverter(p.PropertyType).ConvertToInvariantString(value);
				}
			}
		}

		void Deserialize(object obj, XmlDocument doc) {
			XtraPropertyInfoCollection props = ReadProperties(doc.DocumentElement);
			IXtraSerializable xs = obj as IXtraSerializable;
			if(xs != null) xs.OnStartDeserializing();
			try {
				ApplyProperties(obj, obj, props);
			}
			finally {
				if(xs != null) xs.OnEndDeserializing();
			}
		}
		static XtraPropertyInfoCollection ReadProperties(XmlElement parent) {
			XtraPropertyInfoCollection res = new XtraPropertyInfoCollection();
			foreach(XmlNode n in parent.ChildNodes) {
				XmlElement e = n as XmlElement;
				if(e == null || e.Name != "property") continue;
				XtraPropertyInfo info = new XtraPropertyInfo(e.GetAttribute("name"));
				if(e.GetAttribute("iskey") == "true") {
					info.IsKey = true;
					info.Value = e.GetAttribute("value");
					info.ChildProperties = ReadProperties(e);
				}
				else if(e.GetAttribute("isnull") != "true") info.Value = e.InnerText;
				res.Add(info);
			}
			return res;
		}
		static object CallOwner(object owner, string method, XtraItemEventArgs e) {
			MethodInfo m = owner.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic,
				null, new Type[] { typeof(XtraItemEventArgs) }, null);
			if(m == null) return null;
			return m.Invoke(owner, new object[] { e });
		}
		static void ApplyProperties(object root, object obj, XtraPropertyInfoCollection props) {
			if(obj == null || props == null) return;
			foreach(XtraPropertyInfo info in props) {
				PropertyInfo p = obj.GetType().GetProperty(info.Name, BindingFlags.Instance | BindingFlags.Public);
				if(p == null) continue;
				XtraSerializablePropertyAttribute attr = GetAttribute(p);
				if(attr == null) continue;
				if(attr.Visibility == XtraSerializationVisibility.Collection) {
					ApplyCollection(obj, p, info);
				}
				else if(attr.Visibility == XtraSerializationVisibility.Content) {
					ApplyProperties(root, p.GetValue(obj, null), info.ChildProperties);
				}
				else if(p.CanWrite && !info.IsKey) {
					object value = info.Value == null ? null : TypeDescriptor.GetConverter(p.PropertyType).ConvertFromInvariantString((string)info.Value);
					p.SetValue(obj, value, null);
				}
			}
		}
		/// <summary>
		/// The owner clears what is not stored, then each stored item is found (or created) and
		/// gets its properties back. Without a finder, a dictionary item is found by its stored
		/// StyleName or Name.
		/// </summary>
		static void ApplyCollection(object owner, PropertyInfo p, XtraPropertyInfo info) {
			object collection = p.GetValue(owner, null);
			if(collection == null || info.ChildProperties == null) return;
			CallOwner(owner, "XtraClear" + p.Name, new XtraItemEventArgs(owner, collection, info));
			foreach(XtraPropertyInfo itemInfo in info.ChildProperties) {
				XtraItemEventArgs e = new XtraItemEventArgs(owner, collection, itemInfo);
				object item = CallOwner(owner, "XtraFind" + p.Name + "Item", e);
				if(item == null && collection is IDictionary && itemInfo.ChildProperties != null) {
					XtraPropertyInfo key = itemInfo.ChildProperties["StyleName"];
					if(key == null) key = itemInfo.ChildProperties["Name"];
					if(key != null && key.Value != null) item = ((IDictionary)collection)[key.Value];
				}
				if(item == null) item = CallOwner(owner, "XtraCreate" + p.Name + "Item", e);
				ApplyProperties(owner, item, itemInfo.ChildProperties);
			}
		}
	}

	/// <summary>
	/// Keeps the layout in an XML file (or the given stream).
	/// </summary>
	public class XmlXtraSerializer : XtraSerializer {
		protected override void SaveText(string path, string appName, string xml) {
			XmlDocument doc = new XmlDocument();
			doc.LoadXml(xml);
			doc.Save(path);
		}
		protected override string LoadText(string path, string appName) {
			using(StreamReader r = new StreamReader(path)) return r.ReadToEnd();
		}
	}

	/// <summary>
	/// Keeps the layout as XML text in a value of the current user's registry key at the path.
	/// </summary>
	public class RegistryXtraSerializer : XtraSerializer {
		static string KeyPath(string path) {
			path = path.Replace('/', '\\');
			if(path.StartsWith("HKEY_CURRENT_USER\\")) path = path.Substring(18);
			return path;
		}
		protected override void SaveText(string path, string appName, string xml) {
			using(Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KeyPath(path)))
				key.SetValue(appName, xml);
		}
		protected override string LoadText(string path, string appName) {
			using(Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KeyPath(path))) {
				if(key == null) throw new ArgumentException("No layout is stored at " + path);
				return (string)key.GetValue(appName);
			}
		}
	}
}

namespace DevExpress.Utils.Serializing.Helpers {
	/// <summary>
	/// One stored property: its text value, or for a collection or nested object its child
	/// properties.
	/// </summary>
	public class XtraPropertyInfo {
		string name;
		object value;
		bool isKey;
		XtraPropertyInfoCollection childProperties;
		public XtraPropertyInfo(string name) { this.name = name; }
		public string Name { get { return name; } }
		public object Value { get { return value; } set { this.value = value; } }
		public bool IsKey { get { return isKey; } set { isKey = value; } }
		public XtraPropertyInfoCollection ChildProperties { get { return childProperties; } set { childProperties = value; } }
	}

	public class XtraPropertyInfoCollection : CollectionBase {
		public XtraPropertyInfo this[int index] { get { return (XtraPropertyInfo)List[index]; } }
		/// <summary>
		/// The first property with the name, or null.
		/// </summary>
		public XtraPropertyInfo this[string name] {
			get {
				foreach(XtraPropertyInfo info in List)
					if(info.Name == name) return info;
				return null;
			}
		}
		public int Add(XtraPropertyInfo info) { return List.Add(info); }
	}
}
