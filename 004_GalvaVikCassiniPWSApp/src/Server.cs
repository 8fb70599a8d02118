using System;
using System.Collections;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Web;

namespace GalvaVik.Cassini
{
	/// <summary>
	/// The personal web server. It takes its port when made, so that a port in use throws there, and
	/// serves from Start until Stop. A request goes to the virtual directory whose path begins its URL,
	/// and ASP.NET processes it there, in one application domain for each virtual directory.
	/// </summary>
	public class Server
	{
		private const int LOG_NORMAL	= 1;
		private const int LOG_REQUESTS	= 2;
		private const int LOG_ALL		= 5;

		private readonly int			_port;
		private readonly TcpListener	_listener;
		private readonly string			_logFileName;
		private readonly int			_logLevel;
		private ArrayList				_virtualDirectories;
		// The applications outlive a Server, so that Stop unloads none (an unload as the program exits never
		// ends): the next Server takes over those it serves and unloads the others.
		private static readonly Hashtable	_hosts = new Hashtable();
		private static readonly Hashtable	_domains = new Hashtable();

		public Server(int port, ArrayList virtualDirectories, string logFileName, int logLevel)
		{
			_port				= port;
			_logFileName		= logFileName;
			_logLevel			= logLevel;
			_listener			= new TcpListener(IPAddress.Loopback, port);
			_listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
			_listener.Start();
			RefreshVirtualDirectories(virtualDirectories);
		}

		public void Start()
		{
			// The window's thread alone keeps the program running.
			Thread.CurrentThread.IsBackground = true;
			Log("Serving on port " + _port, LOG_NORMAL);
			while (true)
			{
				Socket socket;
				try
				{
					socket = _listener.AcceptSocket();
				}
				catch (Exception)
				{
					return; // Stop closed the listener
				}
				ThreadPool.QueueUserWorkItem(new WaitCallback(Serve), socket);
			}
		}

		public void Stop()
		{
			_listener.Stop();
			Log("Server stopped", LOG_NORMAL);
		}

		/// <summary>
		/// Serves these virtual directories from now on; the applications of the others end.
		/// </summary>
		public void RefreshVirtualDirectories(ArrayList virtualDirectories)
		{
			lock (_hosts)
			{
				_virtualDirectories = new ArrayList(virtualDirectories);
				foreach (string key in new ArrayList(_hosts.Keys))
				{
					bool kept = false;
					foreach (VirtualDirectory directory in _virtualDirectories)
					{
						kept |= key == Key(directory);
					}
					if (!kept)
					{
						AppDomain domain = (AppDomain)_domains[key];
						_hosts.Remove(key);
						_domains.Remove(key);
						try { AppDomain.Unload(domain); } catch (Exception) {}
					}
				}
			}
			Log("Virtual directories: " + _virtualDirectories.Count, LOG_NORMAL);
		}

		private void Serve(object state)
		{
			Socket socket = (Socket)state;
			try
			{
				using (NetworkStream stream = new NetworkStream(socket, true))
				{
					// The request's head, up to its empty line, then a body of Content-Length bytes.
					MemoryStream received = new MemoryStream();
					byte[] buffer = new byte[8192];
					int headLength;
					while ((headLength = Encoding.ASCII.GetString(received.ToArray()).IndexOf("\r\n\r\n")) < 0)
					{
						int count = stream.Read(buffer, 0, buffer.Length);
						if (count <= 0) return;
						received.Write(buffer, 0, count);
					}
					string[] lines = Encoding.ASCII.GetString(received.ToArray(), 0, headLength).Split(new string[] {"\r\n"}, StringSplitOptions.None);
					string[] requestLine = lines[0].Split(' ');
					ArrayList headers = new ArrayList();
					int contentLength = 0;
					for (int i = 1; i < lines.Length; i++)
					{
						int colon = lines[i].IndexOf(':');
						if (colon <= 0) continue;
						headers.Add(lines[i].Substring(0, colon).Trim());
						headers.Add(lines[i].Substring(colon + 1).Trim());
						if (string.Compare((string)headers[headers.Count - 2], "Content-Length", true) == 0)
						{
							contentLength = int.Parse((string)headers[headers.Count - 1]);
						}
					}
					MemoryStream body = new MemoryStream();
					body.Write(received.ToArray(), headLength + 4, (int)received.Length - headLength - 4);
					while (body.Length < contentLength)
					{
						int count = stream.Read(buffer, 0, buffer.Length);
						if (count <= 0) return;
						body.Write(buffer, 0, count);
					}
					byte[] response = Respond(requestLine[0], requestLine[1], (string[])headers.ToArray(typeof(string)), body.ToArray());
					stream.Write(response, 0, response.Length);
					Log(lines[0] + " -> " + Encoding.ASCII.GetString(response, 0, Math.Min(response.Length, 64)).Split('\r')[0], LOG_REQUESTS);
					Log(string.Join("\r\n", lines, 1, lines.Length - 1), LOG_ALL);
				}
			}
			catch (Exception e)
			{
				Log("Exception: " + e.Message, LOG_NORMAL);
			}
		}

