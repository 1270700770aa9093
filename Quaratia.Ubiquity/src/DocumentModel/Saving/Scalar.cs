namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	using System;
	using Quaratia.Ubiquity.DocumentModel.Saving;

	/// <summary>
	/// A <see cref="Keyable"/> subclass which represents a "scalar" or single value of some
	/// <see cref="ScalarType"/>.
	/// </summary>
	public class Scalar : Keyable
	{
		/// <summary>
		///  ctor.
		/// </summary>
		public Scalar(ScalarType type, string val, DocumentPersistenceContext ctx) : base(ctx)
		{
			_Type = type;
			switch (type)
			{
				case ScalarType.Double:
					// The parsing uses the current culture, as does the ToString() used when
					// saving. A number saved as "1,5" under one culture does not read back as 1.5
					// under another.
					_Value = Double.Parse(val);
					break;
				case ScalarType.Single:
					_Value = Single.Parse(val);
					break;
				case ScalarType.Integer:
					_Value = Int32.Parse(val);
					break;
				case ScalarType.String:
					_Value = val;
					break;
				default:
					throw new InvalidOperationException("Invalid Scalar Type used.");
			}
		}
		
		/// <summary>
		/// ctor.
		/// </summary>
		public Scalar(string val, DocumentPersistenceContext ctx) : base(ctx)
		{
			_Type = ScalarType.String;
			// A null string becomes "" so that KeyValue is never null and hashing works.
			_Value = (val == null) ? "" : val;
		}

		/// <summary>
		/// ctor.
		/// </summary>
		public Scalar(int val, DocumentPersistenceContext ctx) : base(ctx)
		{
			_Type = ScalarType.Integer;
			_Value = val;
		}

		/// <summary>
		/// ctor.
		/// </summary>
		public Scalar(float val, DocumentPersistenceContext ctx) : base(ctx)
		{
			_Type = ScalarType.Single;
			_Value = val;
		}

		/// <summary>
		/// ctor.
		/// </summary>
		public Scalar(double val, DocumentPersistenceContext ctx) : base(ctx)
		{
			_Type = ScalarType.Double;
			_Value = val;
		}
	
		/// <summary>
		/// Returns the <see cref="Value"/> of this scalar.
		/// </summary>
		public object Value
		{
			get
			{
				return _Value;
			}
		}
		
		/// <summary>
		/// Returns the type of this scalar.
		/// </summary>
		public ScalarType Type
		{
			get
			{
				return _Type;
			}
		}
	
		/// <summary>
		/// Override from <see cref="Keyable.KeyValue"/>; returns the normal value of the scalar.
		/// </summary>
		protected override object KeyValue
		{
			get
			{
				// The key is the boxed value, so an Integer 1 and a Double 1 are different
				// dictionary keys.
				return this.Value;
			}
		}

		/// <summary>
		/// private.
		/// </summary>
		private object _Value;

		/// <summary>
		/// private.
		/// </summary>
		private ScalarType _Type;
	}
}
