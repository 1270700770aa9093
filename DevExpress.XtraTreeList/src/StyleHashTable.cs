/*
 * A Hashtable of view styles that reports changes to the owning tree list through
 * OnViewStyleValueChanged.
 */
using System;
using System.Collections;
using System.ComponentModel.Design.Serialization;
namespace DevExpress.XtraTreeList {
	[DesignerSerializer("DevExpress.XtraTreeList.Design.Serializers.ViewStylesCodeDomSerializer, DevExpress.XtraTreeList.Design",
		 "System.ComponentModel.Design.Serialization.CodeDomSerializer, System.Design")]
	public class StyleHashTable : Hashtable {
		protected TreeList dest;
		public StyleHashTable(TreeList dest) {
			this.dest = dest;
		}
		public override object this[object key] {
			get { return base[key]; }
			set { 
				// The old value is read before the write, and the tree list is notified only when
				// it differs, so assigning an equal value, or null to a missing key, raises
				// nothing.
				object oldValue = this[key];
				base[key] = value;
				bool isChanged = false;
				if(oldValue == null) {
					isChanged = (oldValue != value);
				} else {
					isChanged = !oldValue.Equals(value);
				}
				if(isChanged)
					dest.OnViewStyleValueChanged(value);
			}
		}
		/// <summary>
		/// Unlike the indexer, this notifies even when the value is unchanged.
		/// </summary>
		public virtual void AddReplace(object key, object value) {
			if (Contains(key)) Remove(key);
			base.Add(key, value);
			dest.OnViewStyleValueChanged(value);
		}
	}
}
