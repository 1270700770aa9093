/*
 * Adapts a plain IList or IBindingList into tree list data: it reads and writes item properties
 * through property descriptors, follows the binding CurrencyManager position, and builds the node
 * tree. CreateAllNodes links items through key and parent-key properties named by the data helper,
 * or makes every item a root when either property is missing. Property descriptors come from
 * ITypedList when the list implements it, and otherwise from the first item, so an empty plain
 * list exposes no fields. Node ids are list indexes, so removing, appending and reading values all
 * index the list by node.Id.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.XtraTreeList.Nodes;

namespace DevExpress.XtraTreeList {

	#region ListData
	/// <summary>
	/// Column metadata taken from a property descriptor. The parameterless form gives an empty name
	/// and caption, read-only, typeof(object) and not fixed.
	/// </summary>
	public class DataColumnInfo {
		internal string ColumnName;
		internal string Caption;
		internal bool ReadOnly;
		internal bool Fixed;
		internal Type Type;
		internal DataColumnInfo() : this("", "", true, typeof(object), false) {}
		internal DataColumnInfo(string columnName, string caption, bool readOnly, Type type, bool isFixed) {
			this.ColumnName = columnName;
			this.Caption = caption;
			this.ReadOnly = readOnly;
			this.Type = type;
			this.Fixed = isFixed;
		}
	}

    class ListData : ITreeListDataEdit {
        protected IList list;
        /// <summary>
        /// Stays null until ResetBindingManager finds a CurrencyManager. While it is null, Position
        /// reads -1 and editing calls do nothing.
        /// </summary>
        protected CurrencyManager currencyManager;
        protected TreeListDataHelper dataHelper;

        public ListData(TreeList treeList, IList list) {
            this.list = list;
            this.dataHelper = new TreeListDataHelper(treeList);
            this.currencyManager = null;
        }
        public void Dispose() {
            if(currencyManager != null)
				currencyManager.PositionChanged -= new EventHandler(OnPositionChanged); 
		}
		/// <summary>
		/// Takes the helper's manager first (reading it can create the binding context and call
		/// back here), then moves the handler to it, so no manager keeps or gets it twice.
		/// </summary>
		public void ResetBindingManager() {
			CurrencyManager manager = this.dataHelper.BindingManager as CurrencyManager;
            if(currencyManager != null) 
				currencyManager.PositionChanged -= new EventHandler(OnPositionChanged);
			currencyManager = manager;
			if(currencyManager != null) currencyManager.PositionChanged += new EventHandler(OnPositionChanged);
		}
		
		public void Refresh() {
			// Refresh does nothing until ResetBindingManager has found a manager.
			if(currencyManager != null) currencyManager.Refresh();
		}

		public void CancelCurrentEdit() {
			IEditableObject iEdit = GetEditableItem();
			if(iEdit == null) return;
			iEdit.CancelEdit();
		}

		public void EndCurrentEdit() {
			IEditableObject iEdit = GetEditableItem();
			if(iEdit == null) return;
			iEdit.EndEdit();
		}

		IEditableObject GetEditableItem() {
			// Position -1 means the manager has no current item, so there is nothing to end or
			// cancel.
			if(currencyManager == null || currencyManager.Position == -1)
				return null;
			return currencyManager.Current as IEditableObject;
		}

		public DataColumnInfo GetDataColumnInfo(string columnName) {
			if(this.list != null) {
				PropertyDescriptor pd = GetPropertyDescriptor(this.list, columnName);
				// Columns built from a list property are always marked Fixed.
				if(pd != null) return new DataColumnInfo(pd.Name, pd.DisplayName, pd.IsReadOnly, pd.PropertyType, true);
			}
			return null;
		}

		public PropertyDescriptorCollection DescriptorCollection {
			get { 
            // ITypedList wins. Otherwise the descriptors of list[0] are used, so an empty plain
            // list, or a first item with no properties, gives null.
            if(this.list is ITypedList) 
                return (this.list as ITypedList).GetItemProperties(null);
            if(this.list.Count > 0) {
                    PropertyDescriptorCollection pd = TypeDescriptor.GetProperties(this.list[0]);
                    if(pd == null || pd.Count == 0) return null;
                    return pd;
                }
				return null;
			}
		}

		public PropertyDescriptor GetPropertyDescriptor(int index) {
			PropertyDescriptorCollection ps = DescriptorCollection;
			if(ps != null) return ps[index];
			return null;
		}
		#region ITreeListData Members
		public IList DataList {
			get { return this.list; }
		}
		public int FieldCount {
			get {
				PropertyDescriptorCollection ps = DescriptorCollection;
				if(ps == null) return 0;
				return ps.Count;
			}
		}

		public int Position {
			get {
				if(currencyManager == null) return -1;
				return currencyManager.Position;
			}
			set {
				if(currencyManager == null) return;
				// Clamps into -1..Count-1. With 5 items, 9 becomes 4 and -3 becomes -1. An empty
				// list always yields -1.
				if(value < -1) value = -1;
				if(value > list.Count - 1) value = list.Count - 1;
				currencyManager.Position = value;
			}
		}

		public TreeListDataHelper DataHelper {
			get { return dataHelper; }
		}

        void OnPositionChanged(object sender, EventArgs e) {
            this.dataHelper.PositionChanged();
        }
        public string GetDisplayText(int nodeID, object columnID, TreeListNode node) {
            object val = GetValue(nodeID, columnID);
            return dataHelper.GetDisplayText(val, columnID, node);
        }

        public object GetValue(int nodeID, object columnID) {
            // A null or unknown column gives a null descriptor, and GetNodeValue then returns null
            // instead of throwing.
            PropertyDescriptor p = GetPropertyDescriptorByColumnID(list, columnID);
            return GetNodeValue(list[nodeID], p);
        }
        public bool SetValue(int nodeID, object columnID, object value) {
            return SetEditValue(nodeID, columnID, value, true);
        }
        public bool SetEditValue(int nodeID, object columnID, object value, bool initEdit) {
            PropertyDescriptor p = GetPropertyDescriptorByColumnID(list, columnID);
            if(p != null) {
                try {
                    TypeConverter c = p.Converter;
                    object value2 = value;
                    Type t = value2 == null ? null : value2.GetType();
                    // A value the property's TypeConverter accepts is converted by it. Otherwise
                    // an IConvertible is changed to the property type. Any other value is assigned
                    // as it is.
                    if(c != null && c.CanConvertFrom(t)) {
                        value2 = c.ConvertFrom(value);
                    }
                    else   if(value is IConvertible)
                        value2 = Convert.ChangeType(value, p.PropertyType);
                    p.SetValue(list[nodeID], value2);
                    // An IBindingList raises its own ListChanged events. A plain IList does not,
                    // so the helper is told about the change here.
                    if(!(list is IBindingList))
                        dataHelper.ItemChanged(nodeID);
                }
                catch(Exception e) {
                    // Any conversion or setter failure is reported through the helper and the
                    // method returns false.
                    dataHelper.InvalidValueException(e, value);
                    return false;
                }
                return true;
            }
            return false;
        }

        public object GetValues(int nodeID) {
            try {
                // Returns the list item itself. An out-of-range id is caught and gives null.
                return list[nodeID];
            }
            catch {}
            return null;
        }
        public bool SetValues(int nodeID, object values) {
            try {
                PropertyDescriptorCollection c = GetPropertyCollection(list);
                object[] vals = values as object[];
                // values must be an object[] with exactly one entry per property, assigned in
                // descriptor order. If a setter throws, the properties already written stay
                // written and the result is false.
                if(c == null || vals == null || c.Count != vals.Length) return false;
                object o = list[nodeID];
                for(int n = 0; n < c.Count; n ++) {
                    PropertyDescriptor p = c[n];
                    p.SetValue(o, vals[n]);
                }
            }
            catch {
                return false;
            }
            return true;
        }
        protected PropertyDescriptor GetPropertyDescriptorByColumnID(IList lst, object columnID) {
            if(list == null) return null;
			if(columnID == null) return null;
            // Column ids are mapped to property names by the data helper before the descriptor
            // lookup by name, which is case-sensitive.
            string columnName = dataHelper.GetColumnNameByColumnID(columnID);
			return GetPropertyDescriptor(list, columnName);
        }
		#endregion
		#region ITreeListDataEdit Members
		public void Move(TreeListNode source, TreeListNode parent) {
            if(CanMove(source, parent)) {
                dataHelper.MoveTo(source, parent);
            }
		}

		protected PropertyDescriptorCollection GetPropertyCollection(IList lst) {
			if(lst != null) {
				if(lst is ITypedList) return (lst as ITypedList).GetItemProperties(null);
				if(lst.Count > 0) {
					PropertyDescriptorCollection pd = TypeDescriptor.GetProperties(lst[0]);
					if(pd == null || pd.Count == 0) return null;
					return pd;
				}
			}
			return null;
		}
		protected PropertyDescriptor GetPropertyDescriptor(IList lst, string columnName) {
			PropertyDescriptorCollection pd = GetPropertyCollection(lst);
			if(pd == null) return null;
            return pd.Find(columnName, false);
		}
        public void CreateNodes(TreeListNode parent) {
            // BeginUpdate and EndUpdate bracket the rebuild, and the finally block keeps the
            // update count balanced if node creation throws.
            dataHelper.BeginUpdate();
            try {
                dataHelper.ClearNodes();
				CreateAllNodes();
            } finally {
                dataHelper.EndUpdate();
            }
        }
        public void CreateAllNodes() {
            if(list == null) return;
            PropertyDescriptor key = GetPropertyDescriptor(list, dataHelper.KeyFieldName);
            PropertyDescriptor parentKey = GetPropertyDescriptor(list, dataHelper.ParentFieldName);
            if(key == null || parentKey == null) {
                CreateRootNodes();
                return;
            }
            // Maps each key value to its node. The first pass can only attach an item to a parent
            // that appears earlier in the list. Items whose parent is not found yet become roots,
            // are collected in nsWithoutParent, and are re-parented in the second pass.
            Hashtable nsByValue = new Hashtable();
            ArrayList nsWithoutParent = new ArrayList();
            object keyVal, parentVal;
            TreeListNode n;
            int emptyIdx = 0;
            for(int i = 0; i < list.Count; i ++) {
                object o = list[i];
                keyVal = GetNodeValue(o, key);
                // Null or empty-text keys get the numbers 0, 1, 2 and so on in order. A key value
                // that appears twice makes Hashtable.Add throw.
                if(keyVal == null || keyVal.ToString() == "") keyVal = emptyIdx ++;
                parentVal = GetParentNodeValue(o, parentKey);
                TreeListNode nParent = nsByValue[parentVal] as TreeListNode;
                if(nParent != null) n = dataHelper.CreateNode(i, nParent);
                else {
                    n = dataHelper.CreateNode(i, null); // root node
                    nsWithoutParent.Add(n);
                }
                nsByValue.Add(keyVal, n);
            }
            // Example: A(key 1, parent 0), B(2, 1), C(3, 4), D(4, 1). The first pass makes A and C
            // roots and puts B and D under A. This pass then finds D for C's parent 4 and moves C
            // under D, while A stays a root.
            for(int k = nsWithoutParent.Count - 1; k >= 0; k --) {
                TreeListNode nParent, nCurrent = nsWithoutParent[k] as TreeListNode;
                // Unlike the first pass, a null parent value is not replaced by RootValue here, so
                // that item stays a root.
                object nParentVal = GetNodeValue(list[nCurrent.Id], parentKey);
                nParent = nParentVal == null ? null : nsByValue[nParentVal] as TreeListNode;
                if(nParent != null) dataHelper.MoveTo(nCurrent, nParent);
            }
        }
        protected virtual void CreateRootNodes() {
            for(int i = 0; i < list.Count; i ++)
                dataHelper.CreateNode(i, null);
        }
        public bool CanAdd(TreeListNode parent) {
            if(list is IBindingList)
                return ((IBindingList)list).AllowNew;
            // A plain list can only add items when it has at least one, because AddNewListItem
            // copies the type of list[0].
            return list.Count > 0;
        }
        public bool CanMove(TreeListNode source, TreeListNode parent) {
            return true;
        }
        public bool CanRemove(TreeListNode node) {
            return !(list is IBindingList) || ((IBindingList)list).AllowRemove;
        }
        public bool CanClear() {
            return true;
        }
        public bool CanPopulate(PropertyDescriptor p) {
            return true;
        }
		public string GetErrorText(int nodeID) {
			return null;
		}
		public string GetColumnErrorText(int nodeID, object columnID) {
			return null;
		}

        public TreeListNode Append(TreeListNode parent) {
            object obj = AddNewListItem(parent);
            if(obj != null)
                return dataHelper.CreateNode(list.Count - 1, parent);
            return null;
        }
        public void Remove(TreeListNode node) {
            if(CanRemove(node)) {
                // The list item goes first, then the node whose Id indexed it.
                if(list != null) list.RemoveAt(node.Id);
                dataHelper.DeleteNode(node);
            }
        }
        public void Clear() {
            if(CanClear()) {
                if(list != null) list.Clear();
                dataHelper.ClearNodes();
            }
        }
        private object AddNewListItem(TreeListNode parent)
		{
			object obj = null;
			if (CanAdd(parent)) 
			{
				if (this.list is IBindingList) 
				{
					obj = (this.list as IBindingList).AddNew();
				} 
				else 
				{
					// CanAdd has already made sure a plain list has an item. The new object is
					// made with the parameterless constructor of list[0]'s runtime type, and any
					// failure there returns null, so no node is appended.
					object fItem = this.list[0];					
					try 
					{
						obj = Activator.CreateInstance(fItem.GetType());
						if (obj == null) 
						{ 
							return null;
						}
						this.list.Add(obj);
					} 
					catch 
					{ 
						return null;
					}
				}
			}
			return obj;
		}
		#endregion
        private object GetNodeValue(object nodeItems, PropertyDescriptor p) {
            object val = null;
            if(p != null && nodeItems != null) 
                val = p.GetValue(nodeItems);
            return val;
        }
        private object GetParentNodeValue(object nodeItems, PropertyDescriptor p) {
            object result = null;
            try {
                result = GetNodeValue(nodeItems, p);
            }
            finally {
                // A null parent value becomes the helper's RootValue, so items without a parent
                // are looked up under that value.
                if(result == null ) result = dataHelper.RootValue;
            }
            return result;
        }
    }
    #endregion
}
