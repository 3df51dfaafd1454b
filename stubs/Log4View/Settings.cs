// Stand-in for the Log4View host's settings (Prosa.Log4View.Properties.Settings): the date and time formats of
// the message times, "Default" meaning the current culture's.
namespace Prosa.Log4View.Properties
{
	public sealed class Settings
	{
		public static Settings Default { get; } = new Settings();

		public string DateFormat { get; set; } = "Default";
		public string TimeFormat { get; set; } = "Default";
	}
}
