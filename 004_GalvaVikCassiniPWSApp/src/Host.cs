/*
 * Runs inside a virtual directory's application domain and answers one request per Process call.
 * Process wraps the call in a Request and hands it to HttpRuntime.ProcessRequest. It then waits on
 * the request's Done event, which EndOfRequest sets. While ASP.NET runs, it reports the status,
 * headers and body through the Send overrides, and Request keeps them in memory. GetResponse then
 * joins them into bytes through Server.Response. Only one request is ever handled per Request
 * object, so no state is shared between calls.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using Microsoft.Win32.SafeHandles;

namespace GalvaVik.Cassini
{
	/// <summary>
	/// Lives in a virtual directory's application domain and has ASP.NET process its requests.
	/// </summary>
	public class Host : MarshalByRefObject
	{
		public override object InitializeLifetimeService()
		{
			// Returning null gives the remoting lease no expiry, so the proxy held by the server's
			// domain stays usable for as long as this domain lives.
			return null;
		}

		/// <summary>
		/// The whole HTTP response to a request; headers holds names and values in turn.
		/// </summary>
		public byte[] Process(string verb, string rawUrl, string page, string query, string[] headers, byte[] body, int port)
		{
			Request request = new Request(verb, rawUrl, page, query, headers, body, port);
			HttpRuntime.ProcessRequest(request);
			// The wait's result is not checked. After two minutes, whatever status, headers and
			// body have been collected so far are returned.
			request.Done.WaitOne(TimeSpan.FromMinutes(2));
			return request.GetResponse();
		}
	}

	/// <summary>
	/// A request as ASP.NET sees it: it hands the status, headers and body, static files included, back.
	/// </summary>
	internal class Request : SimpleWorkerRequest
	{
		private readonly string			_verb;
		private readonly string			_rawUrl;
		private readonly string[]		_headers;
		private readonly byte[]			_body;
		private readonly int			_port;
		/// <summary>
		/// These start as 200 "OK", so a request for which ASP.NET never calls SendStatus still
		/// gets a success status line.
		/// </summary>
		private int						_status = 200;
		private string					_statusDescription = "OK";
		private readonly StringBuilder	_responseHeaders = new StringBuilder();
		private readonly MemoryStream	_responseBody = new MemoryStream();
		/// <summary>
		/// ProcessRequest can return before the request has finished, so Process blocks on this
		/// event until EndOfRequest sets it.
		/// </summary>
		public readonly ManualResetEvent Done = new ManualResetEvent(false);

		public Request(string verb, string rawUrl, string page, string query, string[] headers, byte[] body, int port)
			: base(page, query, null)
		{
			_verb		= verb;
			_rawUrl		= rawUrl;
			_headers	= headers;
			_body		= body;
			_port		= port;
		}

		public override string GetHttpVerbName() { return _verb; }
		public override string GetHttpVersion() { return "HTTP/1.0"; }
		public override string GetRawUrl() { return _rawUrl; }
		public override int GetLocalPort() { return _port; }
		public override string GetRemoteAddress() { return "127.0.0.1"; }
		public override byte[] GetPreloadedEntityBody() { return _body; }
		public override bool IsEntireEntityBodyIsPreloaded() { return true; }
		/// <summary>
		/// Known headers are looked up by name in the same flat list as unknown ones.
		/// </summary>
		public override string GetKnownRequestHeader(int index) { return GetUnknownRequestHeader(GetKnownRequestHeaderName(index)); }

		public override string GetUnknownRequestHeader(string name)
		{
			// The array holds names and values in turn, so i steps by two. The comparison ignores
			// case and the first match wins. For example, with {"Host","localhost:18092"} and the
			// name "host", i=0 matches and "localhost:18092" is returned. A missing name gives
			// null.
			for (int i = 0; i < _headers.Length; i += 2)
			{
				if (string.Compare(_headers[i], name, true) == 0) return _headers[i + 1];
			}
			return null;
		}

		public override void SendStatus(int statusCode, string statusDescription)
		{
			_status = statusCode;
			_statusDescription = statusDescription;
		}

		public override void SendKnownResponseHeader(int index, string value)
		{
			SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
		}

		public override void SendUnknownResponseHeader(string name, string value)
		{
			// Content-Length and Connection are dropped here because Server.Response writes both
			// itself, from the final body length and with "close".
			if (string.Compare(name, "Content-Length", true) != 0 && string.Compare(name, "Connection", true) != 0)
			{
				_responseHeaders.Append(name + ": " + value + "\r\n");
			}
		}

		public override void SendResponseFromMemory(byte[] data, int length)
		{
			_responseBody.Write(data, 0, length);
		}

		public override void SendResponseFromFile(string filename, long offset, long length)
		{
			using (FileStream file = File.OpenRead(filename))
			{
				SendResponseFromFile(file, offset, length);
			}
		}

		public override void SendResponseFromFile(IntPtr handle, long offset, long length)
		{
			// Passing false means disposing the stream leaves ASP.NET's handle open.
			using (FileStream file = new FileStream(new SafeFileHandle(handle, false), FileAccess.Read))
			{
				SendResponseFromFile(file, offset, length);
			}
		}

		private void SendResponseFromFile(FileStream file, long offset, long length)
		{
			// A negative length means "to the end of the file". For a 100-byte file at offset 30,
			// that gives 70 bytes. Only one Read is made, and only the count it returns is passed
			// on.
			byte[] data = new byte[length < 0 ? file.Length - offset : length];
			file.Seek(offset, SeekOrigin.Begin);
			SendResponseFromMemory(data, file.Read(data, 0, data.Length));
		}

		/// <summary>
		/// Nothing is sent before GetResponse, so a flush has nothing to do.
		/// </summary>
		public override void FlushResponse(bool finalFlush) {}

		public override void EndOfRequest()
		{
			Done.Set();
		}

		public byte[] GetResponse()
		{
			// Server.Response adds the status line and the Content-Length and Connection headers
			// in front of the collected headers and body.
			return Server.Response(_status, _statusDescription, _responseHeaders.ToString(), _responseBody.ToArray());
		}
	}
}
