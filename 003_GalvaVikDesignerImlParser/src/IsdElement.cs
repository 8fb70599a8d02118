/*
 * Root type of the parsed element tree; each subclass dispatches to a visitor through Accept.
 */
namespace GalvaVik.Designer.ImlParser 
{
    public abstract class IsdElement 
    {
        protected IsdElement()
        {
        }

        public abstract object Accept(IIsdElementVisitor visitor);
    }
}
