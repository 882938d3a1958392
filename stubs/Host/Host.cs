// Stand-in for the SharePoint host: serves a site folder on 127.0.0.1,
// handing .aspx pages to ASP.NET and every other file as it is.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace Host
{
	public static class Server
	{
		// Usage: Host.exe PORT SITE_FOLDER
		public static void Main(string[] args)
		{
			Serve(int.Parse(args[0]), args[1]);
			Console.WriteLine("Serving " + args[1] + " at http://127.0.0.1:" + args[0] + "/default.aspx");
			Thread.Sleep(Timeout.Infinite);
		}

		public static void Serve(int port, string site)
		{
			site = Path.GetFullPath(site);
			Worker worker = (Worker) ApplicationHost.CreateApplicationHost(typeof(Worker), "/", site);
			HttpListener listener = new HttpListener();
			listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
			listener.Start();
			new Thread(() => {
				while (true)
				{
					HttpListenerContext context = listener.GetContext();
					ThreadPool.QueueUserWorkItem(_ => Answer(context, worker, site, port));
				}
			}) { IsBackground = true }.Start();
		}

		private static void Answer(HttpListenerContext context, Worker worker, string site, int port)
		{
			HttpListenerResponse response = context.Response;
			string page = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/');
			string file = Path.Combine(site, page);
			byte[] body;
			if (page.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase))
			{
				response.ContentType = "text/html; charset=utf-8";
				body = Encoding.UTF8.GetBytes(worker.Process(page, context.Request.Url.Query.TrimStart('?'), port));
			}
			else if (File.Exists(file))
			{
				response.ContentType = MimeMapping.GetMimeMapping(file);
				body = File.ReadAllBytes(file);
			}
			else
			{
				response.StatusCode = 404;
				body = new byte[0];
			}
			response.OutputStream.Write(body, 0, body.Length);
			response.Close();
		}
	}

	// Lives in the ASP.NET application's own domain.
	public class Worker : MarshalByRefObject
	{
		public string Process(string page, string query, int port)
		{
			StringWriter output = new StringWriter();
			Request request = new Request(page, query, output, port);
			HttpRuntime.ProcessRequest(request);
			request.Done.WaitOne();
			return output.ToString();
		}

		public override object InitializeLifetimeService()
		{
			// A null lease keeps this remoting object alive indefinitely, where the default lease
			// would let it expire after a few idle minutes.
			return null;
		}
	}

	// Reports the address the host really listens on.
	public class Request : SimpleWorkerRequest
	{
		private readonly string page;
		private readonly int port;
		public readonly ManualResetEvent Done = new ManualResetEvent(false);

		public Request(string page, string query, TextWriter output, int port) : base(page, query, output)
		{
			this.page = page;
			this.port = port;
		}

		public override string GetServerName() { return "127.0.0.1"; }
		/// <summary>
		/// SimpleWorkerRequest itself reports port 80; returning the listening port keeps request
		/// URLs and ClassResourcePath on 8092.
		/// </summary>
		public override int GetLocalPort() { return port; }
		public override string GetFilePath() { return "/" + page; }
		public override string GetPathInfo() { return ""; }
		public override void EndOfRequest() { Done.Set(); }
	}
}
