namespace GalvaVik.Designer.ImlParser
{
	using System;
	using System.IO;
	using System.Collections;
	using System.Text.RegularExpressions;

	/// <summary>
	/// This class is the driving entry mechanism for the parsing of an IML input file.
	/// It instantiates a parser and gets it to parse the input file.
	/// All errors include precise location (line and column) information to help in finding the errant 
	/// line in the IML.
	/// </summary>
	public class Parser {
		private int debugLevel = 0;
		private string filename = "";
		/// <summary>
		/// Takes an input iml file and returns a layer of markup elements and text.
		/// </summary>
		/// <param name="filePath">Absolute path to file contains of IML.</param>
		/// <returns>IsdRootElement of the parsed file, or null if the file is not found.</returns>
		public IsdRootElement ParseFile(string filePath)
		{
			filename = filePath;
			StreamReader textReader = null;
			try
			{
				textReader = new StreamReader(filePath);				
			}
			catch (System.IO.FileNotFoundException)
			{
				Console.Out.WriteLine("The file " + filePath + " is not found");
				return null;
			}
			try
			{
				return Parse(textReader);
			}
			finally
			{
				textReader.Close();
			}
		}
		
		/// <summary>
		/// Takes an input iml file and returns a layer of markup elements and text.
		/// </summary>
		/// <param name="content">A string that contians IML.</param>
		/// <returns>IsdRootElement where IML prefixed tags are instance IsdMarkupElement and
		/// text are </returns>
		public IsdRootElement ParseString(String content)
		{
			IsdRootElement retElement = null;
			System.IO.StringReader textReader = null;
			try
			{
				textReader = new StringReader(content);
			}
			catch (Exception)
			{
				System.Console.Out.WriteLine("The stream could not be initialized to the string.");
				return null;
			}
			try
			{
				retElement = Parse(textReader);
			}
			finally
			{
				textReader.Close();
			}
			return retElement;
		}		
		private static bool IsWhiteSpaceOnly(string text)
		{			
			Regex reg = new Regex(@"\S");
			return !reg.IsMatch(text);
		}
		private IsdRootElement Parse(TextReader toParse)
		{
			IList topLevelElements = new ArrayList();
			string parserConfigurationXmlSchemaFile = "";
			string parserPolicyFile                 = "";
			
			// Take the parser policy schema file from the default location.
			string installDirectory                 = ImlParserUtil.GetInstallDirectory();
			parserConfigurationXmlSchemaFile = installDirectory+"\\Designer\\"+"XML\\ParserConfigurationXML.xsd"; 
			parserPolicyFile                 = installDirectory+"\\Designer\\"+"XML\\Parser.policy"; 
					
			PolicyManager.Init(parserConfigurationXmlSchemaFile, parserPolicyFile);
			topLevelElements = PolicyManager.ValidatePolicy();
			if (topLevelElements.Count != 0)
			{
				topLevelElements.Add("There is a problem validating parser policy file " + parserPolicyFile);
				throw new ImlParseException(topLevelElements);
			}
			topLevelElements = PolicyManager.ReadPolicy();
			if (topLevelElements.Count != 0)
			{
				topLevelElements.Add("There is a problem reading parser policy file " + parserPolicyFile);
				throw new ImlParseException(topLevelElements);
			}
			IMLLexer lexer = new IMLLexer(new antlr.CharBuffer(toParse));
			bool done = false;
			antlr.Token t = null;	
			antlr.Token triggerToken = null;
			int exBeginLine = 0;
			int exBeginColumn = 0;
			try
			{
				try
				{
					while(!done)
					{
						t = lexer.nextToken();
						if (t != null)
						{
							exBeginLine   = t.getLine();
							exBeginColumn = t.getColumn();
							string textStr = t.getText();
							if (textStr != null && !IsWhiteSpaceOnly(textStr))
							{
								triggerToken = t;
							}
							if (debugLevel > 0)
							{
								Console.Out.WriteLine("Token = " + t);
							}
							if (t.Type == IMLLexerTokenTypes.EOF)
							{
								done = true;
							}
						}
					}
				}
				catch (Exception)
				{
					topLevelElements = new ArrayList();
					ImlParseMessage lexerError = new ImlParseMessage();
					string lexerException = "Lexical error around line " + exBeginLine + " column " +
						exBeginColumn + " in file : " + filename + " .";
					if (t != null)
					{
						lexerException = lexerException + "Last token = " + triggerToken;
						ImlToken imlToken = new ImlToken();
						imlToken.beginLine   = exBeginLine;
						imlToken.beginColumn = exBeginColumn;
						imlToken.text        = "";
						lexerError.token = imlToken;
					}
					lexerError.rawErrorMessage = lexerException;
					topLevelElements.Add(lexerError);
					throw new ImlParseException(topLevelElements);
				}
			}
			finally
			{
				toParse.Close();
			}
			if (debugLevel == 2)
			{
				lexer.tokenManager.Print();
			}
			lexer.tokenManager.ApplyFilters();
			
			topLevelElements = lexer.tokenManager.CheckWellFormedness();
			if (topLevelElements.Count != 0)
			{
				throw new ImlParseException(topLevelElements);
			}

			topLevelElements = lexer.tokenManager.CheckAttributes();
			if (topLevelElements.Count != 0)
			{
				string failureMsg = "Attribute check FAILURE!";
				if (filename.Length != 0)
				{
					failureMsg = failureMsg + " File " + filename;
				}
				topLevelElements.Add(failureMsg);
				throw new ImlParseException(topLevelElements);
			}
			IsdElementFactory elementFactory = new IsdElementFactory();
			IsdRootElement rootElement = new IsdRootElement(elementFactory.ConstructDom(lexer.tokenManager.GetTokenList()));
			// Run semantic validations to check if the schema compliant IML is logically valid over and above
			// the grammatical validations.
			topLevelElements = PolicyManager.RunSemanticValidations(rootElement);
			if (topLevelElements.Count != 0)
			{
				string failureMsg = "Semantic validation FAILURE!";
				if (filename.Length != 0)
				{
					failureMsg = failureMsg + " File " + filename;
				}
				topLevelElements.Add(failureMsg);
				throw new ImlParseException(topLevelElements);
			}
			rootElement.ValidateMarkupElements();
			return rootElement;
		}
		/// <summary>
		/// Sets the debug level for logging, default is 0=no debugging.
		/// </summary>
		/// <param name="level">Greater than 0 for debugging.</param>
		public void SetDebugLevel(int level) 
		{
			this.debugLevel = level;
		}
	}
}
