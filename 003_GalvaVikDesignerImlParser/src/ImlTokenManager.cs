/*
 * Holds the lexer's tokens in order. ApplyFilters replaces the list with each filter's result in
 * turn, so GetTokenList returns the filtered list afterwards. The two checks walk the current list
 * and report problems as ImlParseMessage lists instead of throwing; an empty list means none were
 * found.
 */
using System.Collections;

namespace GalvaVik.Designer.ImlParser
{
    /// <summary>
    /// Holds the ImlToken list that IMLLexer fills, and runs the filters and checks over it.
    /// </summary>
    public class ImlTokenManager
    {
        private IList tokenList = new ArrayList();

        public void Add(ImlToken token)
        {
            tokenList.Add(token);
        }

        public IList GetTokenList()
        {
            return tokenList;
        }

        public void Print()
        {
            foreach (ImlToken token in tokenList) {
                token.Print();
            }
        }

        public void ApplyFilters()
        {
            // Comment removal runs before case normalization, and each filter receives the
            // previous filter's output.
            IImlTokenFilter[] filters = { new ImlCommentFilter(), new ImlCaseNormalizationFilter(true) };
            foreach (IImlTokenFilter filter in filters) {
                tokenList = filter.Apply(tokenList);
            }
        }

        private static ImlParseMessage NewMessage(ImlToken token, string message)
        {
            ImlParseMessage parseMessage = new ImlParseMessage();
            parseMessage.token = token;
            parseMessage.rawErrorMessage = message;
            return parseMessage;
        }

        public IList CheckWellFormedness()
        {
            IList messages = new ArrayList();
            Stack openTags = new Stack();
            foreach (ImlToken token in tokenList) {
                // Empty tags and text tokens leave the stack untouched.
                if (token.type == ImlToken.ImlTokenTypes.StartFullTag) {
                    openTags.Push(token);
                } else if (token.type == ImlToken.ImlTokenTypes.EndFullTag) {
                    if (openTags.Count == 0) {
                        messages.Add(NewMessage(token, "The end tag " + token.prefixedName + " has no start tag."));
                    } else {
                        // A mismatched end tag still pops its start tag, so <A><B></A> reports the
                        // mismatch against B, and A is left open and reported as never closed.
                        ImlToken startToken = (ImlToken) openTags.Pop();
                        // The names are compared case-sensitively.
                        if (startToken.prefixedName != token.prefixedName) {
                            messages.Add(NewMessage(token, "The end tag " + token.prefixedName + " does not match the start tag " +
                                startToken.prefixedName + " at line " + startToken.beginLine + " column " + startToken.beginColumn + "."));
                        }
                    }
                }
            }
            // Enumerating a Stack goes from top to bottom, so the innermost unclosed tag is
            // reported first.
            foreach (ImlToken token in openTags) {
                messages.Add(NewMessage(token, "The start tag " + token.prefixedName + " is never closed."));
            }
            return messages;
        }

        public IList CheckAttributes()
        {
            IList messages = new ArrayList();
            foreach (ImlToken token in tokenList) {
                if (token.type == ImlToken.ImlTokenTypes.StartFullTag || token.type == ImlToken.ImlTokenTypes.EmptyTag) {
                    // Start and empty tags are checked, while end tags carry no attributes.
                    foreach (string error in PolicyManager.CheckAttributes(token.prefixedName, token.attributes)) {
                        messages.Add(NewMessage(token, error));
                    }
                }
            }
            return messages;
        }
    }
}
