using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Xunit;

namespace GuestBook.Tests
{
	// Both sites, started from a fresh layout by sites.sh on a port of their own, and a browser's
	// ways with them: cookies, postbacks that send the page's hidden fields back, redirects read.
	public class Sites : IDisposable
	{
		public const int Port = 18080;
		public readonly string Dir = Path.Combine(Path.GetTempPath(), "guestbook-tests-" + Port);
		private readonly Process server;

		public Sites()
		{
			string repo = AppDomain.CurrentDomain.BaseDirectory;
			while (!File.Exists(Path.Combine(repo, "sites.sh")))
				repo = Path.GetDirectoryName(repo.TrimEnd('/'));
			ProcessStartInfo start = new ProcessStartInfo("bash", Path.Combine(repo, "sites.sh")) { UseShellExecute = false };
			start.EnvironmentVariables["PORT"] = Port.ToString();
			start.EnvironmentVariables["SITE_DIR"] = Dir;
			server = Process.Start(start);
			for (int i = 0; i < 240 && !Responds("/default.aspx"); i++)
				Thread.Sleep(500);
		}

		public string WebConfigBefore;

		// The main site's first visit: Global writes the connection string into Web.config, on which
		// Mono starts the application anew, at times cutting off that visit's answer; then it answers.
		public void OpenMainSite()
		{
			lock (this)
				if (WebConfigBefore == null)
				{
					WebConfigBefore = File.ReadAllText(Path.Combine(Dir, "root/Web/Web.config"));
					for (int i = 0; i < 120 && !Responds("/Web/view.aspx"); i++)
						Thread.Sleep(500);
				}
		}

		private bool Responds(string path)
		{
			try { return Get(new Browser(), path).Status == HttpStatusCode.OK; }
			catch (Exception) { return false; }
		}

		public string Sql(string database, string query)
		{
			ProcessStartInfo start = new ProcessStartInfo("sqlite3", "\"" + Path.Combine(Dir, database) + "\" \"" + query + "\"")
				{ UseShellExecute = false, RedirectStandardOutput = true };
			using (Process sqlite = Process.Start(start))
				return sqlite.StandardOutput.ReadToEnd().Trim();
		}

		public class Browser
		{
			public readonly HttpClient Client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false, CookieContainer = new CookieContainer() });
		}

		public class Page
		{
			public HttpStatusCode Status;
			public string Location = "", Html;
		}

		public Page Get(Browser browser, string path)
		{
			return Read(browser.Client.GetAsync("http://127.0.0.1:" + Port + path).Result);
		}

		// A postback from page: its hidden fields, then the given ones.
		public Page Post(Browser browser, string path, Page page, params string[] fields)
		{
			Dictionary<string, string> form = new Dictionary<string, string>();
			foreach (Match hidden in Regex.Matches(page.Html, "<input[^>]*type=\"hidden\"[^>]*name=\"([^\"]*)\"[^>]*value=\"([^\"]*)\""))
				form[hidden.Groups[1].Value] = WebUtility.HtmlDecode(hidden.Groups[2].Value);
			for (int i = 0; i < fields.Length; i += 2)
				form[fields[i]] = fields[i + 1];
			List<string> pairs = new List<string>();
			foreach (KeyValuePair<string, string> field in form)
				pairs.Add(WebUtility.UrlEncode(field.Key) + "=" + WebUtility.UrlEncode(field.Value));
			HttpContent content = new StringContent(string.Join("&", pairs), Encoding.UTF8, "application/x-www-form-urlencoded");
			return Read(browser.Client.PostAsync("http://127.0.0.1:" + Port + path, content).Result);
		}

		// Goes where a redirect points (Mono sends its Location as raw UTF-8, which the client takes as Latin-1).
		public Page Follow(Browser browser, Page redirect, string folder)
		{
			Assert.Equal(HttpStatusCode.Found, redirect.Status);
			string location = Regex.Replace(redirect.Location, "^https?://[^/]+", "");
			return Get(browser, location.StartsWith("/") ? location : folder + location);
		}

		private static Page Read(HttpResponseMessage response)
		{
			Page page = new Page { Status = response.StatusCode, Html = response.Content.ReadAsStringAsync().Result };
			IEnumerable<string> location;
			if (response.Headers.TryGetValues("Location", out location))
				foreach (string value in location)
					page.Location = Encoding.UTF8.GetString(Encoding.GetEncoding("iso-8859-1").GetBytes(Uri.UnescapeDataString(value)));
			return page;
		}

		public static List<string> All(string html, string pattern)
		{
			List<string> found = new List<string>();
			foreach (Match match in Regex.Matches(html, pattern))
				found.Add(match.Groups[1].Value);
			return found;
		}

		public void Dispose()
		{
			Process.Start("kill", "-TERM " + server.Id).WaitForExit();
			server.WaitForExit(10000);
		}
	}

	[CollectionDefinition("sites")]
	public class SitesCollection : ICollectionFixture<Sites> {}
}
