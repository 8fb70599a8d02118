/*
 * Static helpers for the parser: flattening an exception chain into a list of messages, changing
 * the case of attribute names, and finding a directory relative to the running assembly.
 */
using System;
using System.Collections;
using System.Globalization;


namespace GalvaVik.Designer.ImlParser
{
    public class ImlParserUtil
    {
        /// <summary>
        /// Walks the InnerException links first, then appends the messages innermost first; for A
        /// wrapping B wrapping C, the list receives C, B, A. The Stack reverses the order of the
        /// walk.
        /// </summary>
        public static void GetAllExceptionMessages(Exception ex, IList messageList)
        {
            Stack reverseList = new Stack();
            Exception curEx = ex;
            while (curEx.InnerException != null) {
                reverseList.Push(curEx.InnerException.Message);
                curEx = curEx.InnerException;
            }

            while (reverseList.Count != 0) {
                messageList.Add(reverseList.Pop());
            }
            messageList.Add(ex.Message);
        }

        public static IDictionary ConvertTo(IDictionary attributes, bool toUpperCase)
        {
            // A new SortedList is built, so keys come out ordered; values are copied unchanged,
            // and every key and value must be a string or the cast throws.
            IDictionary newAttributes = new SortedList();
            foreach (DictionaryEntry attributePair in attributes)
            {
                string oldName = (string) attributePair.Key;
                string oldValue = (string) attributePair.Value;
                if (toUpperCase) {
                    newAttributes.Add(oldName.ToUpper(CultureInfo.InvariantCulture), oldValue);
                } else {
                    newAttributes.Add(oldName.ToLower(CultureInfo.InvariantCulture), oldValue);
                }
            }
            return newAttributes;
        }

        /// <summary>
        /// Goes up from the assembly file's folder two more levels: for /app/bin/Debug/x.dll it
        /// returns /app.
        /// </summary>
        public static string GetInstallDirectory()
        {
            System.Reflection.Assembly curAssembly = System.Reflection.Assembly.GetExecutingAssembly();
            string assemblyLocation = curAssembly.Location;
            System.IO.DirectoryInfo assemblyParentDir = System.IO.Directory.GetParent(assemblyLocation);
            assemblyParentDir = assemblyParentDir.Parent;
            assemblyParentDir = assemblyParentDir.Parent;
            string installDir = assemblyParentDir.FullName;
            return installDir;
        }
    }
}
