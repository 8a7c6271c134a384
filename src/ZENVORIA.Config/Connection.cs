/*
 * Loads the "connstr" app setting once and exposes it read-only.
 */
namespace ZENVORIA.Config
{
	public sealed class Connection
	{
		public Connection()
		{
		}

		/// <summary>
		/// Read once when the type initializes, so it is null if the key is absent.
		/// </summary>
		private static string cn = System.Configuration.ConfigurationSettings.AppSettings["connstr"];
		public static string ConnectionString
		{
			get{return cn;}
		}

	}
}
