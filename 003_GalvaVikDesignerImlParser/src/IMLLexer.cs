/*
 * Reads characters one at a time from an ANTLR buffer through Consume, which keeps line and column
 * current. Each nextToken call yields either one run of text or one whole tag of a configured
 * prefix, judged by lookahead alone. For a tag, ReadTag gathers the raw text and parses the name
 * and attributes into the same ImlToken. Every token except end of input is recorded in
 * tokenManager in the same order as the returned ANTLR tokens, so the two stay in step. A
 * malformed tag raises FormatException.
 */
namespace GalvaVik.Designer.ImlParser
{
	using System;
	using System.Collections;
	using System.Globalization;
	using System.Text;

	/// <summary>
	/// Splits IML text into text runs and the tags of the prefixes that the parser policy configures.
	/// Each token goes to tokenManager as an ImlToken; a tag of another prefix stays text.
	/// </summary>
	public class IMLLexer
	{
		public ImlTokenManager tokenManager = new ImlTokenManager();
		private antlr.CharBuffer input;
		private int line = 1;
		private int column = 1;

		public IMLLexer(antlr.CharBuffer input)
		{
			this.input = input;
		}

		public antlr.Token nextToken()
		{
			// The position is taken before any character is consumed, so it marks the token's
			// first character.
			int beginLine = line;
			int beginColumn = column;
			// End of input returns an EOF token and records no ImlToken.
			if (input.LA(1) == antlr.CharBuffer.EOF_CHAR)
			{
				return new antlr.Token(IMLLexerTokenTypes.EOF, null, beginLine, beginColumn);
			}
			StringBuilder text = new StringBuilder();
			ImlToken imlToken = new ImlToken();
			imlToken.beginLine = beginLine;
			imlToken.beginColumn = beginColumn;
			int tokenType = IMLLexerTokenTypes.PCDATA;
			if (StartsConfiguredTag())
			{
				ReadTag(imlToken, text);
				// EmptyTag and StartFullTag both become TAG_START, and only EndFullTag becomes
				// TAG_END.
				tokenType = imlToken.type == ImlToken.ImlTokenTypes.EndFullTag ? IMLLexerTokenTypes.TAG_END : IMLLexerTokenTypes.TAG_START;
				// An unsupported tag keeps its full raw text but goes out as PCDATA.
				if (!IsSupportedTag(imlToken.prefixedName))
				{
					imlToken.type = ImlToken.ImlTokenTypes.PassthroughText;
					tokenType = IMLLexerTokenTypes.PCDATA;
				}
			}
			else
			{
				// The first character is always taken, so a '<' that does not start a configured
				// tag opens its own run; "<p>Hi</p>" gives the runs "<p>Hi" and "</p>".
				do
				{
					text.Append(Consume());
				} while (input.LA(1) != '<' && input.LA(1) != antlr.CharBuffer.EOF_CHAR);
				imlToken.type = ImlToken.ImlTokenTypes.PassthroughText;
			}
			imlToken.text = text.ToString();
			tokenManager.Add(imlToken);
			return new antlr.Token(tokenType, imlToken.text, beginLine, beginColumn);
		}

		/// <summary>
		/// Only the lookahead checks in nextToken keep text runs away from end of input, so here
		/// end of input can only mean an unfinished tag.
		/// </summary>
		private char Consume()
		{
			char c = input.LA(1);
			if (c == antlr.CharBuffer.EOF_CHAR)
			{
				throw new FormatException("The input ends inside a tag");
			}
			input.consume();
			// A newline starts the next line at column 1, so columns count from 1.
			if (c == '\n')
			{
				line++;
				column = 1;
			}
			else
			{
				column++;
			}
			return c;
		}

		private static bool IsNameChar(char c)
		{
			return c != antlr.CharBuffer.EOF_CHAR && (char.IsLetterOrDigit(c) || c == '_' || c == '-' || c == '.');
		}

		/// <summary>
		/// Looks ahead without consuming anything: '&lt;', an optional '/', name characters, then
		/// ':'. For "&lt;/gen:x" the prefix is "gen" and LA(6) is ':'. Whitespace after '&lt;'
		/// means no tag.
		/// </summary>
		private bool StartsConfiguredTag()
		{
			if (input.LA(1) != '<') return false;
			int i = input.LA(2) == '/' ? 3 : 2;
			StringBuilder prefix = new StringBuilder();
			while (IsNameChar(input.LA(i)))
			{
				prefix.Append(input.LA(i++));
			}
			return input.LA(i) == ':' && prefix.Length > 0 && PolicyManager.IsConfiguedPrefix(prefix.ToString());
		}

		private string ReadName(StringBuilder text)
		{
			StringBuilder name = new StringBuilder();
			while (IsNameChar(input.LA(1)))
			{
				name.Append(Consume());
			}
			text.Append(name);
			return name.ToString();
		}

