using System;
using System.Xml;

namespace GalvaVik.Designer.ImlParser.Example
{
    /// <summary>
    /// Parses the IML file named on the command line, prints its tree, its XML and the IML back from that XML.
    /// </summary>
    public class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("Usage: ImlParserExample <file.iml>");
                return 2;
            }
            try
            {
                IsdRootElement root = new Parser().ParseFile(args[0]);
                if (root == null) return 1;
                root.Accept(new IsdElementPrinter());
                IsdXmlSerializer serializer = new IsdXmlSerializer();
                XmlElement xml = (XmlElement)root.Accept(serializer);
                Console.WriteLine(xml.OuterXml);
                Console.WriteLine(serializer.GetImlDocument(xml));
                return 0;
            }
            catch (ImlParseException e)
            {
                Console.Error.WriteLine(e);
                return 1;
            }
        }
    }
}
