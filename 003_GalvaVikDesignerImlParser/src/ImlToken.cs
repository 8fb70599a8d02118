/*
 * Describes one lexer token: its kind, its text, its tag name and attributes when it is a tag, and
 * the line and column where it starts in the source.
 */
using System.Collections;

namespace GalvaVik.Designer.ImlParser {
    public class ImlToken 
    {
        public enum ImlTokenTypes : int{
            PassthroughText, EmptyTag, StartFullTag, EndFullTag
        }
    
        public ImlTokenTypes type;
    
        /// <summary>
        /// Starts empty rather than null, so the comment filter can join text tokens with +=
        /// without a null check.
        /// </summary>
        public string text = "";

        /// <summary>
        /// Tag name including any prefix, such as GEN:C. The comment filter compares it against
        /// comment tag names, and the normalization filter changes its case.
        /// </summary>
        public string prefixedName;

        public int beginLine;
        public int beginColumn;

        public IDictionary attributes;
    
        /// <summary>
        /// Strips one leading quote and, when present, the trailing quote of the same kind: "abc"
        /// and "abc both give abc, 'x' gives x, and abc" stays unchanged because the quote is not
        /// first. A lone " becomes an empty string.
        /// </summary>
        public static string RemoveBeginEndQuot(string attrVal)
        {
            string retVal = attrVal;
            // remove first and last character if they are quotation mark
            int indexOfBeginQuot = attrVal.IndexOf('"');
            if (indexOfBeginQuot == 0)
            {
                retVal = attrVal.Substring(1, attrVal.Length - 1);
                int indexOfEndQuot = retVal.LastIndexOf('"');
                if (indexOfEndQuot >= 0 && indexOfEndQuot == retVal.Length - 1)
                    retVal = retVal.Substring(0, indexOfEndQuot);
                return retVal;
            }

            indexOfBeginQuot = attrVal.IndexOf('\'');
            if (indexOfBeginQuot == 0)
            {
                retVal = attrVal.Substring(1, attrVal.Length - 1);
                int indexOfEndQuot = retVal.LastIndexOf('\'');
                if (indexOfEndQuot >= 0 && indexOfEndQuot == retVal.Length - 1)
                    retVal = retVal.Substring(0, indexOfEndQuot);
                return retVal;
            }

            return retVal;
        }
    
        public void Print()
        {
            System.Console.Out.WriteLine("******");
            System.Console.Out.WriteLine("[" + type.ToString() + ", line = " + beginLine + " column = " + beginColumn + "]");
            System.Console.Out.WriteLine("IML Token text (excluding [])[" + text + "]");
            System.Console.Out.WriteLine("******");
        }
        
    }
}
