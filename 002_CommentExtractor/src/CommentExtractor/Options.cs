/*
 * Turns the command-line arguments into public fields: each /name:value switch sets or extends its
 * field, and every other argument is taken as a source file.
 */
using System;
using System.Collections;
using System.IO;
using System.Runtime.InteropServices;

namespace CommentExtractor
{
	/// <summary>
	/// The command line: /assembly:, /reference: (a file, or one of the framework folder), /rootnamespace:,
	/// /imports: (comma-separated), /out: and the source files.
	/// </summary>
	public class Options
	{
		public string AssemblyFile;
		public ArrayList References = new ArrayList();
		public string RootNamespace = "";
		public string[] GlobalImports = new string[0];
		public string OutputFile;
		public ArrayList SourceFiles = new ArrayList();

		public Options(string[] args)
		{
			foreach (string arg in args) {
				int colon = arg.IndexOf(':');
				// Only an argument that starts with '/' and has a colon after it is a switch, and
				// its name is lower-cased; "/OUT:doc.xml" gives "out" and "doc.xml", while "a.vb"
				// or "/x" gives name "" and stays whole.
				string name = arg.StartsWith("/") && colon > 0 ? arg.Substring(1, colon - 1).ToLower() : "";
				string value = name == "" ? arg : arg.Substring(colon + 1);
				switch (name) {
					case "assembly": AssemblyFile = value; break;
					case "reference":
						// A reference that is not an existing file is looked for in the running
						// framework's directory, so "/reference:System.dll" names the framework
						// copy.
						References.Add(File.Exists(value) ? value : Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), value));
						break;
					case "rootnamespace": RootNamespace = value; break;
					case "imports": GlobalImports = value.Split(new char[] {','}, StringSplitOptions.RemoveEmptyEntries); break;
					case "out": OutputFile = value; break;
					case "": SourceFiles.Add(value); break;
					// Main catches this and exits with code 1.
					default: throw new ArgumentException("Unknown option " + arg);
				}
			}
		}
	}
}
