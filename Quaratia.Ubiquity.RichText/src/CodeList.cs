/*
 * Pairs a code string with a status string; assigning a CodeList copies both fields.
 */
namespace Quaratia.Ubiquity.RichText
{
    public struct CodeList
    {
        public string Code;
        public string Status;
    }
}
