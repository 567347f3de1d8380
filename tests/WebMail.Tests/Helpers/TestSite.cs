using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace WebMail.Tests
{
	/// <summary>
	/// A throwaway copy of the web site's root, its settings pointing at the test database, served by
	/// xsp4 on a free port of 127.0.0.1. Requests keep their cookies (one session a site).
	/// </summary>
	public class TestSite : IDisposable
	{
		public readonly string Root;
		public readonly string BaseUrl;
		private readonly Process _xsp;
		private HttpClient _client;
		private CookieContainer _cookies;

		/// <summary>prepare: changes the copy before the server starts (e.g. adds a folder).</summary>
		public TestSite(Action<string> prepare = null)
		{
			Root = Path.Combine(Path.GetTempPath(), "webmail-site-" + Guid.NewGuid().ToString("N"));
			TestData.CopyTree(TestData.SiteRoot, Root);
			TestData.CopyTree(TestData.DataFolder, Path.Combine(Root, "App_Data"));
			if (prepare != null) prepare(Root);

			TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			int port = ((IPEndPoint)listener.LocalEndpoint).Port;
			listener.Stop();
			BaseUrl = "http://127.0.0.1:" + port + "/";

			ProcessStartInfo start = new ProcessStartInfo("xsp4", "--address 127.0.0.1 --port " + port + " --root . --nonstop")
			{ WorkingDirectory = Root, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
			_xsp = Process.Start(start);
			_xsp.OutputDataReceived += (s, e) => { };
			_xsp.ErrorDataReceived += (s, e) => { };
			_xsp.BeginOutputReadLine();
			_xsp.BeginErrorReadLine();
			NewSession();
			for (int i = 0; i < 100; i++)
			{
				try { _client.GetAsync(BaseUrl + "web.config").Wait(); return; }
				catch (AggregateException) { Thread.Sleep(100); }
			}
			throw new InvalidOperationException("xsp4 did not answer on " + BaseUrl);
		}

		/// <summary>The cookies the next requests send.</summary>
		public CookieContainer Cookies { get { return _cookies; } }

		/// <summary>Forgets the cookies: the next request starts a new session.</summary>
		public void NewSession()
		{
			_cookies = new CookieContainer();
			_client = new HttpClient(new HttpClientHandler { CookieContainer = _cookies, AllowAutoRedirect = true }) { Timeout = TimeSpan.FromSeconds(60) };
		}

		public HttpResponseMessage Send(HttpMethod method, string path, IEnumerable<KeyValuePair<string, string>> form = null)
		{
			HttpRequestMessage request = new HttpRequestMessage(method, BaseUrl + path.TrimStart('/'));
			if (form != null) request.Content = new FormUrlEncodedContent(form);
			return _client.SendAsync(request).Result;
		}

		public string Get(string path)
		{
			return Send(HttpMethod.Get, path).Content.ReadAsStringAsync().Result;
		}

		public string Post(string path, IEnumerable<KeyValuePair<string, string>> form)
		{
			return Send(HttpMethod.Post, path, form).Content.ReadAsStringAsync().Result;
		}

		/// <summary>
		/// Posts a Web Forms page back: the hidden fields of its last rendered html (view state and the
		/// like) together with the given fields.
		/// </summary>
		public string PostBack(string path, string html, params string[] namesAndValues)
		{
			Dictionary<string, string> form = new Dictionary<string, string>();
			foreach (Match m in Regex.Matches(html, "<input[^>]*type=\"hidden\"[^>]*>", RegexOptions.IgnoreCase))
			{
				Match name = Regex.Match(m.Value, "name=\"([^\"]*)\"");
				Match value = Regex.Match(m.Value, "value=\"([^\"]*)\"");
				if (name.Success) form[name.Groups[1].Value] = value.Success ? WebUtility.HtmlDecode(value.Groups[1].Value) : string.Empty;
			}
			for (int i = 0; i + 1 < namesAndValues.Length; i += 2) form[namesAndValues[i]] = namesAndValues[i + 1];
			return Post(path, form);
		}

		public void Dispose()
		{
			try { _xsp.Kill(); _xsp.WaitForExit(5000); } catch (InvalidOperationException) { }
			try { Directory.Delete(Root, true); } catch (IOException) { }
		}
	}
}
