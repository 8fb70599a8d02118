/*
 * Double dispatch over the three element kinds; each visit returns an object.
 */
namespace GalvaVik.Designer.ImlParser
{
    public interface IIsdElementVisitor
    {
        object Visit(IsdRootElement toVisit);
        object Visit(IsdMarkupElement toVisit);
        object Visit(IsdTextElement toVisit);
    }
}
