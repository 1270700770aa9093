using System;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// args for the ObjectNameChange event
	/// </summary>
	public class ObjectNameChangedEventArgs : EventArgs
	{
        private DocumentModel.PersistableObject _ObjectChanged = null;
        
        /// <summary>
        /// main constructor for this class
        /// </summary>
        /// <param name="pObj">the object being changed</param>
        public ObjectNameChangedEventArgs(DocumentModel.PersistableObject pObj)
        {
            // Stored as given; the args carry only the object, so handlers read its new name from
            // it.
            _ObjectChanged = pObj;
        }

        /// <summary>
        /// Read-only; this is raised after the change, unlike ObjectNameChangeRequestArgs.
        /// </summary>
        public DocumentModel.PersistableObject ObjectChanged { get { return _ObjectChanged; } }
    }
}
