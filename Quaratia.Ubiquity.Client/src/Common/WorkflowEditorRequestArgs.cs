using System;
using Quaratia.Ubiquity.DocumentModel;

namespace Quaratia.Ubiquity.Client.Common
{
	/// <summary>
	/// args for a Workflow Editor request.
	/// </summary>
	public class WorkflowEditorRequestArgs : EventArgs
	{
        private PersistableObject _RequestObject = null;

        /// <summary>
        /// main constructor for this class
        /// </summary>
        /// <param name="pObj">the requestobject</param>
        public WorkflowEditorRequestArgs(PersistableObject pObj)
        {
            // Stored as given with no null check, so handlers may receive a null RequestObject.
            _RequestObject = pObj;
        }

        /// <summary>
        /// Read-only, so every handler of one request sees the same object.
        /// </summary>
        public PersistableObject RequestObject { get { return _RequestObject; } }
    }
}
