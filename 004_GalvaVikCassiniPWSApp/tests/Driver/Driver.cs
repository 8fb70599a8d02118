// Runs PWSApp's own Main in this process, so that its config file and log are PWSAppDriver.exe.config and
// PWSAppDriver.exe.log, and plays the steps named on the command line, one a timer tick, each on the
// window on top. It prints what each step sees.
using System;
using System.Collections;
using System.Drawing;
using System.IO;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using GalvaVik.Cassini.PWSApp;

/// <summary>
/// Each step is a verb and an argument. It reaches into PWSAppForm's fields and methods, public or
/// not, by reflection and prints one or more lines to standard output.
/// </summary>
public static class Driver
{
    /// <summary>
    /// These flags let Member and the call and syscommand steps find non-public instance fields and
    /// methods as well as public ones.
    /// </summary>
    const BindingFlags Members = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

    public static int Main(string[] args)
    {
        // Steps run in command-line order, at most one per tick.
        Queue steps = new Queue(args);
        Timer timer = new Timer();
        timer.Interval = 300;
        timer.Tick += delegate {
            // A tick with no steps left, or before any window is open, does nothing, so early
            // steps wait for the window rather than being lost.
            if (steps.Count == 0 || Application.OpenForms.Count == 0) return;
            // The last open form is taken as the top one, so an answer step sees a message box
            // that was opened over the main window.
            Form top = Application.OpenForms[Application.OpenForms.Count - 1];
            string step = (string)steps.Dequeue();
            // The step runs after this tick, so that the timer goes on ticking in the windows it opens.
            top.BeginInvoke(new MethodInvoker(delegate {
                try {
                    Run(step, top);
                } catch (Exception e) {
                    // A method called by reflection wraps its exception in InnerException, so the
                    // inner message is printed. A failing step is reported and the later steps
                    // still run.
                    Console.WriteLine(step + ": " + (e.InnerException ?? e).Message);
                }
            }));
        };
        timer.Start();
        // PWSAppForm.Main runs the message loop on this thread, which is where the timer ticks.
        // Main's own return value is printed, and the driver itself always returns 0.
        Console.WriteLine("exit " + PWSAppForm.Main(new string[0]));
        return 0;
    }

    static object Member(object owner, string name)
    {
        // An unknown field name makes GetField return null, and the resulting exception is printed
        // by the tick's catch.
        return owner.GetType().GetField(name, Members).GetValue(owner);
    }

    static void Run(string step, Form top)
    {
        // The step is split at the first space only. For example, "copy a b" gives "copy" and "a
        // b".
        string[] words = step.Split(new char[] {' '}, 2);
        PWSAppForm form = null;
        // If several PWSAppForm windows are open, the last one listed is used. If none is open,
        // form stays null.
        foreach (Form open in Application.OpenForms) {
            if (open is PWSAppForm) form = (PWSAppForm)open;
        }
        switch (words[0]) {
            case "click":
                Console.WriteLine(step);
                object target = Member(form, words[1]);
                if (target is MenuItem) ((MenuItem)target).PerformClick(); else ((Button)target).PerformClick();
                break;
            case "call":
                Console.WriteLine(step);
                // Event handlers are called directly, with the form as sender and EventArgs.Empty,
                // to match the (object, EventArgs) signature.
                form.GetType().GetMethod(words[1], Members).Invoke(form, new object[] {form, EventArgs.Empty});
                break;
            case "syscommand":
                Console.WriteLine(step);
                // WndProc is called directly with a WM_SYSCOMMAND message whose wParam is the
                // number given, without going through the message queue.
                Message message = Message.Create(form.Handle, PWSAppForm.WM_SYSCOMMAND, (IntPtr)int.Parse(words[1]), IntPtr.Zero);
                form.GetType().GetMethod("WndProc", Members).Invoke(form, new object[] {message});
                break;
            case "answer":
                // The box text comes from the non-public field msgbox_text of the top form. The
                // button whose text, with "&" removed, equals the argument is pressed, so "Yes"
                // matches "&Yes".
                Console.WriteLine("box " + top.Text + ": " + Member(top, "msgbox_text"));
                foreach (Control control in top.Controls) {
                    if (control is Button && control.Text.Replace("&", "") == words[1]) ((Button)control).PerformClick();
                }
                break;
            case "show":
                string[] path = words[1].Split('.');
                // "form.Visible" reads a property of the form itself. "labelPortVal.Text" reads
                // Text from the field labelPortVal.
                object owner = path[0] == "form" ? form : Member(form, path[0]);
                Console.WriteLine(words[1] + "=" + owner.GetType().GetProperty(path[1]).GetValue(owner, null));
                break;
            case "gray":
                Bitmap image = (Bitmap)((Button)Member(form, words[1])).Image;
                bool gray = false;
                for (int x = 0; x < image.Width; x++) {
                    // The result is true if any pixel of the button's image is exactly LightGray.
                    for (int y = 0; y < image.Height; y++) gray |= image.GetPixel(x, y).ToArgb() == Color.LightGray.ToArgb();
                }
                Console.WriteLine("gray " + words[1] + "=" + gray);
                break;
            case "forms":
                foreach (Form open in Application.OpenForms) Console.WriteLine("form " + open.Text + (open.Visible ? "" : " (hidden)"));
                break;
            case "get":
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create("http://localhost:" + Member(form, "_portNumber") + words[1]);
                HttpWebResponse response;
                try {
                    response = (HttpWebResponse)request.GetResponse();
                } catch (WebException e) {
                    // An error status such as 404 still has a response, whose code and body are
                    // printed. When there is no response at all, as with a refused connection, the
                    // WebException status is printed, for example ConnectFailure.
                    response = (HttpWebResponse)e.Response;
                    if (response == null) { Console.WriteLine("get " + words[1] + " " + e.Status); return; }
                }
                using (StreamReader reader = new StreamReader(response.GetResponseStream())) {
                    // Newlines become spaces, so each get prints a single output line.
                    Console.WriteLine("get " + words[1] + " " + (int)response.StatusCode + " " + reader.ReadToEnd().Replace("\n", " "));
                }
                break;
            case "copy":
                string[] files = words[1].Split(' ');
                File.Copy(files[0], files[1], true);
                // The copy is stamped with the current time, so its write time is never left at
                // the source's.
                File.SetLastWriteTime(files[1], DateTime.Now);
                Console.WriteLine(step);
                break;
            case "write":
                // Truncated, then written as an editor saves: two change events.
                string[] text = words[1].Split(new char[] {' '}, 2);
                using (StreamWriter writer = new StreamWriter(text[0], false)) {
                    // For these 200 ms the file stays empty before the text is written.
                    System.Threading.Thread.Sleep(200);
                    writer.Write(text[1]);
                }
                Console.WriteLine(step);
                break;
            case "wait":
                // Sleeping blocks this UI thread, so nothing queued to it runs until the wait
                // ends.
                System.Threading.Thread.Sleep(int.Parse(words[1]));
                break;
        }
    }
}
