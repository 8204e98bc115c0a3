namespace Pyramid.Properties
{
	/// <summary>
	/// The web service's application settings, read from the applicationSettings section
	/// Pyramid.Properties.Settings of web.config.
	/// </summary>
	internal sealed partial class Settings : System.Configuration.ApplicationSettingsBase
	{
		private static Settings defaultInstance = (Settings)Synchronized(new Settings());

		public static Settings Default
		{
			get { return defaultInstance; }
		}

		[System.Configuration.ApplicationScopedSetting]
		[System.Configuration.DefaultSettingValue(@"Data Source=|DataDirectory|\Log.sdf")]
		public string ConnectionString
		{
			get { return (string)this["ConnectionString"]; }
		}
	}
}
