// Stand-in for the ANTLR 2 C# runtime's antlr.CharBuffer: characters of a TextReader, with look-ahead.
using System.IO;
using System.Text;

namespace antlr
{
    public class CharBuffer
    {
        public const char EOF_CHAR = (char)0xFFFF;
        private readonly TextReader input;
        private readonly StringBuilder queue = new StringBuilder();

        public CharBuffer(TextReader input)
        {
            this.input = input;
        }

        /// <summary>The i-th character ahead (1 is the current one), or EOF_CHAR past the end.</summary>
        public char LA(int i)
        {
            while (queue.Length < i)
            {
                int c = input.Read();
                if (c < 0) return EOF_CHAR;
                queue.Append((char)c);
            }
            return queue[i - 1];
        }

        public void consume()
        {
            if (LA(1) != EOF_CHAR) queue.Remove(0, 1);
        }
    }
}
