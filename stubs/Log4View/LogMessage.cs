// Stand-in for the Log4View host's log message (Prosa.Log4View.Message.LogMessage): a plain record of one message
// with its custom fields.
using System;
using System.Collections.Generic;

namespace Prosa.Log4View.Message
{
	public class LogMessage
	{
		public int Id { get; set; }
		public string Message { get; set; }
		public DateTime Time { get; set; }
		public string Level { get; set; }
		public string Logger { get; set; }
		public string Host { get; set; }
		public string Thread { get; set; }
		public string Exception { get; set; }

		/// <summary>Custom fields of the message (log4net properties), by name.</summary>
		public Dictionary<string, string> Fields { get; } = new Dictionary<string, string>();

		/// <summary>The custom field's value, null when the message has no such field.</summary>
		public string GetField(string name)
		{
			string value;
			return Fields.TryGetValue(name, out value) ? value : null;
		}
	}
}
