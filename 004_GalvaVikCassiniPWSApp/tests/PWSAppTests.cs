/*
 * Starts PWSApp.exe, or PWSAppDriver.exe, under mono as a separate process in the test output
 * folder, then checks what it prints and what it writes to its log. Drive writes the driver's
 * config, runs the steps given and returns the driver's output with line ends reduced to "\n". Log
 * reads the log file of the last run. All runs share the same config and log files in that folder,
 * which is why parallel test runs are switched off. Each test uses its own port, from 18091 to
 * 18095, apart from the first, which uses the program's own config.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class PWSAppTests
{
    /// <summary>
    /// Both programs, their configs and their logs live here, and it is the working directory of
    /// every started process.
    /// </summary>
    static readonly string bin = AppDomain.CurrentDomain.BaseDirectory;

    static string NewSite()
    {
        string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        // page.aspx renders "Answer=42" because 6 * 7 = 42. static.txt is served as a plain file.
        File.WriteAllText(Path.Combine(dir, "page.aspx"), "<%@ Page Language=\"C#\" %>Answer=<%= 6 * 7 %>");
        File.WriteAllText(Path.Combine(dir, "static.txt"), "static content");
        return dir;
    }

    /// <summary>
    /// Each extra entry is a "key=value" string split at '='. For example, "/app=C:\site" becomes
    /// &lt;add key="/app" value="C:\site"/&gt;. PortNumber and LogLevel always come first.
    /// </summary>
    static string Config(int port, string logLevel, params string[] directories)
    {
        return "<configuration><appSettings><add key=\"PortNumber\" value=\"" + port + "\"/><add key=\"LogLevel\" value=\"" + logLevel + "\"/>" +
            string.Concat(directories.Select(d => "<add key=\"" + d.Split('=')[0] + "\" value=\"" + d.Split('=')[1] + "\"/>")) +
            "</appSettings></configuration>";
    }

    static Process Start(string exe, string[] args)
    {
        // Each argument is wrapped in double quotes, so a step containing spaces stays one
        // argument.
        ProcessStartInfo start = new ProcessStartInfo("mono", exe + " " + string.Join(" ", args.Select(a => "\"" + a + "\"")));
        start.WorkingDirectory = bin;
        start.UseShellExecute = false;
        start.RedirectStandardOutput = true;
        // Deleting the log first means Log later reads only this run's lines. File.Delete does
        // nothing when the file is missing.
        File.Delete(Path.Combine(bin, exe + ".log"));
        return Process.Start(start);
    }

    // Runs PWSApp's Main through the driver with this config, plays the steps and gives what they saw.
    static string Drive(string config, params string[] steps)
    {
        // The driver reads this file as its own config, so it has to be written before the process
        // starts.
        File.WriteAllText(Path.Combine(bin, "PWSAppDriver.exe.config"), config);
        using (Process driver = Start("PWSAppDriver.exe", steps)) {
            // Reading standard output asynchronously before waiting keeps the child from blocking
            // on a full output pipe while WaitForExit waits.
            var output = driver.StandardOutput.ReadToEndAsync();
            bool ended = driver.WaitForExit(120000);
            if (!ended) driver.Kill();
            // A run still going after two minutes is killed, and "killed" is appended so that
            // assertions on the output show it.
            return output.Result.Replace("\r", "") + (ended ? "" : "killed\n");
        }
    }

    static string Log(string exe)
    {
        return File.ReadAllText(Path.Combine(bin, exe + ".log"));
    }

    [Fact]
    public void TheProgramStartsFromItsConfigAndServesItsSite()
    {
        // PWSApp.exe runs with its own config from the output folder. The log checks below show
        // that config's port 8089 and its /demo directory.
        using (Process program = Start("PWSApp.exe", new string[0])) {
            string page = null;
            // This tries up to 60 times with 500 ms pauses, about 30 seconds, until the server
            // answers.
            for (int i = 0; i < 60 && page == null; i++) {
                try {
                    page = new WebClient().DownloadString("http://localhost:8089/demo/Default.aspx");
                } catch (WebException) {
                    System.Threading.Thread.Sleep(500);
                }
            }
            // The process is killed, so the exit confirmation is never shown.
            program.Kill();
            Assert.Matches("<h1>Personal Web Server</h1><p>It is [0-9].*" + DateTime.Now.Year, page);
        }
        string log = Log("PWSApp.exe");
        Assert.Contains("] PortNumber = 8089", log);
        Assert.Contains("] Dir = /demo Site", log);
        Assert.Contains("] Running", log);
        // At that config's log level, request lines are not logged.
        Assert.DoesNotContain("GET /demo", log);
    }

    [Fact]
    public void BrowsingRendersPagesServesFilesAndAnswersNotFound()
    {
        // A page whose class the site's bin/ holds, served again after its web.config is added.
        string site = NewSite();
        // Lib.dll goes into the site's bin folder, which Server gives the application domain as
        // its private path. Lib.MyPage is found there, and Twice(21) = 42.
        Directory.CreateDirectory(Path.Combine(site, "bin"));
        var compiled = new Microsoft.CSharp.CSharpCodeProvider().CompileAssemblyFromSource(
            new System.CodeDom.Compiler.CompilerParameters(new[] {"System.dll", "System.Web.dll"}, Path.Combine(site, "bin", "Lib.dll")),
            "namespace Lib { public class MyPage : System.Web.UI.Page { public int Twice(int x) { return 2 * x; } } }");
        Assert.Empty(compiled.Errors);
        File.WriteAllText(Path.Combine(site, "twice.aspx"), "<%@ Page Language=\"C#\" Inherits=\"Lib.MyPage\" %>twice=<%= Twice(21) %>");
        // This empty web.config is copied into the site partway through the run. The application
        // domain may then end, and Server.Respond retries in a new one.
        File.WriteAllText(Path.Combine(bin, "site-web.config"), "<configuration/>");
        string output = Drive(Config(18091, "requests", "/app=" + site),
            "get /app/page.aspx?x=1", "get /APP/static.txt", "get /app/missing.aspx", "get /other/page.aspx", "get /application/page.aspx",
            "get /app/twice.aspx", "copy site-web.config " + site + "/web.config", "wait 2000", "get /app/twice.aspx",
            "click mainMenuItemExit", "answer Yes");
        // twice.aspx renders before the web.config copy, and the next assertion checks that it
        // still renders after it.
        Assert.Contains("get /app/twice.aspx 200 twice=42\ncopy site-web.config", output);
        Assert.Contains("get /app/twice.aspx 200 twice=42\nclick mainMenuItemExit", output);
        Assert.Contains("get /app/page.aspx?x=1 200 Answer=42\n", output);
        // "/APP" still reaches "/app" because Respond compares paths ignoring case.
        Assert.Contains("get /APP/static.txt 200 static content\n", output);
        Assert.Contains("get /app/missing.aspx 404", output);
        // "/other" matches no directory, and "/application" does not begin with "/app/", so
        // Server's own 404 page comes back.
        Assert.Contains("get /other/page.aspx 404 <html><body><h1>404 Not Found</h1></body></html>\n", output);
        Assert.Contains("get /application/page.aspx 404 <html><body><h1>404 Not Found</h1></body></html>\n", output);
        Assert.Contains("exit 0", output);
        string log = Log("PWSAppDriver.exe");
        Assert.Contains("] GET /app/page.aspx?x=1 HTTP/1.1 -> HTTP/1.1 200 OK", log);
        Assert.Contains("] GET /other/page.aspx HTTP/1.1 -> HTTP/1.1 404 Not Found", log);
        // At the "requests" level, request lines are logged but request headers are not. The next
        // test shows that "all" logs them.
        Assert.DoesNotContain("Host: localhost", log);
    }

    [Fact]
    public void StopAndStartFromTheButtonsAndTheMenus()
    {
        string output = Drive(Config(18092, "all", "/app=" + NewSite()),
            "show labelPortVal.Text", "show statusBarPanel1.Text", "show buttonStart.Enabled", "show mainMenuItemStart.Enabled", "gray buttonStart", "gray buttonStop",
            "click buttonStop", "answer No", "show statusBarPanel1.Text",
            "click buttonStop", "answer Yes", "show statusBarPanel1.Text", "get /app/page.aspx",
            "show buttonStart.Enabled", "show menuItemStart.Enabled", "show menuItemStop.Enabled", "gray buttonStart", "gray buttonStop",
            "click buttonStart", "show statusBarPanel1.Text", "get /app/page.aspx",
            "click mainMenuItemStop", "answer Yes", "show statusBarPanel1.Text",
            "click menuItemStart", "show notifyIcon1.Text", "get /app/page.aspx",
            "click menuItemStop", "answer Yes", "show statusBarPanel1.Text", "show notifyIcon1.Text",
            "click mainMenuItemExit", "answer Yes");
        // The whole output is compared. Each click, call and syscommand step prints itself, each
        // show step prints its value, and each answer step prints the box text. Answering "No"
        // leaves the server running.
        Assert.Equal(string.Join("\n",
            "labelPortVal.Text=18092", "statusBarPanel1.Text=Running", "buttonStart.Enabled=False", "mainMenuItemStart.Enabled=False",
            "gray buttonStart=True", "gray buttonStop=False",
            "click buttonStop", "box GalvaVik Personal Web Server: Are you sure you want to stop GalvaVik Personal Web Server?", "statusBarPanel1.Text=Running",
            "click buttonStop", "box GalvaVik Personal Web Server: Are you sure you want to stop GalvaVik Personal Web Server?",
            "statusBarPanel1.Text=Stopped", "get /app/page.aspx ConnectFailure",
            "buttonStart.Enabled=True", "menuItemStart.Enabled=True", "menuItemStop.Enabled=False", "gray buttonStart=False", "gray buttonStop=True",
            "click buttonStart", "statusBarPanel1.Text=Running", "get /app/page.aspx 200 Answer=42",
            "click mainMenuItemStop", "box GalvaVik Personal Web Server: Are you sure you want to stop GalvaVik Personal Web Server?", "statusBarPanel1.Text=Stopped",
            "click menuItemStart", "notifyIcon1.Text=Running - GalvaVik Personal Web Server", "get /app/page.aspx 200 Answer=42",
            "click menuItemStop", "box GalvaVik Personal Web Server: Are you sure you want to stop GalvaVik Personal Web Server?",
            "statusBarPanel1.Text=Stopped", "notifyIcon1.Text=Stopped - GalvaVik Personal Web Server",
            "click mainMenuItemExit", "box GalvaVik Personal Web Server: Are you sure you want to exit GalvaVik Personal Web Server?", "exit 0", ""), output);
        // At the "all" level, the request headers are logged.
        Assert.Contains("Host: localhost:18092", Log("PWSAppDriver.exe"));
    }

    [Fact]
    public void EditingTheConfigRefreshesTheVirtualDirectories()
    {
        string site = NewSite();
        // The key "other" becomes the virtual path "/other", because VirtualDirectory adds the
        // leading slash. empty.config lists no directories.
        File.WriteAllText(Path.Combine(bin, "moved.config"), Config(18093, "none", "other=" + site));
        File.WriteAllText(Path.Combine(bin, "empty.config"), Config(18093, "none"));
        string output = Drive(Config(18093, "none", "/app=" + site),
            "get /app/page.aspx", "copy moved.config PWSAppDriver.exe.config", "wait 2000", "get /other/page.aspx", "get /app/page.aspx",
            "copy empty.config PWSAppDriver.exe.config", "wait 2000", "show statusBarPanel1.Text", "get /other/page.aspx",
            "click mainMenuItemExit", "answer Yes");
        // After moved.config is copied in, the same site answers at "/other" and "/app" gives 404.
        Assert.Contains("get /app/page.aspx 200 Answer=42\ncopy moved.config PWSAppDriver.exe.config\nget /other/page.aspx 200 Answer=42\nget /app/page.aspx 404", output);
        // With no directories configured, the status reads Stopped and connections are refused.
        Assert.Contains("statusBarPanel1.Text=Stopped\nget /other/page.aspx ConnectFailure", output);
        Assert.DoesNotContain("Running", Log("PWSAppDriver.exe"));
    }

    [Fact]
    public void AboutExitTheTrayIconAndTheWindow()
    {
        string output = Drive(Config(18094, "normal", "/app=" + NewSite()),
            "click mainMenuItemAbout", "forms", "syscommand 61472", "show form.Visible", "call notifyIcon1_Click", "show form.Visible",
            "show form.WindowState", "show form.ShowInTaskbar", "syscommand 61536", "show form.Visible",
            "click mainMenuItemExit", "answer No", "show form.Text", "click menuItemExit", "answer Yes");
        // The About window is open on top of the main window when the forms step lists them.
        Assert.Contains("form About Personal Web Server\n", output);
        // By the expected lines, the first syscommand hides the window, notifyIcon1_Click shows it
        // again in normal state and in the taskbar, and the second syscommand hides it again.
        Assert.Contains("syscommand 61472\nform.Visible=False\ncall notifyIcon1_Click\nform.Visible=True\nform.WindowState=Normal\nform.ShowInTaskbar=True\n" +
            "syscommand 61536\nform.Visible=False\n", output);
        // Answering "No" keeps the window open, so the tray menu's exit is still reached.
        Assert.Contains("Are you sure you want to exit GalvaVik Personal Web Server?\nform.Text=Personal Web Server\nclick menuItemExit", output);
        Assert.EndsWith("exit 0\n", output);
    }

    [Fact]
    public void APortInUseOrAnUnreadableConfigShowsTheErrorAndCloses()
    {
        // Holding port 18095 here makes the listener's Start in Server's constructor throw, and
        // the box shows that exception's message.
        TcpListener taken = new TcpListener(IPAddress.Loopback, 18095);
        taken.Start();
        string output = Drive(Config(18095, "normal", "/app=" + NewSite()), "answer OK", "forms");
        taken.Stop();
        Assert.Equal("box GalvaVik Personal Web Server: Address already in use\nexit 0\n", output);
        Assert.Contains("] Exception: Address already in use", Log("PWSAppDriver.exe"));

        // Unreadable at the start, the config shows its error and no server starts.
        output = Drive("<configuration><appSettings>", "answer OK", "forms");
        // The truncated XML fails in XmlDocument.Load, and the box shows that parser message.
        Assert.Matches("^box GalvaVik Personal Web Server: Unexpected end of file[^\n]*\nexit 0\n$", output);
        // No server is created when the config can't be read.
        Assert.DoesNotContain("Instantiating Server", Log("PWSAppDriver.exe"));

        // Made unreadable while the server runs, the config shows the error and the program ends.
        output = Drive(Config(18095, "normal", "/app=" + NewSite()), "get /app/page.aspx", "write PWSAppDriver.exe.config <configuration><appSettings>", "wait 2000", "answer OK", "forms");
        // The write step truncates and then rewrites the config, and the expected output shows one
        // error box followed by the program's exit.
        Assert.Matches("^get /app/page.aspx 200 Answer=42\nwrite PWSAppDriver.exe.config <configuration><appSettings>\nbox GalvaVik Personal Web Server: [^\n]*\nexit 0\n$", output);
        // Exactly one logged line holds an exception, even though the write step changes the file
        // twice.
        Assert.Single(Log("PWSAppDriver.exe").Split('\n'), line => line.Contains("] Exception: "));
    }
}
