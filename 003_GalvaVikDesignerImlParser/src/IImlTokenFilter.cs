/*
 * Turns a token list into the list that replaces it.
 */
using System.Collections;

namespace GalvaVik.Designer.ImlParser
{
    public interface IImlTokenFilter
    {
        IList Apply(IList tokenList);
    }
}
