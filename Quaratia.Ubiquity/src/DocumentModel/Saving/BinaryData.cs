namespace Quaratia.Ubiquity.DocumentModel.Saving {
	/// <summary>
	/// This class is used to save arbitrary data to streams.  It is a Saveable object
	/// because a Stream can't be.
	/// </summary>
	public class BinaryData : Saveable
	{
		private System.IO.Stream _Data;

		/// <summary>
		/// The stream is held as given and is not copied or read here, so its position and lifetime
		/// stay with the caller.
		/// </summary>
		public BinaryData(System.IO.Stream data, DocumentPersistenceContext ctx) :
			base(ctx)
		{
			this._Data = data;
		}

		public System.IO.Stream Data
		{
			set
			{
				_Data = value;
			}
			get
			{
				return _Data;
			}
		}
	}
}
