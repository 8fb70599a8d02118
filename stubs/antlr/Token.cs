// Stand-in for the ANTLR 2 C# runtime's antlr.Token: a token's type, text, line and column.
namespace antlr
{
    public class Token
    {
        /// <summary>
        /// These are read-only here, whereas ANTLR's token classes offer setters such as setText.
        /// </summary>
        private readonly string text;
        private readonly int line;
        private readonly int column;

        public Token(int type, string text, int line, int column)
        {
            Type = type;
            this.text = text;
            this.line = line;
            this.column = column;
        }

        public int Type { get; }
        public int getLine() { return line; }
        public int getColumn() { return column; }
        public string getText() { return text; }

        public override string ToString()
        {
            return "[\"" + text + "\",<" + Type + ">,line=" + line + ",col=" + column + "]";
        }
    }
}