		private void SkipWhiteSpace(StringBuilder text)
		{
			while (input.LA(1) != antlr.CharBuffer.EOF_CHAR && char.IsWhiteSpace(input.LA(1)))
			{
				text.Append(Consume());
			}
		}

		private void Expect(char expected, StringBuilder text)
		{
			char c = Consume();
			text.Append(c);
			if (c != expected)
			{
				throw new FormatException("Expected '" + expected + "' but found '" + c + "' at line " + line + " column " + column);
			}
		}

		/// <summary>
		/// Each character read is appended to text, so the token keeps the tag exactly as written
		/// while the name and attributes are parsed from it.
		/// </summary>
		private void ReadTag(ImlToken imlToken, StringBuilder text)
		{
			text.Append(Consume());
			bool endTag = input.LA(1) == '/';
			if (endTag) text.Append(Consume());
			string prefix = ReadName(text);
			Expect(':', text);
			imlToken.prefixedName = prefix + ":" + ReadName(text);
			// The attribute keys ignore case, so "name" and "NAME" are the same key and the second
			// Add throws.
			imlToken.attributes = new SortedList(StringComparer.OrdinalIgnoreCase);
			SkipWhiteSpace(text);
			// An end tag allows only whitespace after its name, then '>'; an attribute here makes
			// Expect throw.
			if (endTag)
			{
				Expect('>', text);
				imlToken.type = ImlToken.ImlTokenTypes.EndFullTag;
				return;
			}
			while (input.LA(1) != '>' && input.LA(1) != '/')
			{
				string attrName = ReadName(text);
				// An empty name means a character that cannot begin one, such as '?'; it is
				// consumed only to show it in the message, and at end of input Consume throws
				// first.
				if (attrName.Length == 0)
				{
					throw new FormatException("Unexpected '" + Consume() + "' in tag " + imlToken.prefixedName);
				}
				SkipWhiteSpace(text);
				Expect('=', text);
				SkipWhiteSpace(text);
				StringBuilder value = new StringBuilder();
				char quote = input.LA(1);
				// A quoted value may span lines and runs to the matching quote, and the quotes are
				// kept in the raw text but stripped from the stored value. An unquoted value ends
				// at '>', whitespace or end of input.
				if (quote == '"' || quote == '\'')
				{
					value.Append(Consume());
					while (input.LA(1) != quote)
					{
						value.Append(Consume());
					}
					value.Append(Consume());
				}
				else
				{
					while (input.LA(1) != '>' && input.LA(1) != antlr.CharBuffer.EOF_CHAR && !char.IsWhiteSpace(input.LA(1)))
					{
						value.Append(Consume());
					}
				}
				text.Append(value);
				imlToken.attributes.Add(attrName, ImlToken.RemoveBeginEndQuot(value.ToString()));
				SkipWhiteSpace(text);
			}
			imlToken.type = ImlToken.ImlTokenTypes.StartFullTag;
			// A '/' marks an empty tag, and it must be followed directly by '>'.
			if (input.LA(1) == '/')
			{
				text.Append(Consume());
				imlToken.type = ImlToken.ImlTokenTypes.EmptyTag;
			}
			Expect('>', text);
		}

		/// <summary>
		/// A tag is supported unless its prefix's policy lists SupportedTags without it. An unsupported
		/// tag stays text, or is an error when UnSupportedTags asks for one.
		/// </summary>
		private static bool IsSupportedTag(string prefixedName)
		{
			// Only the first policy entry whose name equals the prefix, ignoring case, and that
			// has a Tags list decides. The list is split on whitespace and compared upper-cased,
			// so with Tags "foreach field", "gen:Field" matches as "FIELD". A prefix without such
			// an entry is supported.
			string[] arr = prefixedName.Split(':');
			foreach (PrefixType prefixPolicy in PolicyManager.parserPolicy.LexerPolicy)
			{
				if (string.Compare(prefixPolicy.Name, arr[0], true, CultureInfo.InvariantCulture) != 0 ||
					prefixPolicy.SupportedTags == null || prefixPolicy.SupportedTags.Tags == null)
				{
					continue;
				}
				string[] tags = prefixPolicy.SupportedTags.Tags.ToUpper(CultureInfo.InvariantCulture).Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
				if (Array.IndexOf(tags, arr[1].ToUpper(CultureInfo.InvariantCulture)) >= 0)
				{
					return true;
				}
				if (prefixPolicy.UnSupportedTags != null && prefixPolicy.UnSupportedTags.Action == UnsupportedTagActionType.error)
				{
					throw new FormatException("The tag " + prefixedName + " is not supported");
				}
				return false;
			}
			return true;
		}
	}
}
