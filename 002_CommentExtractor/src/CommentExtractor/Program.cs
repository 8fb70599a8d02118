/*
 * Runs the extraction in a fixed order. It parses the options, then reads the core library, each
 * reference and finally the documented assembly into one Resolver. Next it walks every source
 * file's syntax tree with a CommentVisitor that feeds the shared DocGenerator, and only then saves
 * the XML. Status goes to standard output and errors to standard error, and the exit code is 0 on
 * success, 2 for a usage error and 1 for any exception.
 */
using System;
using System.Collections;
using System.Reflection;
using ICSharpCode.SharpRefactory.Parser.VB;

namespace CommentExtractor
{
	/// <summary>
	/// Writes the XML documentation file of a Visual Basic assembly from the ''' comments of its sources.
	/// </summary>
	public class Program : IMessageRecipient
	{
		public void DisplayStatusMessage(string message)
		{
			Console.WriteLine(message);
		}

		public void DisplayErrorMessage(string message)
		{
			Console.Error.WriteLine(message);
		}

		public static int Main(string[] args)
		{
			IMessageRecipient messages = new Program();
			try {
				Options options = new Options(args);
				// Both /assembly: and /out: are required; with no source files the output simply
				// has no members.
				if (options.AssemblyFile == null || options.OutputFile == null) {
					messages.DisplayErrorMessage("Usage: CommentExtractor /assembly:<file> [/reference:<file>]... [/rootnamespace:<name>] " +
						"[/imports:<namespace>,...] /out:<file> <source file>...");
					return 2;
				}
				ArrayList loaded = new ArrayList();
				// Answers the runtime's requests for an assembly it cannot find by returning the
				// already loaded one with exactly the same full name, or null.
				AppDomain.CurrentDomain.AssemblyResolve += delegate(object sender, ResolveEventArgs e) {
					foreach (Assembly assembly in loaded) {
						if (assembly.FullName == e.Name) return assembly;
					}
					return null;
				};
				Resolver resolver = new Resolver(options, messages);
				// The flag passed to ReadAssembly is true for the core library and every
				// reference, and false only for the documented assembly.
				resolver.ReadAssembly(typeof(object).Assembly, true);
				foreach (string reference in options.References) {
					loaded.Add(Common.LoadAssemblyFile(reference));
					resolver.ReadAssembly((Assembly)loaded[loaded.Count - 1], true);
				}
				Assembly documented = Common.LoadAssemblyFile(options.AssemblyFile);
				// It is added to the list before it is read, so requests for it by name also
				// resolve.
				loaded.Add(documented);
				resolver.ReadAssembly(documented, false);
				DocGenerator docGenerator = new DocGenerator(resolver);
				foreach (string sourceFile in options.SourceFiles) {
					messages.DisplayStatusMessage("Reading " + sourceFile);
					VBParser.ParseFile(sourceFile).AcceptVisitor(new CommentVisitor(docGenerator, resolver, options.RootNamespace), null);
				}
				// The assembly's simple name, without version or culture, goes into the <name>
				// element.
				docGenerator.Save(options.OutputFile, documented.GetName().Name);
				messages.DisplayStatusMessage("Wrote " + options.OutputFile);
				return 0;
			} catch (Exception e) {
				messages.DisplayErrorMessage(e.Message);
				return 1;
			}
		}
	}
}
