/*
 * Provides static HTML helpers: one turns a Color into a "#RRGGBB" string, and another strips
 * script, object and base tags and on-prefixed attributes from markup with a fixed sequence of
 * regex replacements.
 */
using System;
using System.Drawing;
using System.Security.Cryptography;
using System.Text.RegularExpressions;

namespace Quaratia.Ubiquity
{
    public class HtmlFunctions
    {
   
        private HtmlFunctions()
        {}

        public static string GetHexRgbValue( Color color )
        {
            // Each channel is two uppercase hex digits and alpha is dropped, so R=255, G=128, B=0
            // gives "#FF8000".
            return string.Format("#{0:X2}{1:X2}{2:X2}",color.R, color.G, color.B);
        }
        
        public static string CleanHtml( string html )
        {
            string results;
            
            Regex re = new Regex("<script[^>]*>.*?</script>",RegexOptions.IgnoreCase | RegexOptions.Singleline);
            results = re.Replace(html, "");
            
            re = new Regex("<object[^>]*>.*?</object>",RegexOptions.IgnoreCase | RegexOptions.Singleline);
            results = re.Replace(results, "");

            re = new Regex("<object[^>]*>",RegexOptions.IgnoreCase | RegexOptions.Singleline);
            results = re.Replace(results, "");

            // The group keeps the non-letter character before "on", so " onclick='x'" becomes " ".
            // The quoted form runs first so a quoted value is removed whole; the next pass removes
            // an unquoted value up to the next space.
            re = new Regex("([^a-z])on[a-z_0-9]+=[\"'][^\"]+[\"']",RegexOptions.IgnoreCase);
            results = re.Replace(results, @"$1");             

            re = new Regex("([^a-z])on[a-z_0-9]+=[^ ]+",RegexOptions.IgnoreCase);
            results = re.Replace(results, @"$1");   

            re = new Regex("<base[^>]*>",RegexOptions.IgnoreCase | RegexOptions.Singleline);
            results = re.Replace(results, "");

            return results;
        }
    }
}
