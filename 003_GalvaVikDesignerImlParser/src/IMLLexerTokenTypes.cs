/// <summary>
/// Holds integer codes for the lexer's token kinds as constants. EOF is 1, and the other codes run
/// from 3 to 23 with no 2. Each code is distinct, so a token type number maps back to exactly one
/// name.
/// </summary>
public class IMLLexerTokenTypes
{
	public const int EOF = 1;
	public const int NULL_TREE_LOOKAHEAD = 3;
	public const int PCDATA = 4;
	public const int PCDATA_DATA = 5;
	public const int TAG_START = 6;
	public const int TAG_END = 7;
	public const int ATTR = 8;
	public const int ATTR_VALUE = 9;
	public const int WORD = 10;
	public const int STRING = 11;
	public const int HEXNUM = 12;
	public const int INT = 13;
	public const int HEXINT = 14;
	public const int HEXDIGIT = 15;
	public const int STRING_NO_QUOTE = 16;
	public const int NAME = 17;
	public const int NAMECHAR = 18;
	public const int DIGIT = 19;
	public const int LETTER = 20;
	public const int WS = 21;
	public const int ESC = 22;
	public const int NL = 23;
}
