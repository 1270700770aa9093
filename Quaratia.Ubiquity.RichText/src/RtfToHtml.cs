namespace Quaratia.Ubiquity.RichText
{
    /// <summary>
    /// Turns a rich text panel's RTF into the HTML written into the prototype page. The work is
    /// done by RtfPipe, which gives the text as a fragment (a div) with its formatting as markup
    /// and styles.
    /// </summary>
    public class RtfToHtml
    {
        /// <summary>
        /// Returns the HTML of rtf. The caller passes an empty string as the second argument and
        /// reads nothing back from it, so it is left as it is.
        /// </summary>
        public string rtf2html3(ref string rtf, ref string options)
        {
            return RtfPipe.Rtf.ToHtml(rtf);
        }
    }
}
