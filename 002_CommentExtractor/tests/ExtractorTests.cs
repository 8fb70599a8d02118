/*
 * Runs CommentExtractor as a separate process under mono and checks the documentation file it
 * writes. Each run is compared member by member with an expected documentation file. One test
 * covers a whole project's sources, another a sample with references, a failed reference and
 * non-ASCII letters, and the last the exit codes for errors.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

public class ExtractorTests
{
    /// <summary>
    /// The test output directory, where the extractor, the sample assemblies and the expected XML
    /// files are looked up.
    /// </summary>
    static readonly string bin = AppDomain.CurrentDomain.BaseDirectory;

    // Runs CommentExtractor.exe as a user would; gives its exit code, and its output and errors.
    static int Extract(out string output, params string[] args)
    {
        // Each argument is wrapped in double quotes so that a path with spaces stays one argument.
        ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(bin, "CommentExtractor.exe") + "\" " +
            string.Join(" ", args.Select(arg => "\"" + arg + "\"")));
        start.UseShellExecute = false;
        start.RedirectStandardOutput = true;
        start.RedirectStandardError = true;
        using (Process process = Process.Start(start)) {
            // Standard error is read asynchronously while standard output is read to its end, so
            // the child cannot block on a full pipe; the errors are appended after the output.
            string errors = process.StandardError.ReadToEndAsync().Result;
            output = process.StandardOutput.ReadToEnd() + errors;
            process.WaitForExit();
            return process.ExitCode;
        }
    }

    // Each member's name with its comment, as XML without the whitespace between words.
    static Dictionary<string, string> Members(string docFile)
    {
        // Whitespace runs collapse to one space and " />" becomes "/>", so layout differences do
        // not fail a comparison; '<see cref="x" />\n  text' becomes '<see cref="x"/> text'.
        // ToDictionary throws if a name occurs twice.
        return XDocument.Load(docFile).Descendants("member").ToDictionary(m => (string)m.Attribute("name"),
            m => string.Join(" ", string.Concat(m.Nodes()).Split((char[])null, StringSplitOptions.RemoveEmptyEntries)).Replace(" />", "/>"));
    }

    [Fact]
    public void WritesTheDocFileOfPart001LikeTheCompiler()
    {
        // Five directories up from the output directory, then into the sources of the documented
        // project.
        string src = Path.Combine(bin, "../../../../../001_ApplicationInstallerGalvaVikInst/src");
        string output;
        // After the switches come every .vb file under the source tree, except those in obj
        // directories.
        string[] args = new[] {
            "/assembly:" + Path.Combine(bin, "ApplicationInstallerGalvaVikInst.dll"),
            "/reference:System.dll", "/reference:System.Windows.Forms.dll", "/reference:System.Configuration.Install.dll",
            "/reference:System.Drawing.dll", "/reference:System.Xml.dll", "/reference:Microsoft.VisualBasic.dll",
            "/reference:" + Path.Combine(bin, "DirectoryServicesStandIn.dll"), "/reference:" + Path.Combine(bin, "OleDbStandIn.dll"),
            "/rootnamespace:ApplicationInstaller.GalvaVik.Installer", "/imports:Microsoft.VisualBasic,System,System.Collections,System.Windows.Forms",
            "/out:" + Path.Combine(bin, "001.xml") }
            .Concat(Directory.GetFiles(src, "*.vb", SearchOption.AllDirectories).Where(f => !f.Contains("/obj/"))).ToArray();
        Assert.Equal(0, Extract(out output, args));
        Dictionary<string, string> expected = Members(Path.Combine(bin, "ApplicationInstallerGalvaVikInst.xml"));
        Dictionary<string, string> actual = Members(Path.Combine(bin, "001.xml"));
        // The key sets are compared sorted, so the order of members in the files does not matter;
        // then each comment must match exactly.
        Assert.Equal(expected.Keys.OrderBy(k => k), actual.Keys.OrderBy(k => k));
        foreach (string name in expected.Keys) {
            Assert.Equal(expected[name], actual[name]);
        }
        Assert.Equal("ApplicationInstallerGalvaVikInst", XDocument.Load(Path.Combine(bin, "001.xml")).Root.Element("assembly").Element("name").Value);
    }

    [Fact]
    public void NamesMembersResolvesReferencesAndEncodesLettersLikeTheCompiler()
    {
        string output;
        Assert.Equal(0, Extract(out output, "/assembly:" + Path.Combine(bin, "Sample.dll"), "/rootnamespace:Sample.Root",
            "/imports:System,System.Globalization", "/out:" + Path.Combine(bin, "Sample.out.xml"), Path.Combine(bin, "../../../Sample/Sample.vb")));
        Dictionary<string, string> expected = Members(Path.Combine(bin, "Sample.xml"));
        Dictionary<string, string> actual = Members(Path.Combine(bin, "Sample.out.xml"));
        Assert.Equal(expected.Keys.OrderBy(k => k), actual.Keys.OrderBy(k => k));
        foreach (string name in expected.Keys) {
            Assert.Equal(expected[name], actual[name]);
        }
        // In a member name, '@' marks a parameter passed by reference.
        Assert.Contains("M:Sample.Root.Widget.Read(System.Byte[]@,System.String[])", actual.Keys);
        Assert.Contains("<exception cref=\"T:System.Text.EncoderFallbackException\">", actual["M:Sample.Root.Widget.Read(System.Byte[]@,System.String[])"]);
        // A cref that cannot be resolved is written with the "!:" prefix, and the failure is also
        // printed.
        Assert.Contains("<see cref=\"!:Missing.Thing\"/>", actual["M:Sample.Root.Helpers.Help"]);
        Assert.Contains("Resolving failed: Missing.Thing", output);
        string written = File.ReadAllText(Path.Combine(bin, "Sample.out.xml"));
        // In the raw file, letters outside ASCII appear as decimal numeric character references.
        Assert.Contains("Gr&#246;&#223;e, &#1055;&#1088;&#1080;&#1074;&#1077;&#1090;, &#199;a &#233;t&#233;", written);

        // A standard type that no read assembly holds is still a type.
        Assert.Equal("<see cref=\"T:System.String\"/>", new Resolver(new CommentExtractor.Options(new string[0]), null)
            .ExpandReferences("<see cref=\"String\"/>", new CommentExtractor.Location(null, null, null, null)));
    }

    [Fact]
    public void AMissingRootNamespaceIsReported()
    {
        string output;
        // Without /rootnamespace: the run fails with exit code 1 and a hint.
        Assert.Equal(1, Extract(out output, "/assembly:" + Path.Combine(bin, "Sample.dll"), "/imports:System,System.Globalization",
            "/out:" + Path.Combine(bin, "Sample.none.xml"), Path.Combine(bin, "../../../Sample/Sample.vb")));
        Assert.Contains("You have probably forgotten to specify the rootnamespace", output);
        // Without /assembly: and /out: the usage text is printed and the exit code is 2.
        Assert.Equal(2, Extract(out output, "/rootnamespace:Sample.Root"));
        Assert.Contains("Usage:", output);
    }
}
