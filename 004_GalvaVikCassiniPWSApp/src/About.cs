/*
 * Builds the About dialog in code: one label and an OK button, in a fixed, centered window.
 * Clicking OK closes it, and because OK is also the accept button, Enter closes it as well.
 */
using System.Windows.Forms;

namespace GalvaVik.Cassini.PWSApp
{
	/// <summary>
	/// The About window: the application's name and an OK button.
	/// </summary>
	public class About : Form
	{
		public About()
		{
			Label name = new Label();
			name.Text = "GalvaVik Personal Web Server";
			name.SetBounds(16, 16, 224, 24);
			Button ok = new Button();
			ok.Text = "OK";
			ok.SetBounds(96, 56, 72, 24);
			ok.Click += delegate { Close(); };
			Controls.Add(name);
			Controls.Add(ok);
			AcceptButton = ok;
			Text = "About Personal Web Server";
			ClientSize = new System.Drawing.Size(264, 96);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterScreen;
		}
	}
}
