/*
 * Wraps the list of top-level IML elements produced by parsing, so a whole document can be visited
 * or schema-checked as one unit.
 */
namespace GalvaVik.Designer.ImlParser {
	using System.Collections;
	using System.Xml.Serialization;
	
	/// <summary>
	/// Represents an IML root element.
	/// </summary>
	public class IsdRootElement : IsdElement
	{	
		private IList topLevelElements = null;
		public IsdRootElement(IList immediateChildren)
		{
			topLevelElements = immediateChildren;
		}
		public IList GetTopLevelElements() {return topLevelElements;}
		public override object Accept(IIsdElementVisitor visitor)
		{
			return visitor.Visit(this);
		}
		/// <summary>
		/// Runs CheckSchema on each top-level markup element, which recurses into its descendants,
		/// and skips text items. If anything failed, it throws one ImlParseException holding every
		/// collected message.
		/// </summary>
		public void ValidateMarkupElements()
		{
			IEnumerator immediateChildrenIt = topLevelElements.GetEnumerator();
			IList errors = new ArrayList();
			while (immediateChildrenIt.MoveNext())
			{
				IsdElement child = (IsdElement)immediateChildrenIt.Current;
				if (child is IsdMarkupElement) 
				{
					IsdMarkupElement childMarkupElement = (IsdMarkupElement)child;
					IList childErrors = childMarkupElement.CheckSchema();
					IEnumerator errorIt = childErrors.GetEnumerator();
					while (errorIt.MoveNext())
					{
						ImlParseMessage errorMessage = (ImlParseMessage)errorIt.Current;
						errors.Add(errorMessage);
					}
				}
			}
			if (errors.Count > 0)
			{
				throw new ImlParseException(errors);
			}
		}
	}
}
