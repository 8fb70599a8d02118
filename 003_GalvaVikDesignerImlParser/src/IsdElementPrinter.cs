/*
 * Visitor that prints the element tree to the console depth first. It writes each element when it
 * is reached and marks where complex markup elements end.
 */
using System;
using System.Collections;

namespace GalvaVik.Designer.ImlParser
{
    public class IsdElementPrinter : IIsdElementVisitor 
    {

        public Object Visit(IsdRootElement toVisit)
        {
            System.Console.Out.WriteLine("Begin document, children as follows:");
            IEnumerator iter = toVisit.GetTopLevelElements().GetEnumerator();
            while (iter.MoveNext()) {
                IsdElement child = (IsdElement) iter.Current;
                child.Accept(this);
            }
            System.Console.Out.WriteLine("End document.");
            return null;
        }

        public Object Visit(IsdMarkupElement toVisit)
        {
            string immediateStr = "Simple";
            // Only complex elements get a closing End line, so a simple element prints as a single
            // entry.
            if (!toVisit.IsSimple())
            {
                immediateStr = "Begin complex";
            }

            System.Console.Out.Write(immediateStr + " markup element " + toVisit.GetPrefixedName());

            // Children are printed through Accept, so nested markup and text are dispatched back
            // into this visitor's overloads; an element without children prints the no-content
            // note instead.
            if (toVisit.GetImmediateChildren().Count != 0) {
                System.Console.Out.WriteLine(", children as follows:");
                IEnumerator iter = toVisit.GetImmediateChildren().GetEnumerator();
                while (iter.MoveNext()) {
                    IsdElement child = (IsdElement) iter.Current;
                    child.Accept(this);
                }
            } else {
                System.Console.Out.WriteLine(" with no text content.");
            }

            if (!toVisit.IsSimple())
            {
                System.Console.Out.WriteLine("End " + toVisit.GetPrefixedName() + ".");
            }

            return null;
        }

        /// <summary>
        /// Only this overload is virtual, so a subclass can replace the text output while keeping
        /// the tree walk.
        /// </summary>
        public virtual Object Visit(IsdTextElement toVisit)
        {
            System.Console.Out.WriteLine("Text element, content as follows:");
            System.Console.Out.WriteLine(toVisit.GetText());
            return null;
        }
    }
}
