/*
 * Composes the detail-view plug-in through MEF from the assembly of
 * FenraTraMessageDetailViewFactory and registers it with a Log4ViewApi that has one MessageView.
 * The tests then check what the control shows as the API's current message changes. Each test gets
 * a new instance, so the form, the control and a temp directory belong to that test alone, and
 * Dispose removes them. Show adds a message to the view and makes it current, showing the form on
 * first use. Later messages are set through CurrentMessage directly.
 */
using System;
using System.ComponentModel.Composition.Hosting;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Log4View.PelmeFen;
using Prosa.Log4View.Extensibility;
using Prosa.Log4View.Message;
using Xunit;

namespace Log4View.Tests
{
	// The plug-in's detail view, composed and fed as FendeLin and Log4View do.
	public class MessageDetailViewTests : IDisposable
	{
		private readonly Log4ViewApi _api = new Log4ViewApi();
		private readonly MessageView _view = new MessageView();
		private readonly Form _form = new Form { Width = 1216, Height = 680 };
		private readonly CustomControl _control;
		/// <summary>
		/// A unique temp directory per test, which holds the data files and the fake explorer.exe.
		/// </summary>
		private readonly string _dir = Path.Combine(Path.GetTempPath(), "Log4View.Tests." + Guid.NewGuid().ToString("N"));

		public MessageDetailViewTests()
		{
			Directory.CreateDirectory(_dir);
			// The settings are process-wide and some tests change them, so each test starts from
			// Default.
			Prosa.Log4View.Properties.Settings.Default.DateFormat = "Default";
			Prosa.Log4View.Properties.Settings.Default.TimeFormat = "Default";
			_api.MessageViews.Add(_view);
			var container = new CompositionContainer(new AssemblyCatalog(typeof(FenraTraMessageDetailViewFactory).Assembly));
			// Single requires the assembly to export exactly one ICustomControlFactory.
			_control = container.GetExportedValues<ICustomControlFactory>().Single().CreateCustomControl();
			_api.AddControl(_control);
		}

		public void Dispose()
		{
			_form.Dispose();
			Directory.Delete(_dir, true);
		}

		private void Show(LogMessage message)
		{
			_view.Messages.Add(message);
			_api.CurrentMessage = message;
			// Only the first call docks and shows the form. A control reports Visible as true only
			// while its form is shown, and DoEvents lets the form lay out before the asserts read
			// it.
			if (!_form.Visible)
			{
				_control.Dock = DockStyle.Fill;
				_form.Controls.Add(_control);
				_form.Show();
				Application.DoEvents();
			}
		}

		private string Text(string name)
		{
			// Find searches nested controls as well; Single requires exactly one match.
			return _control.Controls.Find(name, true).Single().Text;
		}

		private ToolStripItem Item(string name)
		{
			// Toolbar items are not controls, so they are looked up in toolStrip1's Items by name.
			return ((ToolStrip)_control.Controls.Find("toolStrip1", true).Single()).Items[name];
		}

		/// <summary>
		/// Without an argument the data file is none.xml in _dir, which is never created.
		/// </summary>
		private LogMessage Message(string dataFile = null)
		{
			var message = new LogMessage
			{
				Id = 42, Message = "Part saved", Time = new DateTime(2024, 3, 5, 14, 7, 9, DateTimeKind.Local), Level = "WARN",
				Logger = "CyleRel", Host = "cad01", Thread = "7", Exception = "System.IO.IOException: locked"
			};
			// These custom fields feed the context, location, user, XML data and data-file boxes.
			message.Fields["fenratra_context"] = "SaveDocument";
			message.Fields["fenratra_location"] = "FenraTraAddIn.AfterDocumentSave";
			message.Fields["fenratra_user"] = "jdoe";
			message.Fields["fenratra_data"] = "<XPlm><Transaction/></XPlm>";
			message.Fields["fenratra_data_file"] = dataFile ?? Path.Combine(_dir, "none.xml");
			return message;
		}

		[Fact]
		public void ShowsTheCurrentMessageWithItsFields()
		{
			Prosa.Log4View.Properties.Settings.Default.DateFormat = "yyyy-MM-dd";
			Prosa.Log4View.Properties.Settings.Default.TimeFormat = "HH:mm:ss";
			// The time box shows the date format and the time format joined by a space.
			Show(Message());

			Assert.Equal("42", Item("toolStripLabelMessageID").Text);
			Assert.Equal("Part saved", Text("textBoxMessage"));
			Assert.Equal("2024-03-05 14:07:09", Text("textBoxTime"));
			Assert.Equal("WARN", Text("textBoxLevel"));
			Assert.Equal("CyleRel", Text("textBoxLogger"));
			Assert.Equal("cad01", Text("textBoxHost"));
			Assert.Equal("7", Text("textBoxThread"));
			Assert.Equal("System.IO.IOException: locked", Text("richTextBoxException"));
			Assert.True(_control.Controls.Find("richTextBoxException", true).Single().Visible);
			Assert.Equal("SaveDocument", Text("textBoxContext"));
			Assert.Equal("FenraTraAddIn.AfterDocumentSave", Text("textBoxLocation"));
			Assert.Equal("jdoe", Text("textBoxUser"));
			Assert.Equal("<XPlm><Transaction/></XPlm>", Text("textBoxXMLData"));
			Assert.Equal(Path.Combine(_dir, "none.xml"), Text("textBoxDataFile"));

			// A message without exception and custom fields hides the exception and empties the fields.
			var plain = new LogMessage { Id = 43, Message = "Plain", Time = DateTime.Now, Level = "INFO" };
			// This message has no exception and no custom fields.
			_api.CurrentMessage = plain;
			Assert.Equal("43", Item("toolStripLabelMessageID").Text);
			Assert.False(_control.Controls.Find("richTextBoxException", true).Single().Visible);
			Assert.False(_control.Controls.Find("labelException", true).Single().Visible);
			Assert.Equal("", Text("textBoxContext"));
			Assert.Equal("", Text("textBoxXMLData"));
			Assert.Equal("", Text("textBoxDataFile"));
		}

