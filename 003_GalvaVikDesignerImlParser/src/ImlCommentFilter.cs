/*
 * Removes comment blocks from a flat token list, then merges runs of adjacent text tokens. A block
 * opens with a start tag named GEN:C or GEN:COMMENT, matched without regard to case. Everything up
 * to the next such end tag is dropped, together with both tags. Nested starts, stray ends, empty
 * comment tags and unclosed blocks are reported as console warnings rather than errors. The
 * open-block state lives in fields, so concurrent Apply calls on one instance would share it.
 */
using System.Collections;

namespace GalvaVik.Designer.ImlParser
{
    public class ImlCommentFilter : IImlTokenFilter 
    {

        /// <summary>
        /// Position of the start tag of the open comment block, used only in warning texts; both
        /// are -1 while no block is open.
        /// </summary>
        private int currentCommentStartLine;
        private int currentCommentStartColumn;
        
        private static bool isCommentTag(string prefixedName)
        {
            // The compare ignores case, so gen:c and Gen:Comment also count as comment tags.
            if (string.Compare(prefixedName, "GEN:C", true) == 0) {
                return true;
            }
            if (string.Compare(prefixedName, "GEN:COMMENT", true) == 0) {
                return true;
            }
            return false;
        }

        public IList Apply(IList tokenList)
        {
            // first pass, filter out comments
            ArrayList commentFilteredList = new ArrayList();
            // Collects the tokens inside the open block; it is null while no block is open and is
            // only used when commentStartFound is true.
            ArrayList currentCommentText = null;
            IEnumerator iter = tokenList.GetEnumerator();
            // Reset at the start of every call so that state left by a previous call, such as an
            // unclosed block, does not carry into this one.
            commentStartFound = false;
            currentCommentStartColumn = currentCommentStartLine = -1;
            while (iter.MoveNext()) {
                ImlToken token = (ImlToken) iter.Current;
                switch (token.type) {
                    case ImlToken.ImlTokenTypes.PassthroughText:
                        if (commentStartFound) {
                            currentCommentText.Add(token);
                        } else {
                            commentFilteredList.Add(token);
                        }
                        break;
                    case ImlToken.ImlTokenTypes.StartFullTag:
                        if (isCommentTag(token.prefixedName)) {
                            // A second start inside an open block is dropped, so the block still
                            // ends at the first comment end tag that follows; for C-start,
                            // C-start, text, C-end, text, only the final text survives.
                            if (commentStartFound) {
                                System.Console.Out.WriteLine("WARNING! A comment start was found at line " + token.beginLine + " column " + token.beginColumn + " within another comment which started at line " + currentCommentStartLine + " column " + currentCommentStartColumn + ". Ignoring this comment start.");
                            } else {
                                commentStartFound = true;
                                currentCommentStartLine = token.beginLine;
                                currentCommentStartColumn = token.beginColumn;
                                currentCommentText = new ArrayList();
                            }
                        } else {
                            if (commentStartFound) {
                                currentCommentText.Add(token);
                            } else {
                                commentFilteredList.Add(token);
                            }
                        }
                        break;
                    case ImlToken.ImlTokenTypes.EmptyTag:
                        // Empty comment tags are dropped whether or not a block is open, and they
                        // neither open nor close one.
                        if (isCommentTag(token.prefixedName)) {
                            System.Console.Out.WriteLine("WARNING! An empty comment tag was found at line " + token.beginLine + " column " + token.beginColumn + ", ignoring.");
                        } else {
                            if (commentStartFound) {
                                currentCommentText.Add(token);
                            } else {
                                commentFilteredList.Add(token);
                            }
                        }
                        break;
                    case ImlToken.ImlTokenTypes.EndFullTag:
                        if (isCommentTag(token.prefixedName)) {
                            if (commentStartFound) {
                                // The block body is discarded whether or not it is empty; the
                                // empty check only adds a warning.
                                if (currentCommentText.Count == 0) {
                                    System.Console.Out.WriteLine("WARNING! Found empty comment body at line " + currentCommentStartLine + " column " + currentCommentStartColumn + " ignoring.");
                                }
                                commentStartFound = false;
                                currentCommentStartColumn = currentCommentStartLine = -1;
                                currentCommentText = null;
                            } else {
                                System.Console.Out.WriteLine("WARNING! An end comment mark was found at line " + token.beginLine + " column " + token.beginColumn + ". Corresponding start mark is not found, ignoring.");
                            }
                        } else {
                            if (commentStartFound) {
                                currentCommentText.Add(token);
                            } else {
                                commentFilteredList.Add(token);
                            }
                        }
                        break;
                    default:
                        break;
                }
            }
            // An unclosed block is not dropped: its body tokens are put back after the tokens seen
            // before it, so no text is lost, though the start tag itself stays removed. An
            // unclosed block with an empty body is removed without a warning.
            if (commentStartFound) {
                if (currentCommentText.Count != 0) {
                    System.Console.Out.WriteLine("WARNING! The comment which started at line " + currentCommentStartLine + " column " + currentCommentStartColumn + " was never closed, ignoring.");
                    iter = currentCommentText.GetEnumerator();
                    while (iter.MoveNext()) {
                        commentFilteredList.Add(iter.Current);
                    }
                    currentCommentText = null;
                }
            }
            
            // second pass, combine adjacent text elements
            iter = commentFilteredList.GetEnumerator();
            // Second pass: each text token absorbs the text of the text tokens directly after it,
            // so text a, text b, tag X becomes text ab, tag X. The first token's text field is
            // changed in place, which also changes that token object in the caller's input list.
            ArrayList plainTextCombinedList = new ArrayList();
            while (iter.MoveNext()) {
                ImlToken currentToken = (ImlToken) iter.Current;
                plainTextCombinedList.Add(currentToken);
                if (currentToken.type == ImlToken.ImlTokenTypes.PassthroughText) {
                    // This inner loop advances the same enumerator, so the non-text token that
                    // ends a run is added here and the outer MoveNext resumes after it.
                    while (iter.MoveNext()) {
                        ImlToken nextToken = (ImlToken) iter.Current;
                        if (nextToken.type == ImlToken.ImlTokenTypes.PassthroughText) {
                            currentToken.text += nextToken.text;
                        } else {
                            plainTextCombinedList.Add(nextToken);
                            break;
                        }
                    }
                }
            }
            commentFilteredList = null;
            
            // An empty result means every token was inside comments or the input was empty; the
            // caller still receives the empty list.
            if (plainTextCombinedList.Count == 0) {
                System.Console.Out.WriteLine("WARNING! The complete document is commented out, nothing to parse.");
            }
            
            return plainTextCombinedList;
        }
        
        /// <summary>
        /// False at the start of each Apply call; true between a comment start tag and the end tag
        /// that closes it.
        /// </summary>
        private bool commentStartFound = false;
    }
}
