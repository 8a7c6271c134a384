/*
 * Starts the whole site once per test collection by running start.sh in bash on two free ports and
 * a new temporary run folder. It then polls List_Guitar.aspx until the site answers. Tests then
 * act like a browser: Get fetches a page; Post rebuilds the page's form with Form, which uses
 * regexes over inputs, selects and textareas, and sends it back with some fields changed. Options,
 * Select and Attr pick values out of HTML for assertions, while Sql reads ZENDATO directly through
 * its own connection. Dispose stops the process and removes the run folder.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace TestSupport
{
	/// <summary>
	/// The whole site as the README's start command runs it (stand-in on 1433, fastcgi-mono-server4, nginx),
	/// on free web ports and a fresh data folder; requests go to it as a browser sends them.
	/// </summary>
	public sealed class Site : IDisposable
	{
		public const string Db = "data source=127.0.0.1;initial catalog=ZENDATO;user id=sa;pwd=zendato;";
		public readonly string Root = Path.Combine(StandIn.RepoRoot(), "src", "ZENDATO.Test");
		readonly string runDir = Path.Combine(Path.GetTempPath(), "site-" + Guid.NewGuid().ToString("N"));
		readonly Process process;
		readonly HttpClient http = new HttpClient { Timeout = TimeSpan.FromMinutes(3) };
		readonly string baseUrl;

		/// <summary>
		/// Binds port 0 so the OS picks a free port, reads that port, then releases it for the site
		/// to use.
		/// </summary>
		static int FreePort()
		{
			var listener = new TcpListener(IPAddress.Loopback, 0);
			listener.Start();
			int port = ((IPEndPoint)listener.LocalEndpoint).Port;
			listener.Stop();
			return port;
		}

		public Site()
		{
			int port = FreePort();
			baseUrl = "http://127.0.0.1:" + port + "/";
			var info = new ProcessStartInfo("bash", Path.Combine(StandIn.RepoRoot(), "start.sh")) { UseShellExecute = false };
			info.EnvironmentVariables["NO_BUILD"] = "1";
			info.EnvironmentVariables["RUN_DIR"] = runDir;
			info.EnvironmentVariables["PORT"] = port.ToString();
			info.EnvironmentVariables["FCGI_PORT"] = FreePort().ToString();
			process = Process.Start(info);
			// Polls up to 120 times, a second apart, so about two minutes; a refused connection
			// surfaces from .Result as AggregateException.
			for (int i = 0; i < 120; i++)
			{
				try
				{
					if (http.GetAsync(baseUrl + "List_Guitar.aspx").Result.StatusCode == HttpStatusCode.OK) return;
				}
				catch (AggregateException) { }
				Thread.Sleep(1000);
			}
			throw new Exception("the site did not start");
		}

		public string Get(string page)
		{
			return http.GetStringAsync(baseUrl + page).Result;
		}

		/// <summary>Posts the form of html back to page with what the browser would send, changed by fields.</summary>
		public string Post(string page, string html, params string[] fields)
		{
			var form = Form(html);
			// fields are name and value pairs that replace or add to the harvested values.
			for (int i = 0; i < fields.Length; i += 2) form[fields[i]] = fields[i + 1];
			var response = http.PostAsync(baseUrl + page, new FormUrlEncodedContent(form)).Result;
			string body = response.Content.ReadAsStringAsync().Result;
			if (!response.IsSuccessStatusCode) throw new HttpRequestException(body);
			return body;
		}

		public static Dictionary<string, string> Form(string html)
		{
			var form = new Dictionary<string, string>();
			foreach (Match m in Regex.Matches(html, @"<input\b[^>]*>"))
			{
				string type = Attr(m.Value, "type") ?? "text", name = Attr(m.Value, "name");
				// Like a browser, this leaves out submit buttons and unchecked boxes, and an input
				// without a type counts as text.
				if (name == null || type == "submit" || ((type == "checkbox" || type == "radio") && !m.Value.Contains("checked"))) continue;
				form[name] = Attr(m.Value, "value") ?? "";
			}
			foreach (Match m in Regex.Matches(html, @"<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline))
			{
				var options = Options(m.Value);
				// A select sends its selected option, or else its first one; a select with no
				// options sends nothing.
				if (options.Length > 0) form[Attr(m.Groups[1].Value, "name")] = (options.FirstOrDefault(o => o[2] == "selected") ?? options[0])[0];
			}
			// A textarea's content is HTML-decoded, and its leading line break is dropped as HTML
			// parsing does.
			foreach (Match m in Regex.Matches(html, @"<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.Singleline))
				form[Attr(m.Groups[1].Value, "name")] = WebUtility.HtmlDecode(m.Groups[2].Value).TrimStart('\r', '\n');
			return form;
		}

		public static string Attr(string tag, string name)
		{
			// Matches only a double-quoted attribute after whitespace; returns the decoded value,
			// or null when it is absent.
			var m = Regex.Match(tag, @"\s" + name + @"=""([^""]*)""");
			return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value) : null;
		}

		/// <summary>The options of the first select in html: value, text, "selected" or "".</summary>
		public static string[][] Options(string html)
		{
			// Only the first select in html counts, so callers narrow html with Select first.
			string select = Regex.Match(html, @"<select\b.*?</select>", RegexOptions.Singleline).Value;
			return Regex.Matches(select, @"<option([^>]*)>([^<]*)</option>").Cast<Match>()
				.Select(o => new[] { Attr(o.Groups[1].Value, "value"), WebUtility.HtmlDecode(o.Groups[2].Value), o.Groups[1].Value.Contains("selected") ? "selected" : "" })
				.ToArray();
		}

		public static string Select(string html, string name)
		{
			// The name is escaped, so names such as Lst_Test$Lst*1 match literally.
			return Regex.Match(html, @"<select[^>]*name=""" + Regex.Escape(name) + @""".*?</select>", RegexOptions.Singleline).Value;
		}

		/// <summary>Runs sql on ZENDATO; the values of the first row, joined with |.</summary>
		public static string Sql(string sql)
		{
			using (var connection = new SqlConnection(Db))
			{
				connection.Open();
				// Result sets without columns, such as an insert's row count, and empty ones are
				// skipped. The answer is null when no result set has a row; for example,
				// insert-then-select returns the select's row.
				using (var reader = new SqlCommand(sql, connection).ExecuteReader())
				{
					while (reader.FieldCount == 0 || !reader.Read()) if (!reader.NextResult()) return null;
					// A NULL column becomes an empty string through Convert.ToString.
					return string.Join("|", Enumerable.Range(0, reader.FieldCount).Select(i => Convert.ToString(reader[i])));
				}
			}
		}

		public void Dispose()
		{
			// Sends SIGTERM, waits up to 30 seconds for the site to exit, then deletes the run
			// folder, ignoring IOException.
			Process.Start("kill", "-TERM " + process.Id).WaitForExit();
			process.WaitForExit(30000);
			try { Directory.Delete(runDir, true); } catch (IOException) { }
		}
	}
}