		[Fact]
		public void FormatsTheTimeAsConfiguredOrAsTheCulture()
		{
			CultureInfo culture = Thread.CurrentThread.CurrentCulture;
			try
			{
				// With both formats set to Default, the German short date and short time apply:
				// day.month.year and hours:minutes.
				Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
				Show(Message());
				Assert.Equal("05.03.2024 14:07", Text("textBoxTime"));

				// A changed setting holds from the next message on.
				Prosa.Log4View.Properties.Settings.Default.DateFormat = "dd-MM-yy";
				// The change is raised first and takes effect only when the next message is set.
				_api.RaiseConfigurationChanged();
				_api.CurrentMessage = Message();
				Assert.Equal("05-03-24 14:07", Text("textBoxTime"));

				// A format that .NET refuses falls back to the culture's general format.
				Prosa.Log4View.Properties.Settings.Default.TimeFormat = "\\";
				_api.RaiseConfigurationChanged();
				_api.CurrentMessage = Message();
				Assert.Equal("05.03.2024 14:07:09", Text("textBoxTime"));
			}
			finally
			{
				// The culture is per thread, so it is restored even when an assert fails.
				Thread.CurrentThread.CurrentCulture = culture;
			}
		}

		[Fact]
		public void ClearsWhenNoViewHasMessages()
		{
			var other = new MessageView();
			_api.MessageViews.Add(other);
			Show(Message());

			_view.Messages.Clear();
			other.Messages.Add(new LogMessage());
			// Another view still has a message, so the display keeps the current message.
			_api.UpdateStatus();
			Assert.Equal("Part saved", Text("textBoxMessage"));

			other.Messages.Clear();
			// Once no view has messages, every field is emptied.
			_api.UpdateStatus();
			Assert.Equal("", Item("toolStripLabelMessageID").Text);
			foreach (string name in new[] { "textBoxMessage", "textBoxContext", "textBoxTime", "textBoxLevel", "textBoxLocation",
				"textBoxLogger", "textBoxHost", "textBoxThread", "textBoxUser", "richTextBoxException", "textBoxXMLData", "textBoxDataFile" })
			{
				Assert.Equal("", Text(name));
			}
			Assert.False(_control.Controls.Find("richTextBoxException", true).Single().Visible);
			Assert.False(Item("toolStripButtonDataFileOpenFolder").Visible);
		}

		[Fact]
		public void ButtonShowsAndHidesTheXmlPane()
		{
			Show(Message());
			var split = (SplitContainer)_control.Controls.Find("splitContainerVertical", true).Single();
			Assert.False(split.Panel2Collapsed);

			// Each click toggles Panel2Collapsed.
			Item("toolStripButtonShowHideXMLData").PerformClick();
			Assert.True(split.Panel2Collapsed);
			Item("toolStripButtonShowHideXMLData").PerformClick();
			Assert.False(split.Panel2Collapsed);
		}

		[Fact]
		public void ButtonOpensTheDataFileFolderInExplorer()
		{
			// explorer.exe on the PATH records its arguments, one a line.
			string calls = Path.Combine(_dir, "calls.txt");
			// A shell script named explorer.exe appends each argument it receives as a separate
			// line of calls.txt.
			File.WriteAllText(Path.Combine(_dir, "explorer.exe"), "#!/bin/sh\nprintf '%s\\n' \"$@\" >> '" + calls + "'\n");
			System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(_dir, "explorer.exe")).WaitForExit();
			string path = Environment.GetEnvironmentVariable("PATH");
			// The colon is the Unix PATH separator. Putting _dir first makes the script the
			// explorer.exe that gets found.
			Environment.SetEnvironmentVariable("PATH", _dir + ":" + path);
			try
			{
				// The space in the name shows that the path arrives as part of one argument: the
				// recorded line is /select, followed by the path.
				string dataFile = Path.Combine(_dir, "data file.xml");
				File.WriteAllText(dataFile, "<XPlm/>");
				Show(Message(dataFile));
				ToolStripItem button = Item("toolStripButtonDataFileOpenFolder");
				Assert.True(button.Visible);
				button.PerformClick();
				// The process starts asynchronously, so the test polls for up to 100 times 50 ms,
				// which is five seconds.
				for (int i = 0; i < 100 && !File.Exists(calls); i++)
				{
					Thread.Sleep(50);
				}
				Assert.Equal("/select," + dataFile, File.ReadAllText(calls).Trim());

				// The file is gone when the button is clicked: no call.
				File.Delete(calls);
				File.Delete(dataFile);
				button.PerformClick();
				// Waits long enough for any started process to write, so that the missing file
				// shows no call was made.
				Thread.Sleep(500);
				Assert.False(File.Exists(calls));

				// A message whose data file does not exist hides the button.
				_api.CurrentMessage = Message(dataFile);
				Assert.False(button.Visible);
			}
			finally
			{
				// PATH is process-wide, so it is restored even when an assert fails.
				Environment.SetEnvironmentVariable("PATH", path);
			}
		}
	}
}
