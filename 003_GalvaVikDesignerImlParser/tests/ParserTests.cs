/*
 * Tests the IML parser through ParseString and ParseFile: the tree it builds, its errors and
 * warnings, the XML round trip, the split helpers and the debug output. The parser loads its
 * policy and schema from files in the install directory, so tests that need another policy rewrite
 * those files through WithFile and restore them afterwards. Warnings and printed trees are read by
 * redirecting Console.Out.
 */
using System;
using System.Collections;
using System.IO;
using System.Xml;
using GalvaVik.Designer.ImlParser;
using Xunit;

// The parser keeps its policy in static state, and the tests capture the console.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ParserTests
{
    /// <summary>
    /// Counts file rewrites so that each rewrite gets a later timestamp than the one before.
    /// </summary>
    static int writes;
    /// <summary>
    /// The directory holding Parser.policy and ParserConfigurationXML.xsd.
    /// </summary>
    static readonly string xmlDir = Path.Combine(ImlParserUtil.GetInstallDirectory(), "Designer", "XML");

    /// <summary>
    /// Console.Out is restored even when the action throws, and everything written meanwhile is
    /// returned.
    /// </summary>
    static string Capture(Action action)
    {
        TextWriter old = Console.Out;
        StringWriter writer = new StringWriter();
        Console.SetOut(writer);
        try { action(); } finally { Console.SetOut(old); }
        return writer.ToString();
    }

    static string ParseError(string iml)
    {
        // The parse must throw ImlParseException, and its ToString carries the messages and line
        // numbers that the tests search.
        ImlParseException e = Assert.Throws<ImlParseException>(() => new Parser().ParseString(iml));
        return e.ToString();
    }

    static XmlElement Serialize(string iml)
    {
        return (XmlElement)new Parser().ParseString(iml).Accept(new IsdXmlSerializer());
    }

    // Writes a policy (or schema) file with a newer time, so that the parser reads it again, and restores it afterwards.
    static void WithFile(string name, string content, Action action)
    {
        // The original content is read first so the finally block can always write it back.
        string path = Path.Combine(xmlDir, name);
        string original = File.ReadAllText(path);
        try
        {
            File.WriteAllText(path, content);
            // Each write is dated minutes further ahead, so the parser sees the file as newer than
            // what it last read.
            File.SetLastWriteTime(path, DateTime.Now.AddMinutes(++writes));
            action();
        }
        finally
        {
            File.WriteAllText(path, original);
            // After the restore both the policy and the schema are dated newer, so the next parse
            // reloads and validates the original files.
            File.SetLastWriteTime(path, DateTime.Now.AddMinutes(++writes));
            File.SetLastWriteTime(Path.Combine(xmlDir, "ParserConfigurationXML.xsd"), DateTime.Now.AddMinutes(++writes));
        }
    }

    [Fact]
    public void ParsesTextNestedAndEmptyTagsWithUpperCasedNames()
    {
        // The prefix is matched in any case, and names and attribute keys come back upper-cased
        // while values keep their case. The unconfigured asp prefix stays text, and "<p>" and
        // "</p>" merge into one text element, giving 3 top-level elements. FOREACH's children are
        // "\n <b>", FIELD and "</b>", so FIELD is at index 1.
        IsdRootElement root = new Parser().ParseString(
            "<p>Hi</p><gen:foreach name=\"Orders\">\n <b><Gen:Field Name='Id'/></b></GEN:FOREACH><asp:Label runat=server/>");
        IList top = root.GetTopLevelElements();
        Assert.Equal(3, top.Count);
        Assert.Equal("<p>Hi</p>", ((IsdTextElement)top[0]).GetText());
        Assert.Equal("<asp:Label runat=server/>", ((IsdTextElement)top[2]).GetText());
        IsdMarkupElement forEach = (IsdMarkupElement)top[1];
        Assert.Equal("GEN:FOREACH", forEach.GetPrefixedName());
        Assert.Equal("Orders", forEach.GetAttributes()["NAME"]);
        Assert.False(forEach.IsSimple());
        IsdMarkupElement field = (IsdMarkupElement)forEach.GetImmediateChildren()[1];
        Assert.Equal("FIELD", field.GetTag());
        Assert.Equal("Id", field.GetAttributes()["NAME"]);
        Assert.True(field.IsSimple());
    }

    [Fact]
    public void TagsOfTheConfiguredPrefixThatThePolicyDoesNotListStayText()
    {
        // GEN:OTHER is not in the policy's tag list, so it is passed through and merges with the
        // text around it into a single element.
        IList top = new Parser().ParseString("a<GEN:OTHER X=\"1\">b</GEN:OTHER>").GetTopLevelElements();
        Assert.Single(top);
        Assert.Equal("a<GEN:OTHER X=\"1\">b</GEN:OTHER>", ((IsdTextElement)top[0]).GetText());
    }

    [Fact]
    public void ParseFileReadsAFileAndReportsAMissingOne()
    {
        // An existing file parses normally, while a missing one makes ParseFile print a message
        // and return null rather than throw.
        string path = Path.GetTempFileName();
        File.WriteAllText(path, "<GEN:FIELD NAME=\"a\"/>");
        Assert.Single(new Parser().ParseFile(path).GetTopLevelElements());
        File.Delete(path);
        IsdRootElement missing = null;
        string output = Capture(() => missing = new Parser().ParseFile(path));
        Assert.Null(missing);
        Assert.Contains("The file " + path + " is not found", output);
    }

    [Fact]
    public void CommentsVanishAndTheirFaultsAreWarned()
    {
        IsdRootElement root = null;
        // Comment tags and what lies between them vanish, and the remaining text merges into one
        // element. The four faults are printed as warnings with 1-based columns on this single
        // line; the nested start, for example, is the 10th character.
        string output = Capture(() => root = new Parser().ParseString(
            "a<GEN:C>x<GEN:COMMENT>y</GEN:COMMENT>z</GEN:C>b<GEN:C/><GEN:COMMENT></GEN:COMMENT></GEN:C>c"));
        IList top = root.GetTopLevelElements();
        Assert.Single(top);
        Assert.Equal("azbc", ((IsdTextElement)top[0]).GetText());
        Assert.Contains("A comment start was found at line 1 column 10 within another comment which started at line 1 column 2", output);
        Assert.Contains("An end comment mark was found at line 1 column 39", output);
        Assert.Contains("An empty comment tag was found at line 1 column 48", output);
        Assert.Contains("Found empty comment body at line 1 column 56", output);

        // A comment that is never closed is warned about and only its tag is dropped, so "b"
        // remains.
        output = Capture(() => root = new Parser().ParseString("a<GEN:C>b"));
        Assert.Contains("The comment which started at line 1 column 2 was never closed", output);
        Assert.Equal("ab", ((IsdTextElement)root.GetTopLevelElements()[0]).GetText());
    }

    [Fact]
    public void LexicalErrorsGiveTheirLineAndColumn()
    {
        Assert.Contains("Lexical error around line 2 column 9", ParseError("<GEN:C>\n</GEN:C>\n<GEN:FIELD NAME=\"a/>\ny"));
        // The input ends inside the tag.
        Assert.Contains("Lexical error", ParseError("<GEN:FIELD NAME=\"a\""));
        // '?' cannot begin an attribute name.
        Assert.Contains("Lexical error", ParseError("<GEN:FIELD NAME=\"a\" ?>"));
        // The same attribute name in two cases is a duplicate.
        Assert.Contains("Lexical error around line 1 column", ParseError("x<GEN:FIELD name=\"a\" NAME=\"b\"/>"));
    }

    [Fact]
    public void IllFormedNestingIsReported()
    {
        // FOREACH, then GROUP, then the end of FOREACH: the end tag pops GROUP and mismatches it,
        // and FOREACH stays open.
        string error = ParseError("<GEN:FOREACH NAME=\"a\">\n<GEN:GROUP NAME=\"b\"></GEN:FOREACH>");
        Assert.Contains("The end tag GEN:FOREACH does not match the start tag GEN:GROUP at line 2 column 1", error);
        Assert.Contains("The start tag GEN:FOREACH is never closed", error);
        Assert.Contains("lineNumber = 2", error);
        Assert.Contains("The end tag GEN:FIELD has no start tag", ParseError("</GEN:FIELD>"));
    }

    [Fact]
    public void AttributesFollowThePolicy()
    {
        // All attribute faults of the document come out in one exception: FOREACH lacks NAME and
        // has the prohibited TYPE, "1a" is not an accepted NAME for GROUP, and FIELD lacks NAME.
        // The name "_b1" on the next line passes.
        string error = ParseError("<GEN:FOREACH TYPE=\"x\"></GEN:FOREACH>\n<GEN:GROUP NAME=\"1a\"/><GEN:FIELD/>");
        Assert.Contains("Attribute check FAILURE!", error);
        Assert.Contains("Error in element [GEN:FOREACH] . The attribute [NAME] is madatory", error);
        Assert.Contains("Error in element [GEN:FOREACH] . The attribute [TYPE] is prohibited", error);
        Assert.Contains("Bad value [1a] for attribute [NAME] of element [GEN:GROUP]", error);
        Assert.Contains("Error in element [GEN:FIELD] . The attribute [NAME] is madatory", error);
        Assert.Contains("lineNumber = 2", error);
        new Parser().ParseString("<GEN:FOREACH NAME=\"Orders\"><GEN:GROUP NAME=\"_b1\"/></GEN:FOREACH>");
        // The prefix and tag are found in any case.
        Assert.Equal("\nError in element [GEN:FOREACH] . The attribute [NAME] is madatory", Assert.Single(PolicyManager.CheckAttributes("gen:Foreach", new SortedList())));

        // A value restriction of one tag's attribute.
        string policy = File.ReadAllText(Path.Combine(xmlDir, "Parser.policy"));
        // Adds a value pattern for GROUP's NAME to every prefix entry, so "_b1" now fails while
        // "G1" passes.
        WithFile("Parser.policy", policy.Replace("</Prefix>",
            "<AttributeRestriction><Name>GROUP:NAME</Name><ValueRestriction>G[0-9]+</ValueRestriction></AttributeRestriction></Prefix>"), () =>
        {
            Assert.Contains("Bad value [_b1] for attribute [NAME] of element [GEN:GROUP]", ParseError("<GEN:GROUP NAME=\"_b1\"/>"));
            new Parser().ParseString("<GEN:GROUP NAME=\"G1\"/>");
        });
    }

    [Fact]
    public void TagsAreCheckedAgainstTheirSchema()
    {
        // TYPE="Bogus" is rejected by the schema check, which reports the line of the FIELD tag,
        // and TYPE="Number" is accepted.
        string error = ParseError("<GEN:FOREACH NAME=\"a\">\n <GEN:FIELD NAME=\"b\" TYPE=\"Bogus\"/></GEN:FOREACH>");
        Assert.Contains("'TYPE' attribute", error);
        Assert.Contains("lineNumber = 2", error);
        new Parser().ParseString("<GEN:FIELD NAME=\"b\" TYPE=\"Number\"/>");
    }

    [Fact]
    public void ABrokenPolicyFileIsReported()
    {
        string policy = File.ReadAllText(Path.Combine(xmlDir, "Parser.policy"));
        // Rewriting the schema unchanged only makes it newer. Renaming the FOREACH:TYPE
        // restriction to FOREACH then makes the policy fail validation even for plain text, and
        // the restored files parse again.
        WithFile("ParserConfigurationXML.xsd", File.ReadAllText(Path.Combine(xmlDir, "ParserConfigurationXML.xsd")), () =>
            WithFile("Parser.policy", policy.Replace("<Name>FOREACH:TYPE</Name>", "<Name>FOREACH</Name>"), () =>
                Assert.Contains("There is a problem validating parser policy file", ParseError("a"))));
        new Parser().ParseString("a");
        // The policy alone edited is validated again.
        WithFile("Parser.policy", policy.Replace("<Name>FOREACH:TYPE</Name>", "<Name>FOREACH</Name>"), () =>
            Assert.Contains("There is a problem validating parser policy file", ParseError("a")));
    }

    [Fact]
    public void AnUnsupportedTagIsAnErrorWhenThePolicySaysSo()
    {
        string policy = File.ReadAllText(Path.Combine(xmlDir, "Parser.policy"));
        // With the action set to error, an unsupported tag is a lexical error; after the restore
        // it is passed through as text again.
        WithFile("Parser.policy", policy.Replace("<Action>passthrough</Action>", "<Action>error</Action>"), () =>
            Assert.Contains("Lexical error", ParseError("<GEN:OTHER/>")));
        new Parser().ParseString("<GEN:OTHER/>");
    }

    [Fact]
    public void SerializesToXmlAndBackToImlAndPrintsTheTree()
    {
        // "&amp;" in text survives the round trip as written, and the empty FIELD tag comes back
        // as a start and end pair. The attributes live in the serializer's namespace.
        string iml = "<p>a &amp; b</p><GEN:FOREACH NAME=\"Orders\">x<GEN:FIELD NAME=\"Id\"/></GEN:FOREACH>";
        IsdRootElement root = new Parser().ParseString(iml);
        IsdXmlSerializer serializer = new IsdXmlSerializer();
        XmlElement xml = (XmlElement)root.Accept(serializer);
        Assert.Equal("IsdRootElement", xml.LocalName);
        XmlElement forEach = (XmlElement)xml.ChildNodes[1];
        Assert.Equal("FOREACH", forEach.LocalName);
        Assert.Equal("Orders", forEach.GetAttribute("NAME", IsdXmlSerializer.NameSpaceUri));
        Assert.Equal("<p>a &amp; b</p><GEN:FOREACH NAME=\"Orders\">x<GEN:FIELD NAME=\"Id\"></GEN:FIELD></GEN:FOREACH>",
            serializer.GetImlDocument(xml));

        // The printer writes one line per event, and the lines are separated by the platform's
        // newline.
        string printed = Capture(() => root.Accept(new IsdElementPrinter()));
        Assert.Equal(string.Join(Environment.NewLine, "Begin document, children as follows:",
            "Text element, content as follows:", "<p>a &amp; b</p>",
            "Begin complex markup element GEN:FOREACH, children as follows:",
            "Text element, content as follows:", "x",
            "Simple markup element GEN:FIELD with no text content.",
            "End GEN:FOREACH.", "End document.", ""), printed);
    }

    [Fact]
    public void SplitForEachRenamesTheChildrenOfEachSplit()
    {
        // With group names, each copy becomes a GROUP with the next name. A field listed in
        // newNames takes the next name from its list, and any other field gets the copy number
        // appended, giving "Name1" and "Name2".
        XmlElement forEach = (XmlElement)Serialize(
            "<GEN:FOREACH NAME=\"Orders\">a<GEN:FIELD NAME=\"Id\"/><GEN:FIELD NAME=\"Name\"/></GEN:FOREACH>").FirstChild;
        IsdXmlSerializer serializer = new IsdXmlSerializer();
        Hashtable newNames = new Hashtable();
        newNames["Id"] = new ArrayList(new[] { "Id1", "Id2" });
        ArrayList groups = IsdAppUtil.SplitForEach(forEach, newNames, new ArrayList(new[] { "G1", "G2" }));
        Assert.Equal(2, groups.Count);
        Assert.Equal("<GEN:GROUP NAME=\"G1\">a<GEN:FIELD NAME=\"Id1\"></GEN:FIELD><GEN:FIELD NAME=\"Name1\"></GEN:FIELD></GEN:GROUP>",
            serializer.GetImlDocument((XmlElement)groups[0]));
        Assert.Equal("<GEN:GROUP NAME=\"G2\">a<GEN:FIELD NAME=\"Id2\"></GEN:FIELD><GEN:FIELD NAME=\"Name2\"></GEN:FIELD></GEN:GROUP>",
            serializer.GetImlDocument((XmlElement)groups[1]));

        // Without group names the copies' children come back flat: 3 children in each of 2 copies
        // give 6 nodes, and an empty newNames gives null.
        ArrayList nodes = IsdAppUtil.SplitForEach(forEach, newNames, null);
        Assert.Equal(6, nodes.Count);
        Assert.Null(IsdAppUtil.SplitForEach(forEach, new Hashtable(), null));
    }

    [Fact]
    public void SplitForEachV2MakesASubGroupForEachPrefixAndSuffix()
    {
        // Each prefix and suffix pair gives an inner GROUP named by the prefix, whose field names
        // are the prefix, the name and the suffix, such as "x_Id_1". The inner groups sit in an
        // outer GROUP that keeps the FOREACH's NAME and has TYPE="ForEach". A pair with only one
        // string makes the result null.
        XmlElement forEach = (XmlElement)Serialize(
            "<GEN:FOREACH NAME=\"Orders\">a<GEN:FIELD NAME=\"Id\"/></GEN:FOREACH>").FirstChild;
        ArrayList pairs = new ArrayList();
        pairs.Add(new[] { "x_", "_1" });
        pairs.Add(new[] { "y_", "_2" });
        XmlElement group = IsdAppUtil.SplitForEachV2(forEach, pairs);
        Assert.Equal("<GEN:GROUP NAME=\"Orders\" TYPE=\"ForEach\">\n" +
            "<GEN:GROUP NAME=\"x_\">a<GEN:FIELD NAME=\"x_Id_1\"></GEN:FIELD></GEN:GROUP>\n" +
            "<GEN:GROUP NAME=\"y_\">a<GEN:FIELD NAME=\"y_Id_2\"></GEN:FIELD></GEN:GROUP>\n</GEN:GROUP>",
            new IsdXmlSerializer().GetImlDocument(group));
        pairs.Add(new[] { "z_" });
        Assert.Null(IsdAppUtil.SplitForEachV2(forEach, pairs));
    }

    [Fact]
    public void DebugLevelsPrintTheTokens()
    {
        // Level 1 prints each ANTLR token with its text, type number and position but none of the
        // "******" lines. Level 2 also prints each ImlToken's type, position and text.
        Parser parser = new Parser();
        parser.SetDebugLevel(1);
        string output = Capture(() => parser.ParseString("a<GEN:FIELD NAME=\"x\"/>"));
        Assert.Contains("Token = [\"a\",<4>,line=1,col=1]", output);
        Assert.Contains("Token = [\"<GEN:FIELD NAME=\"x\"/>\",<6>,line=1,col=2]", output);
        Assert.DoesNotContain("******", output);
        parser.SetDebugLevel(2);
        output = Capture(() => parser.ParseString("a<GEN:FIELD NAME=\"x\"/>"));
        Assert.Contains("[EmptyTag, line = 1 column = 2]", output);
        Assert.Contains("IML Token text (excluding [])[a]", output);
    }
}
