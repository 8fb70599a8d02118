using System.Collections.Specialized;
using System.Xml;

namespace GalvaVik.Configuration
{
	/// <summary>
	/// The appSettings of a configuration file, by key in the order of the file.
	/// A file that can't be read throws.
	/// </summary>
	public class AppSettingsReader : NameValueCollection
	{
		public AppSettingsReader(string fileName)
		{
			XmlDocument document = new XmlDocument();
			document.Load(fileName);
			foreach (XmlElement setting in document.SelectNodes("/configuration/appSettings/add"))
			{
				Add(setting.GetAttribute("key"), setting.GetAttribute("value"));
			}
		}
	}
}
