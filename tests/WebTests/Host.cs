/*
 * An xUnit collection fixture that starts the web start script once, on port 8280, for every test
 * in the "host" collection. It polls until the root page answers with a closing html tag or 120
 * seconds pass, and stops the server with SIGTERM on dispose. Get returns error bodies as text so
 * tests can inspect server errors.
 */
using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using Xunit;

namespace WebTests
{
	/// <summary>
	/// Runs the README's web start command (web/start) on a port of its own for the tests.
	/// </summary>
	public class Host : IDisposable
	{
		public static readonly string Root = FindRoot(AppDomain.CurrentDomain.BaseDirectory);
		const string Url = "http://127.0.0.1:8280";
		readonly Process _Process;

		public Host()
		{
			ProcessStartInfo info = new ProcessStartInfo("bash", Path.Combine(Root, "web", "start"));
			info.UseShellExecute = false;
			info.EnvironmentVariables["WEB_PORT"] = "8280";
			_Process = Process.Start(info);
			// Get returns "" while the server refuses connections, so the loop keeps waiting.
			for (int i = 0; i < 120 && !Get("/").Contains("</html>"); i++)
				Thread.Sleep(1000);
		}

		public void Dispose()
		{
			Process.Start("kill", "-TERM " + _Process.Id).WaitForExit();
			_Process.WaitForExit();
		}

		static string FindRoot(string dir)
		{
			// Walks up from the test binaries' folder until one holds web/start.
			return File.Exists(Path.Combine(dir, "web", "start")) ? dir : FindRoot(Path.GetDirectoryName(dir.TrimEnd('/')));
		}

		/// <summary>The page, or the error page that the server sent instead.</summary>
		public static string Get(string path, string cookie = null, NameValueCollection form = null)
		{
			using (WebClient client = new WebClient())
			{
				if (cookie != null)
					client.Headers.Add(HttpRequestHeader.Cookie, cookie);
				try
				{
					// With form values the request is a POST, and its response bytes are decoded
					// with the client's encoding.
					return form == null ? client.DownloadString(Url + path) : client.Encoding.GetString(client.UploadValues(Url + path, form));
				}
				catch (WebException e)
				{
					// An HTTP error still returns its body; no response at all gives "".
					return e.Response == null ? "" : new StreamReader(e.Response.GetResponseStream()).ReadToEnd();
				}
			}
		}
	}

	[CollectionDefinition("host")]
	public class HostCollection : ICollectionFixture<Host> { }
}
