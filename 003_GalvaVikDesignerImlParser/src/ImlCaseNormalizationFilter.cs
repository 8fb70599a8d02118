/*
 * Converts tag names and attribute names on each tag token to one case, upper or lower, using
 * invariant-culture rules so the result does not depend on the machine's locale. Tokens are
 * changed in place and the same list object is returned, so a caller holding the input list sees
 * the new names too. Attribute dictionaries are replaced by new sorted ones from
 * ImlParserUtil.ConvertTo. Attribute values and passthrough text keep their case.
 */
using System.Globalization;
using System.Collections;

namespace GalvaVik.Designer.ImlParser {
    public class ImlCaseNormalizationFilter : IImlTokenFilter 
    {
        private bool toUpperCase = true;
    
        public ImlCaseNormalizationFilter(bool toUpperCase)
        {
            this.toUpperCase = toUpperCase;
        }
    
        public IList Apply(IList tokenList)
        {
            IList retVal = tokenList;
            
            foreach (ImlToken curToken in tokenList) {
                switch (curToken.type) {
                    case ImlToken.ImlTokenTypes.EmptyTag:
                    case ImlToken.ImlTokenTypes.StartFullTag:
                        if(toUpperCase) {
                            curToken.prefixedName = curToken.prefixedName.ToUpper(CultureInfo.InvariantCulture);
                            // Two attribute names that differ only in case, such as id and ID,
                            // collide after conversion, and the SortedList.Add inside ConvertTo
                            // then throws.
                            curToken.attributes = ImlParserUtil.ConvertTo(curToken.attributes, true);
                        } else {
                            curToken.prefixedName = curToken.prefixedName.ToLower(CultureInfo.InvariantCulture);
                            curToken.attributes = ImlParserUtil.ConvertTo(curToken.attributes, false);
                        }
                        break;
                    case ImlToken.ImlTokenTypes.EndFullTag:
                        if(toUpperCase) {
                            curToken.prefixedName = curToken.prefixedName.ToUpper(CultureInfo.InvariantCulture);
                        } else {
                            curToken.prefixedName = curToken.prefixedName.ToLower(CultureInfo.InvariantCulture);
                        }
                        break;
                    case ImlToken.ImlTokenTypes.PassthroughText:
                        break;
                    default:
                        break;
                }
            }
            
            return retVal;
        }
    }
}
