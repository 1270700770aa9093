/*
 * Internal enumeration of three service column fields: key, parent and image index.
 */
namespace DevExpress.XtraTreeList
{
	internal enum ServiceColumnEnum
	{
		KeyFieldName,
		ParentFieldName,
		ImageIndexFieldName
	}    
}
