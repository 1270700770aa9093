using System;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// args for the ObjectNameChangeRequest event
	/// </summary>
	public class ObjectNameChangeRequestArgs : EventArgs
	{
        private DocumentModel.PersistableObject _ObjectToChange  =null;
        private string                          _NewName         = null;
        private bool                            _Abort           = false;
        
        /// <summary>
        /// main constructor for this class
        /// </summary>
        /// <param name="pObj">the object being changed</param>
        /// <param name="newName">new name proposed for the object</param>
        public ObjectNameChangeRequestArgs(DocumentModel.PersistableObject pObj, string newName)
        {
            _ObjectToChange = pObj;
            _NewName = newName;
            // Every request starts allowed; a handler must set Abort to true to cancel.
            _Abort = false;
        }

        public DocumentModel.PersistableObject ObjectToChange 
            { get { return _ObjectToChange; } }
        /// <summary>
        /// Read-only, so a handler can veto the proposed name but not replace it.
        /// </summary>
        public string NewName 
            { get { return _NewName; } }
        /// <summary>
        /// Writable so handlers can cancel; any handler may reset it, so the last value set wins.
        /// </summary>
        public bool Abort 
            { get { return _Abort; } set { _Abort = value; } }
        
    }
}
