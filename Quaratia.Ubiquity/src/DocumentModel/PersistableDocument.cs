/*
 * A document that keeps one Annotation per annotated object and one DocumentPropertyKey per
 * property identifier, and saves and loads both tables. Annotations created by Annotate or
 * attached by AddAnnotation are subscribed to through their LabelChanged event, which the document
 * re-raises as AnnotationLabelChanged carrying the annotated object. A document built without an
 * id annotates itself, and its Name lives in that annotation. Property keys are created on demand
 * by GetPropertyKey, which Annotation.EffectivePropertyKey calls.
 */
using System;
using System.Collections;
using Quaratia.Ubiquity.DocumentModel;
using Quaratia.Ubiquity.DocumentModel.Saving;

namespace Quaratia.Ubiquity.DocumentModel
{
    public abstract class PersistableDocument : PersistableObject
    {
        //======================================================================
        //  Events
        //======================================================================
        private EventHandler _NameChanged;
        private AnnotationEventHandler _AnnotationAdded;
        private AnnotationEventHandler _AnnotationRemoved;
        private AnnotationEventHandler _AnnotationLabelChanged;

        public event EventHandler NameChanged {
            add {
                _NameChanged += value;
            }
            remove {
                _NameChanged -= value;
            }
        }

        public event AnnotationEventHandler AnnotationAdded {
            add {
                _AnnotationAdded += value;
            }
            remove {
                _AnnotationAdded -= value;
            }
        }
        
        public event AnnotationEventHandler AnnotationRemoved {
            add {
                _AnnotationRemoved += value;
            }
            remove {
                _AnnotationRemoved -= value;
            }
        }

        public event AnnotationEventHandler AnnotationLabelChanged {
            add {
                _AnnotationLabelChanged += value;
            }
            remove {
                _AnnotationLabelChanged -= value;
            }
        }

  
        //======================================================================
        //  Raising methods
        //======================================================================
        protected virtual void OnNameChanged(EventArgs e) {
            if (_NameChanged != null)
                _NameChanged(this, e);
        }

        protected virtual void OnAnnotationAdded(AnnotationEventArgs e) {
            if (_AnnotationAdded != null)
                _AnnotationAdded(this, e);
        }

        protected virtual void OnAnnotationRemoved(AnnotationEventArgs e) {
            if (_AnnotationRemoved != null) 
                _AnnotationRemoved(this, e);
        }

        protected virtual void OnAnnotationLabelChanged(AnnotationEventArgs e) {
            if (_AnnotationLabelChanged != null)
                _AnnotationLabelChanged(this, e);
        }

  
        private Hashtable _Annotations = new Hashtable();
        private Hashtable _PropertyKeyHash = new Hashtable();

        /// <summary>
        /// This constructor does not annotate the document, so Name depends on Load supplying the
        /// document's own annotation first.
        /// </summary>
        protected PersistableDocument(Guid id) : base(null, id){
        }

        protected PersistableDocument() : base(null) {
            // The document's own annotation holds its Name; without it the Name getter and setter
            // would dereference a null annotation.
            Annotate(this);
        }

        public string Name {
            get {
                return GetAnnotation(this).Name;
            }
            set {
                GetAnnotation(this).Name = value;
                OnNameChanged(EventArgs.Empty);
            }
        }


        public Annotation Annotate(PersistableObject pObj) {
            // Repeated calls for the same object return the existing annotation instead of
            // creating another.
            if (IsAnnotated(pObj)) return GetAnnotation(pObj);
            Annotation ann = new Annotation(this, pObj);
            AddAnnotation(pObj, ann);
            return ann;
        }

        public void AddAnnotation(PersistableObject pObj, Annotation ann) {
            ann.LabelChanged += new EventHandler(Annotation_LabelChanged);
            // The indexer replaces any annotation already stored for pObj; AnnotationAdded is
            // raised either way.
            _Annotations[pObj] = ann;
            OnAnnotationAdded(new AnnotationEventArgs(pObj));
        }

        public void RemoveAnnotation(PersistableObject pObj) {
            // AnnotationRemoved is raised only when an entry was actually present.
            if (_Annotations.ContainsKey(pObj)) {
                _Annotations.Remove(pObj);
                OnAnnotationRemoved(new AnnotationEventArgs(pObj));
            }
        }


