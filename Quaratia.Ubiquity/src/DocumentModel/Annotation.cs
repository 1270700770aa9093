/*
 * Holds the name, label and typed property values that a document attaches to one persistable
 * object. Values are stored as strings keyed by PropertyName objects taken from the document's
 * property key for the annotated object's PropertyIdentifier, so every read and write goes through
 * EffectivePropertyKey. Setting a value raises Changed, and setting Label raises LabelChanged with
 * the annotated object as sender, which the owning PersistableDocument relays as
 * AnnotationLabelChanged. Copy moves an annotation into another document by remapping its values
 * to that document's property names.
 */
using System;
using System.Text.RegularExpressions;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
    public class Annotation : PersistableObject
    {
        //==========================================================================
        //  Events
        //==========================================================================
        private EventHandler _Changed;
        private EventHandler _LabelChanged;

        public event EventHandler Changed
        {
            add
            {
                _Changed += value;
            }
            remove
            {
                _Changed -= value;
            }
        }

        public event EventHandler LabelChanged
        {
            add
            {
                _LabelChanged += value;
            }
            remove
            {
                _LabelChanged -= value;
            }
        }

        //==========================================================================
        //  Private Raising routines
        //==========================================================================
        private void OnChanged(EventArgs e)
        { 
            if (_Changed != null) 
                _Changed(this, e);
        }

        private void OnLabelChanged(EventArgs e)
        {
            // The sender is the annotated object rather than this annotation;
            // PersistableDocument.Annotation_LabelChanged casts the sender to PersistableObject
            // and relies on this.
            if (_LabelChanged != null) 
                _LabelChanged(_AnnotatedObject, e);
        }
        
        /// <summary>
        /// Set by the first constructor, by Copy or by Load; the Guid constructor leaves it null
        /// until Load runs, so EffectivePropertyKey cannot be used before then.
        /// </summary>
        private PersistableObject  _AnnotatedObject;
        private string _Name = "";
        private string _Label = "?";

        /// <summary>
        /// Keys are PropertyName objects belonging to one document's key, not plain strings, which
        /// is why Copy remaps them.
        /// </summary>
        private System.Collections.Hashtable _Values = new System.Collections.Hashtable();

        public Annotation(PersistableDocument doc, PersistableObject annotatedObject) 
            : base(doc)
        {
            _AnnotatedObject = annotatedObject;
        }

        public Annotation(PersistableDocument doc, Guid id) : base(doc, id) {
        }

        //==========================================================================
        //  Public Methods
        //==========================================================================
        public virtual Annotation Copy(PersistableDocument newDoc, PersistableObject pObj) {
            Annotation newAnn = CopyToDocument(newDoc) as Annotation;
            // Must be set before EffectivePropertyKey is read below, because the key is found from
            // this object's PropertyIdentifier.
            newAnn._AnnotatedObject = pObj;
            newAnn._Name = _Name;
            newAnn._Label = _Label;
            newAnn._Values = new System.Collections.Hashtable();

            DocumentPropertyKey newKey = newAnn.EffectivePropertyKey;
            if (newKey != null) {
                // Each old value is read by name through this annotation's key and stored under
                // the new key's PropertyName; a property the new key does not define is dropped,
                // e.g. a value for "Size" survives only if the target key also defines "Size".
                foreach (PropertyName oldPropName in _Values.Keys) {
                    if (newKey.IsPropertyDefined(oldPropName.Name)) {
                        PropertyName newPropName = newKey.GetPropertyName(oldPropName.Name);
                        newAnn._Values.Add(newPropName, GetPropertyValue(oldPropName.Name));
                    }
                }
            }
            return newAnn;
        }

        public static bool IsValidName(string newName) {
            // The pattern can match zero characters, so Match succeeds at position 0 and stops at
            // the first disallowed character; comparing lengths tests the whole string, e.g.
            // "ab-c" matches "ab" (2 ≠ 4, false) and "" gives 0 = 0, true.
            Match match = _ValidNameRegex.Match(newName);
            return match.Length == newName.Length;
        }

        public override void Save(DocumentSavingContext.ObjectSavingContext ctx) {
            ctx.SaveEntry("name", _Name);
            ctx.SaveEntry("label", _Label);
            ctx.SaveEntry("annotated-object", new ObjectReference(_AnnotatedObject, ctx.DocumentContext));
            KeyedDictionary keyDict = new KeyedDictionary(ctx.DocumentContext);
            ctx.SaveEntry("values", keyDict);
            foreach (Object pName in _Values.Keys) {
                // Each value is saved as a reference to its PropertyName object plus the value's
                // string form, so Load can map it back to the same key object.
                keyDict.SaveEntry(new ObjectReference(pName as PersistableObject, ctx.DocumentContext), new Scalar(_Values[pName].ToString(), ctx.DocumentContext));
            }
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx) {
            _Name = ((Scalar) ctx.GetEntry("name")).Value.ToString();
            _Label = ((Scalar) ctx.GetEntry("label")).Value.ToString();
            _AnnotatedObject = ((ObjectReference) ctx.GetEntry("annotated-object")).ReferredObject;

            KeyedDictionary keyDict = (KeyedDictionary) ctx.GetEntry("values");
            foreach (Keyable key in keyDict.Keys) {
                // The Hashtable indexer is used, so a repeated key keeps the last value; no
                // Changed event is raised while loading.
                _Values[((ObjectReference)key).ReferredObject as PropertyName] = (string) ((Scalar)keyDict.GetEntry(key)).Value;
            }
        }

        //==========================================================================
        //  Exposed Properties
        //==========================================================================
        public string Name {
            get { return _Name; }
            set { _Name = value; }
        }

        public string Label {
            get { return _Label; }
            set {
                // LabelChanged is raised on every assignment, even when the value is unchanged.
                _Label = value;
                OnLabelChanged(EventArgs.Empty);
            }
        }

        public override string TypeName {
            get { return "Quaratia:Annotation"; }
        }

        public PersistableObject AnnotatedObject {
            get { return _AnnotatedObject; }
        }

        //==========================================================================
        //  Public Methods
        //==========================================================================
        public void SetPropertyValue(string propertyName, string propertyValue) {
            // A name not defined in the effective key, or a string that fails
            // DocumentData.DataIsOfType for the property's declared type, throws
            // DocumentPropertyException and leaves _Values unchanged.
            if (!EffectivePropertyKey.IsPropertyDefined(propertyName)) 
                throw new DocumentPropertyException("You cannot add a property value for a property name that has not been defined.");

            DocumentDataType propertyType = EffectivePropertyKey.GetPropertyDataType(propertyName);
            if (!DocumentData.DataIsOfType(propertyValue, propertyType))
                throw new DocumentPropertyException("The property value is not of the proper type.");

            PropertyName propName = EffectivePropertyKey.GetPropertyName(propertyName);
            _Values[propName] = propertyValue;
            OnChanged(EventArgs.Empty);
        }

        public string GetPropertyValue(string propertyName) {
            // An undefined name yields an empty string, while a defined name with no stored value
            // yields null from the Hashtable lookup.
            if (!EffectivePropertyKey.IsPropertyDefined(propertyName))
                return "";
            if (_Values != null)  {
                PropertyName propName = EffectivePropertyKey.GetPropertyName(propertyName);
                return (string) _Values[propName];
            }
            return "";
        }

        //==========================================================================
        //  EffectivePropertyKey
        //      This is the PropertyKey that applies to the annotated object
        //==========================================================================
        public DocumentPropertyKey EffectivePropertyKey {
            get {
                // GetPropertyKey creates and registers a key when none exists for this identifier,
                // so reading this property can add a key to the containing document.
                return ContainingDocument.GetPropertyKey(_AnnotatedObject.PropertyIdentifier);
            }
        }

        //==========================================================================
        //  ValidNameRegex
        //      This regular expression is used for verifying whether or not a name
        //  is valid
        //==========================================================================
        private static Regex _ValidNameRegex = new Regex("[ a-zA-Z_0-9]*", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.Singleline);
    }
}
