/*
 * Turns a flat, well-formed token list into a tree of Isd elements. Text tokens become text
 * elements, empty tags become leaf markup elements, and each start tag becomes a markup element
 * holding everything up to its end tag. The top-level loop and the recursive builder share one
 * enumerator, so tokens consumed inside a tag are not seen again at the top level.
 */
using System;
using System.Collections;

namespace GalvaVik.Designer.ImlParser {
    public class IsdElementFactory 
    {

        public IList ConstructDom(IList wellFormedTokenList)
        {
            IList retVal = new ArrayList();
            IEnumerator iter = wellFormedTokenList.GetEnumerator();
            while (iter.MoveNext()) {
                ImlToken curToken = (ImlToken) iter.Current;
                if (curToken.type == ImlToken.ImlTokenTypes.PassthroughText) {
                    retVal.Add(new IsdTextElement(curToken.text));
                } else if (curToken.type == ImlToken.ImlTokenTypes.StartFullTag) {
                    retVal.Add(BuildMarkupRecursive(new IsdMarkupElement(curToken), iter));
                } else if (curToken.type == ImlToken.ImlTokenTypes.EmptyTag) {
                    retVal.Add(new IsdMarkupElement(curToken));
                } else {
                    // An end tag that reaches the top level has no open start tag to close, so the
                    // whole list is rejected.
                    throw new ArgumentException("ConstructDom does not have well-formed token list");
                }
            }
            return retVal;
        }
 


        private IsdMarkupElement BuildMarkupRecursive(IsdMarkupElement markupElement, IEnumerator iter)
        {
            // Any end tag closes the current element without its name being compared, and running
            // out of tokens also returns the element as built. For example, start A, text x, empty
            // B, end A gives A with children x and B.
            while (iter.MoveNext()) {
                ImlToken nextToken = (ImlToken) iter.Current;
                if (nextToken.type == ImlToken.ImlTokenTypes.PassthroughText) {
                    markupElement.Add(new IsdTextElement(nextToken.text));
                } else if (nextToken.type == ImlToken.ImlTokenTypes.EndFullTag) {
                    break;
                } else if (nextToken.type == ImlToken.ImlTokenTypes.EmptyTag) {
                    markupElement.Add(new IsdMarkupElement(nextToken));
                } else if (nextToken.type == ImlToken.ImlTokenTypes.StartFullTag) {
                    markupElement.Add(BuildMarkupRecursive(new IsdMarkupElement(nextToken), iter));
                }
            }
            return markupElement;
        }

    }
}