        public void CopyPropertyKeys(PersistableDocument newDoc) {
            // Each key is copied into newDoc under the same identifier; Hashtable.Add throws if
            // newDoc already holds that identifier, for example one created earlier by its
            // GetPropertyKey, so this must run before such keys exist there. Annotation.Copy
            // relies on these keys to remap values.
            foreach (string keyid in _PropertyKeyHash.Keys) {
                DocumentPropertyKey oldKey = (DocumentPropertyKey)_PropertyKeyHash[keyid];
                newDoc._PropertyKeyHash.Add(keyid, oldKey.Copy(newDoc));
            }
        }

        public bool IsAnnotated(PersistableObject pObj) {
            return _Annotations.ContainsKey(pObj);
        }

        public Annotation GetAnnotation(PersistableObject pObj) {
            // Returns null when pObj has no annotation.
            return (Annotation) _Annotations[pObj];
        }

        //==========================================================================
        //  GetPropertyKey
        //      If the key exists, it is returned.  If the key does not exist,
        //      the key will be added and returned.
        //==========================================================================
        public DocumentPropertyKey GetPropertyKey(string propertyIdentifier) {
            if (_PropertyKeyHash.ContainsKey(propertyIdentifier))
                return (DocumentPropertyKey)_PropertyKeyHash[propertyIdentifier];
            DocumentPropertyKey key = new DocumentPropertyKey(this, propertyIdentifier);
            _PropertyKeyHash.Add(propertyIdentifier, key);
            return key;
        }


        public override void Save(DocumentSavingContext.ObjectSavingContext ctx) {
            // Annotations are saved as reference pairs from annotated object to annotation, and
            // property keys as identifier scalars mapped to key references; Load reads the same
            // two entry names.
            KeyedDictionary annDict = new KeyedDictionary(ctx.DocumentContext);
            ctx.SaveEntry("annotations", annDict);
            foreach (PersistableObject pObj in this._Annotations.Keys) {
                annDict.SaveEntry(new ObjectReference(pObj, ctx.DocumentContext),
                    new ObjectReference((Annotation) _Annotations[pObj], ctx.DocumentContext));
            }

            KeyedDictionary pkDict = new KeyedDictionary(ctx.DocumentContext);
            ctx.SaveEntry("property-keys", pkDict);
            foreach (String pkId in _PropertyKeyHash.Keys) {
                pkDict.SaveEntry(new Scalar(pkId, ctx.DocumentContext), 
                    new ObjectReference((DocumentPropertyKey) _PropertyKeyHash[pkId], ctx.DocumentContext));
            }
        }

        public override void Load(DocumentLoadingContext.ObjectLoadingContext ctx) {
            KeyedDictionary annDict = (KeyedDictionary) ctx.GetEntry("annotations");
            foreach (Keyable oKey in annDict.Keys) {
                ObjectReference key = oKey as ObjectReference;
                ObjectReference value = annDict.GetEntry(oKey) as ObjectReference;
                Annotation ann = (Annotation) value.ReferredObject;
                _Annotations[key.ReferredObject] = ann;
                // Event subscriptions are not persisted, so each loaded annotation is subscribed
                // again here to keep AnnotationLabelChanged working.
                ann.LabelChanged += new EventHandler(Annotation_LabelChanged);
            }

            KeyedDictionary pkDict = (KeyedDictionary) ctx.GetEntry("property-keys");
            foreach (Keyable oKey in pkDict.Keys) {
                string key = (string)((Scalar) oKey).Value;
                ObjectReference value = pkDict.GetEntry(oKey) as ObjectReference;            
                // Stored without a cast; GetPropertyKey casts the entry to DocumentPropertyKey
                // when it is read.
                _PropertyKeyHash[key] = value.ReferredObject;
            }
        }
  

        private void Annotation_LabelChanged(object sender, EventArgs e) {
            // The sender is the annotated object, as Annotation.OnLabelChanged passes it, so the
            // event args name the object whose label changed.
            OnAnnotationLabelChanged(new AnnotationEventArgs((PersistableObject) sender));
        }

    }
}