		private byte[] Respond(string verb, string rawUrl, string[] headers, byte[] body)
		{
			int question = rawUrl.IndexOf('?');
			string path = HttpUtility.UrlDecode(question < 0 ? rawUrl : rawUrl.Substring(0, question));
			string query = question < 0 ? "" : rawUrl.Substring(question + 1);
			VirtualDirectory match = null;
			lock (_hosts)
			{
				foreach (VirtualDirectory directory in _virtualDirectories)
				{
					string virtualPath = directory.VirtualPath;
					bool begins = virtualPath == "/" || string.Compare(path, virtualPath, true) == 0 ||
						path.StartsWith(virtualPath + "/", StringComparison.OrdinalIgnoreCase);
					if (begins && (match == null || virtualPath.Length > match.VirtualPath.Length))
					{
						match = directory;
					}
				}
			}
			if (match == null)
			{
				return Response(404, "Not Found", "Content-Type: text/html\r\n", Encoding.UTF8.GetBytes("<html><body><h1>404 Not Found</h1></body></html>"));
			}
			string page = path.Substring(Math.Min(path.Length, match.VirtualPath.Length)).TrimStart('/');
			Host host = GetHost(match, null);
			try
			{
				return host.Process(verb, rawUrl, page, query, headers, body, _port);
			}
			catch (AppDomainUnloadedException)
			{
				// ASP.NET ended the application, as when its web.config changes: a new one serves.
				return GetHost(match, host).Process(verb, rawUrl, page, query, headers, body, _port);
			}
		}

		/// <summary>
		/// The Host of a virtual directory's application, made afresh the first time and in place of an ended one.
		/// </summary>
		private Host GetHost(VirtualDirectory directory, Host ended)
		{
			string key = Key(directory);
			lock (_hosts)
			{
				if (_hosts[key] == null || _hosts[key] == ended)
				{
					// ApplicationHost.CreateApplicationHost would look for this program in the site's folder:
					// the domain is made here with the site's folder as its base and bin as its private path,
					// the Host loaded from this program's file, and with the data by which the ASP.NET
					// runtime finds its application.
					string physicalPath = directory.PhysicalPath.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
					string id = "PWSApp" + directory.VirtualPath.Replace('/', '_') + "_" + DateTime.Now.Ticks;
					AppDomainSetup setup = new AppDomainSetup();
					setup.ApplicationBase = physicalPath;
					setup.PrivateBinPath = "bin";
					setup.ConfigurationFile = Path.Combine(physicalPath, "web.config");
					AppDomain domain = AppDomain.CreateDomain(id, null, setup);
					domain.SetData(".appDomain", "*");
					domain.SetData(".appPath", physicalPath);
					domain.SetData(".appVPath", directory.VirtualPath);
					domain.SetData(".appId", id);
					domain.SetData(".domainId", id);
					domain.SetData(".hostingVirtualPath", directory.VirtualPath);
					domain.SetData(".hostingInstallDir", Path.GetDirectoryName(typeof(object).Assembly.Location));
					domain.SetData(".:!MonoAspNetHostedApp!:.", "yes");
					_domains[key] = domain;
					_hosts[key] = domain.CreateInstanceFromAndUnwrap(typeof(Host).Assembly.Location, typeof(Host).FullName);
					Log("Application " + directory.VirtualPath + " = " + physicalPath, LOG_NORMAL);
				}
				return (Host)_hosts[key];
			}
		}

		/// <summary>
		/// The application of a virtual directory: a new folder makes a new one.
		/// </summary>
		private static string Key(VirtualDirectory directory)
		{
			return directory.VirtualPath + "|" + directory.PhysicalPath;
		}

		/// <summary>
		/// An HTTP response that closes the connection.
		/// </summary>
		internal static byte[] Response(int status, string description, string headers, byte[] body)
		{
			byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + " " + description + "\r\n" + headers +
				"Content-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
			byte[] response = new byte[head.Length + body.Length];
			head.CopyTo(response, 0);
			body.CopyTo(response, head.Length);
			return response;
		}

		private void Log(string message, int level)
		{
			if (_logFileName == null || level > _logLevel)
			{
				return;
			}
			DateTime now = DateTime.Now;
			lock (_listener)
			{
				try
				{
					File.AppendAllText(_logFileName, "[" + now.ToString("MM/dd/yyyy hh:mm:ss:" + now.Millisecond) + "] " + message + "\r\n", Encoding.UTF8);
				}
				catch (Exception) {}
			}
		}
	}
}
