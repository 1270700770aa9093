using System;

namespace Quaratia.Ubiquity.DocumentModel.Saving
{
	/// <summary>
	/// Names the parameter types of a constructor by which the class can be built.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
	public class PersistableConstructorAttribute : Attribute
	{
		private Type[] _ParameterTypes;

		public PersistableConstructorAttribute(Type[] parameterTypes)
		{
			_ParameterTypes = parameterTypes;
		}

		public Type[] ParameterTypes
		{
			get
			{
				return _ParameterTypes;
			}
		}
	}
}
