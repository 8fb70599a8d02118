using System;
using System.Collections;

namespace GalvaVik.Designer.ImlParser {
    [Serializable]
    public class ImlParseException : System.Exception, System.Runtime.Serialization.ISerializable 
    {
        private IList errorOrWranMessages;
    
        public ImlParseException(IList errorOrWranMessages) : base()
        {
            this.errorOrWranMessages = errorOrWranMessages;
        }
    
        public ImlParseException(string message) : base()
        {
            this.errorOrWranMessages = new ArrayList();
            this.errorOrWranMessages.Add(message);
        }
    
        public IList GetErrorOrWarnMessages()
        {
            return errorOrWranMessages;
        }

        public override string ToString()
        {
            string result = "";
            if (errorOrWranMessages.Count != 0) {
                result = "" + errorOrWranMessages.Count + " error or warning messages\n";
                IEnumerator iter = errorOrWranMessages.GetEnumerator();
                while (iter.MoveNext()) {
                    object parseMsg = iter.Current;
                    result += "\n" + parseMsg;
                }
            }
            return result;
        }
    }
}
