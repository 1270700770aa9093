/*
 * Checks whether a string value fits a document data type. The Text, Date, Number and SelectList
 * cases all return true for any value, and any other type value returns false.
 */
namespace Quaratia.Ubiquity.DocumentModel
{
	public class DocumentData
	{
		/// <summary>
		/// The constructor is private, so the class is used only through its static methods.
		/// </summary>
		private DocumentData()
		{
		}
		public static bool DataIsOfType(string value, DocumentDataType type) 
		{
			switch( type )
			{
				case DocumentDataType.Text:
				{
					return DataIsText(value);
				}
				case DocumentDataType.Date:
				{
					return DataIsDate(value);
				}
				case DocumentDataType.Number:
				{
					return DataIsNumber(value);
				}
				case DocumentDataType.SelectList:
				{
					return true;
				}
				default:
					return false;
			}
		}
		public static bool DataIsText(string value)
		{
			return true;
		}
		public static bool DataIsDate(string value)
		{
			return true;
		}
		public static bool DataIsNumber(string value)
		{
			return true;
		}
	}
}
