// Stand-in for the vendor's update server: serves the version, details and update files from a folder on 127.0.0.1.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

namespace UpdateServer
{
	public class Server : IDisposable
	{
		readonly HttpListener mvarListener = new HttpListener();
		readonly string mvarFolder;

		public int Port { get; }
		public string BaseURL { get { return "http://127.0.0.1:" + Port + "/"; } }

		// Files are served by their path below Folder, e.g. GET /versions/X_current.txt -> Folder/versions/X_current.txt.
		public Server(string Folder, int Port = 0)
		{
			mvarFolder = Path.GetFullPath(Folder);
			this.Port = Port > 0 ? Port : FreePort();
			mvarListener.Prefixes.Add(BaseURL);
			mvarListener.Start();
			Task.Run(Serve);
		}

		static int FreePort()
		{
			TcpListener L = new TcpListener(IPAddress.Loopback, 0);
			L.Start();
			int P = ((IPEndPoint)L.LocalEndpoint).Port;
			L.Stop();
			return P;
		}

		void Serve()
		{
			while (mvarListener.IsListening)
			{
				HttpListenerContext Ctx;
				try { Ctx = mvarListener.GetContext(); }
				catch (Exception) { return; }
				string FilePath = Path.Combine(mvarFolder, Uri.UnescapeDataString(Ctx.Request.Url.AbsolutePath.TrimStart('/')));
				if (File.Exists(FilePath))
				{
					byte[] Data = File.ReadAllBytes(FilePath);
					Ctx.Response.ContentLength64 = Data.Length;
					Ctx.Response.OutputStream.Write(Data, 0, Data.Length);
				}
				else
				{
					Ctx.Response.StatusCode = 404;
				}
				Console.WriteLine(Ctx.Request.HttpMethod + " " + Ctx.Request.Url.AbsolutePath + " " + Ctx.Response.StatusCode);
				Ctx.Response.Close();
			}
		}

		public void Dispose()
		{
			mvarListener.Close();
		}

		// Usage: UpdateServer FOLDER [PORT]   (no PORT: a free one is chosen and printed)
		public static void Main(string[] args)
		{
			string Folder = args.Length > 0 ? args[0] : ".";
			int Port = args.Length > 1 ? int.Parse(args[1]) : 0;
			Server S = new Server(Folder, Port);
			Console.WriteLine("Serving " + S.mvarFolder + " on " + S.BaseURL);
			Thread.Sleep(Timeout.Infinite);
		}
	}
}
