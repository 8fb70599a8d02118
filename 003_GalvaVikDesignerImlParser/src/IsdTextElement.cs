/*
 * Holds a run of plain IML text found between markup elements and hands itself to a visitor
 * through Accept.
 */
namespace GalvaVik.Designer.ImlParser {
	using System;
	
	/// <summary>
	/// Represent IML Text element.
	/// </summary>
	public class IsdTextElement : IsdElement {
		public override object Accept(IIsdElementVisitor visitor)
		{
			return visitor.Visit(this);
		}
		private string text;
		public IsdTextElement(string text)
		{
			this.text = text;
		}
		public override string ToString() { return ""; }
		public String GetText() { return this.text; }
	}
}
