/*
 * Launches a separate database server process, waits for it to report its port on standard output,
 * then rewrites the appSettings "connstr" of the running test host so it reaches database TestDB
 * on that server. The data folder, the process and that setting live as long as the instance, and
 * Dispose ends the process and removes the folder. UseHttpContext does not depend on the server
 * and only swaps in a request context.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Web;

namespace TestSupport
{
	/// <summary>
	/// Starts the SQL Server stand-in (stubs/SqlServer) on a free port with an empty data folder,
	/// and points this process's appSettings "connstr" at a new database on it.
	/// </summary>
	public sealed class StandIn : IDisposable
	{
		public const string User = "sa", Password = "test";
		readonly Process process;
		public readonly string DataDir;
		public readonly int Port;

		public static string RepoRoot()
		{
			var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
			while (!File.Exists(Path.Combine(dir.FullName, "ZENVORIA.sln"))) dir = dir.Parent;
			return dir.FullName;
		}

		public StandIn()
		{
			DataDir = Path.Combine(Path.GetTempPath(), "standin-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(DataDir);
			File.WriteAllText(Path.Combine(DataDir, "test.sql"), "create table Probe (ID int)");
			var info = new ProcessStartInfo("dotnet",
				"\"" + Path.Combine(RepoRoot(), "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll") + "\"" +
				" --port 0 --data \"" + DataDir + "\" --user " + User + " --password " + Password +
				" --init \"TestDB=" + Path.Combine(DataDir, "test.sql") + "\"")
			{ UseShellExecute = false, RedirectStandardOutput = true };
			process = Process.Start(info);
			// The first line the server prints must end in ":port"; everything after the last
			// colon is parsed, so a line ending ":51234" gives Port 51234.
			string line = process.StandardOutput.ReadLine();
			Port = int.Parse(line.Substring(line.LastIndexOf(':') + 1));

			var config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
			config.AppSettings.Settings.Remove("connstr");
			config.AppSettings.Settings.Add("connstr", ConnectionString("TestDB"));
			config.Save();
			// ConfigurationManager caches sections, so without the refresh, later reads in this
			// process would still see the old connstr.
			ConfigurationManager.RefreshSection("appSettings");
		}

		public string ConnectionString(string database, string password = Password)
		{
			return "data source=127.0.0.1," + Port + ";initial catalog=" + database + ";user id=" + User + ";pwd=" + password + ";";
		}

		/// <summary>A request context for code that writes to HttpContext.Current (its output goes to Output).</summary>
		public static StringWriter UseHttpContext(string query)
		{
			var output = new StringWriter();
			HttpContext.Current = new HttpContext(new HttpRequest("", "http://localhost/Default.aspx?" + query, query), new HttpResponse(output));
			return output;
		}

		public void Dispose()
		{
			// WaitForExit lets the process release the folder before it is deleted; an IOException
			// from the delete is ignored so teardown does not fail.
			process.Kill();
			process.WaitForExit();
			try { Directory.Delete(DataDir, true); } catch (IOException) { }
		}
	}
}
