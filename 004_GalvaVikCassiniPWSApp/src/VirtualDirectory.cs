using System;
using System.IO;

namespace GalvaVik.Cassini
{
	/// <summary>
	/// A virtual path of the server, such as /demo, and the folder it serves; a relative folder
	/// stands in the program's folder.
	/// </summary>
	public class VirtualDirectory
	{
		public readonly string VirtualPath;
		public readonly string PhysicalPath;

		public VirtualDirectory(string virtualPath, string physicalPath)
		{
			VirtualPath = "/" + virtualPath.Trim('/');
			PhysicalPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, physicalPath));
		}
	}
}
