/*
 * Exception that carries a list of parse error or warning messages rather than a single text, and
 * renders all of them in ToString.
 */
using System;
using System.Collections;

namespace GalvaVik.Designer.ImlParser {
    [Serializable]
    public class ImlParseException : System.Exception, System.Runtime.Serialization.ISerializable 
    {
        private IList errorOrWarnMessages;
    
        public ImlParseException(IList errorOrWarnMessages) : base()
        {
            this.errorOrWarnMessages = errorOrWarnMessages;
        }
    
        /// <summary>
        /// A single message is wrapped in a one-item list so that GetErrorOrWarnMessages and
        /// ToString treat both constructors alike; the base Message stays at its default.
        /// </summary>
        public ImlParseException(string message) : base()
        {
            this.errorOrWarnMessages = new ArrayList();
            this.errorOrWarnMessages.Add(message);
        }
    
        public IList GetErrorOrWarnMessages()
        {
            return errorOrWarnMessages;
        }

        public override string ToString()
        {
            string result = "";
            // With two messages the result is a count line, a blank line, then one message per
            // line; an empty list yields an empty string.
            if (errorOrWarnMessages.Count != 0) {
                result = "" + errorOrWarnMessages.Count + " error or warning messages\n";
                IEnumerator iter = errorOrWarnMessages.GetEnumerator();
                while (iter.MoveNext()) {
                    object parseMsg = iter.Current;
                    result += "\n" + parseMsg;
                }
            }
            return result;
        }
    }
}
