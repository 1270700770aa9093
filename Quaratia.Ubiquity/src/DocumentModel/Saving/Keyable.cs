namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	
	/// <summary>
	/// The base class for <see cref="Saveable"/> objects which are designed to have a main value which can be
	/// used to determine their equality and/or inequality.
	/// </summary>
	public abstract class Keyable : Saveable
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public Keyable(DocumentPersistenceContext ctx) : base(ctx)
		{
		}

		/// <summary>
		/// Evaluation vs. another <see cref="Keyable"/> (the current instance is the first).
		/// </summary>
		public override bool Equals(object o)
		{
			Keyable other = o as Keyable;
			if (other == null)
				return false;
			// Equality depends only on KeyValue. For example, Scalar(1) and Scalar(1.0) are not
			// equal, because a boxed int does not equal a boxed double.
			return other.KeyValue.Equals(this.KeyValue);
		}
		
		/// <summary>
		/// Returns the hashcode of the <see cref="KeyValue"/>.
		/// </summary>
		public override int GetHashCode()
		{
			// KeyValue must never be null, or this throws. Scalar maps a null string to "" for
			// this reason.
			return this.KeyValue.GetHashCode();
		}

		/// <summary>
		/// Abstract; returns a value which specifies the 'value' of the object,
		/// which should be the basis the <see cref="Equals(object)"/> method uses.
		/// </summary>
		protected abstract object KeyValue
		{
			get;
		}
	}
}
