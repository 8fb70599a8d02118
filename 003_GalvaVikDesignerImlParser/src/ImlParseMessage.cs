/*
 * Pairs an error text with the token it concerns and formats both for display, including the
 * token's text, line and column when a token is set.
 */
using System.Text;

namespace GalvaVik.Designer.ImlParser
{
    public class ImlParseMessage 
    {
        public string rawErrorMessage;

        public ImlToken token;

        public ImlParseMessage()
        {
        }
    
        public override string ToString()
        {
            StringBuilder result = new StringBuilder();
            // Without a token no position is known, so only the raw message is printed inside the
            // braces.
            if (token != null) {
                result.Append("ImlParseMessage for " + token.text + "{\n");
                result.Append("lineNumber = " + token.beginLine + "\n");
                result.Append("columnNumber = " + token.beginColumn + "\n");
            } else {
                result.Append("ImlParseMessage{\n");
            }
            result.Append("rawErrorMessage = " + rawErrorMessage + "\n");
            result.Append("}\n");

            return result.ToString();
        }

    }
}
