/*
 * Shows the fields of Log4View's current message in read-only boxes, with the custom fenratra_*
 * fields and an optional XML panel. On Load it subscribes to the API's message and configuration
 * events, computes the date and time formats, shows the current message and applies the XML
 * toggle. Later message changes go through showMessage, and UpdateStatus clears the display once
 * every message view is empty. Each custom field is read in its own try block, so one failing
 * field leaves only that box empty. Errors go to handleError, which writes to the Windows event
 * log and shows a message box.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Prosa.Log4View.Extensibility;
using Prosa.Log4View.Message;
using System.Globalization;


namespace Log4View.PelmeFen
{
	public partial class FenraTraMessageDetailView : Prosa.Log4View.Extensibility.CustomControl
	{
		/// <summary>
		/// Filled by OnConfigurationChanged and joined in showMessage as date + " " + time. It
		/// stays null until Load has run.
		/// </summary>
		private string _dateFormat = null;
		private string _timeFormat = null;
		/// <summary>
		/// Initial checked state applied to the XML-data toggle during Load.
		/// </summary>
		private bool _confShowXMLData = true;

		public FenraTraMessageDetailView()
		{
			try
			{
				InitializeComponent();
			}
			catch (Exception e)
			{
				// Construction errors are reported rather than thrown, so the control may exist
				// with only part of its UI built.
				this.handleError("Error initializing FenraTraMessageDetailView", e);
			}
		}

		private void toolStripButtonShowHideXMLData_Click(object sender, EventArgs e)
		{
			// CheckOnClick flips Checked before Click is raised, so an unchecked button collapses
			// the XML panel.
			this.splitContainerVertical.Panel2Collapsed = !this.toolStripButtonShowHideXMLData.Checked;
		}

		private void FenraTraMessageDetailView_Load(object sender, EventArgs e)
		{
			try
			{
				base.API.CurrentMessageChanged += this.OnCurrentMessageChanged;
				base.API.ConfigurationChanged += this.OnConfigurationChanged;
				// Called directly with nulls so both formats are set before the first showMessage
				// below. The handler ignores its arguments.
				this.OnConfigurationChanged(null, null);

				this.showMessage(base.API.CurrentMessage);
				
				this.toolStripButtonShowHideXMLData.Checked = _confShowXMLData;
				// Setting Checked does not raise Click, so the handler is called to bring Panel2
				// in line with the button.
				this.toolStripButtonShowHideXMLData_Click(null, null);
			}
			catch (Exception exc)
			{
				this.handleError("Error loading FenraTraMessageDetailView", exc);
			}
		}

		private void OnConfigurationChanged(object sender, EventArgs e)
		{
			DateTimeOffset now = DateTimeOffset.UtcNow;

			// "Default" means the current culture's short patterns; under en-US the combined
			// format becomes "M/d/yyyy h:mm tt".
			if (Prosa.Log4View.Properties.Settings.Default.DateFormat == "Default")
			{
				this._dateFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern;
			}
			else
			{
				this._dateFormat = Prosa.Log4View.Properties.Settings.Default.DateFormat;
			}

			if (Prosa.Log4View.Properties.Settings.Default.TimeFormat == "Default")
			{
				this._timeFormat = CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern;
			}
			else
			{
				this._timeFormat = Prosa.Log4View.Properties.Settings.Default.TimeFormat;
			}
		}

		private void OnCurrentMessageChanged(object sender, CurrentMessageChangedArgs args)
		{
			if (args != null)
			{
				this.showMessage(args.CurrentMessage);
			}
		}

		protected override void UpdateStatus()
		{
			// Sums MessageCount over all views and clears the display only when the total is 0.
			// Views holding 0 and 3 messages keep it.
			if (base.API.MessageViews.Sum((Prosa.Log4View.Extensibility.IMessageViewApi messageView) => messageView.MessageCount) == 0)
			{
				this.showMessage(null);
			}
		}

		protected override void PersistConfiguration()
		{
		}

		/// <summary>
		/// Builds one text from the message and the full exception text. That text goes to the
		/// event log under the "Log4View.PelmeFen" source and then into a modal message box.
		/// </summary>
		protected void handleError(string imMessage, Exception imException = null)
		{
			string exceptionMessage = "";
			string outMessage = "";

			if (imException != null)
			{
				exceptionMessage = imException.ToString();
			}

			outMessage = "Error in FenraTraMessageDetailView " + imMessage + " " +  exceptionMessage;

			try
			{
				EventLog.WriteEntry("Log4View.PelmeFen", outMessage, EventLogEntryType.Error);
			}
			catch (Exception) { }

			MessageBox.Show(outMessage);
		}

		/// <summary>
		/// Show message detail.
		/// </summary>
		/// <param name="imLogMessage">The log message.</param>
		protected void showMessage(LogMessage imLogMessage)
		{
			try
			{
				if (imLogMessage != null)
				{
					this.toolStripLabelMessageID.Text = imLogMessage.Id.ToString();
					this.textBoxMessage.Text = imLogMessage.Message;
					try
					{
						// Any exception from GetField empties this box instead of aborting the
						// remaining fields.
						this.textBoxContext.Text = imLogMessage.GetField("fenratra_context");
					}
					catch
					{
						this.textBoxContext.Text = String.Empty;
					}

					this.textBoxTime.Text = imLogMessage.Time.ToString();
					this.textBoxTime.Text = "";

					try
					{
						// An invalid custom format throws FormatException, and the culture's
						// default ToString is used instead.
						this.textBoxTime.Text = imLogMessage.Time.ToLocalTime().ToString(this._dateFormat + " " + this._timeFormat);
					}
					catch
					{
						this.textBoxTime.Text = imLogMessage.Time.ToLocalTime().ToString();
					}

					this.textBoxLevel.Text = imLogMessage.Level.ToString();

					try
					{
						this.textBoxLocation.Text = imLogMessage.GetField("fenratra_location");
					}
					catch
					{
						this.textBoxLocation.Text = String.Empty;
					}

					this.textBoxLogger.Text = imLogMessage.Logger;
					this.textBoxHost.Text = imLogMessage.Host;
					this.textBoxThread.Text = imLogMessage.Thread;

					try
					{
						this.textBoxUser.Text = imLogMessage.GetField("fenratra_user");
					}
					catch
					{
						this.textBoxUser.Text = String.Empty;
					}

					// When Exception is null, the label and box are hidden but the box keeps its
					// old text.
					this.labelException.Visible = imLogMessage.Exception != null;
					this.richTextBoxException.Visible = imLogMessage.Exception != null;

					if (imLogMessage.Exception != null)
					{
						this.richTextBoxException.Text = imLogMessage.Exception;
					}

					try 
					{
						this.textBoxXMLData.Text = imLogMessage.GetField("fenratra_data");
					}
					catch 
					{
						this.textBoxXMLData.Text = String.Empty;
					}

					try
					{
						this.textBoxDataFile.Text = imLogMessage.GetField("fenratra_data_file");
						// The open-folder button appears only if the path exists when the message
						// is shown. The click handler checks this again.
						if (!String.IsNullOrEmpty(this.textBoxDataFile.Text) && File.Exists(this.textBoxDataFile.Text))
						{
							this.toolStripButtonDataFileOpenFolder.Visible = true;
						}
						else
						{
							this.toolStripButtonDataFileOpenFolder.Visible = false;
						}
					}
					catch
					{
						this.textBoxDataFile.Text = String.Empty;
					}
				}
				else
				{
					this.toolStripLabelMessageID.Text = String.Empty;
					this.textBoxMessage.Text = String.Empty;
					this.textBoxContext.Text = String.Empty;
					this.textBoxTime.Text = String.Empty;
					this.textBoxLevel.Text = String.Empty;
					this.textBoxLocation.Text = String.Empty;
					this.textBoxLogger.Text = String.Empty;
					this.textBoxHost.Text = String.Empty;
					this.textBoxThread.Text = String.Empty;
					this.textBoxUser.Text = String.Empty;
					this.labelException.Visible = false;
					this.richTextBoxException.Visible = false;
					this.richTextBoxException.Text = String.Empty;
					this.textBoxXMLData.Text = String.Empty;
					this.textBoxDataFile.Text = String.Empty;
					this.toolStripButtonDataFileOpenFolder.Visible = false;
				}
			} 
			catch (Exception e)
			{
				this.handleError("Error showing log message in Log4View.PelmeFen.FenraTraMessageDetailView.showMessage", e);
			}
		}

		/// <summary>
		/// A shared Ctrl+A handler for all the read-only boxes. The casts pick the matching
		/// SelectAll, and any other sender is left unhandled.
		/// </summary>
		private void TextBox_KeyUp(object sender, KeyEventArgs e)
		{
			if (e.Control && e.KeyCode == Keys.A)
			{
				TextBox textBox = sender as TextBox;
				if (textBox != null)
				{
					textBox.SelectAll();
					e.Handled = true;
					return;
				}

				RichTextBox richTextBox = sender as RichTextBox;
				if (richTextBox != null)
				{
					richTextBox.SelectAll();
					e.Handled = true;
					return;
				}
			}
		}

		private void buttonDataFileOpenFolder_Click(object sender, EventArgs e)
		{
			try
			{
				String dataFileName = this.textBoxDataFile.Text;
				if (!String.IsNullOrEmpty(dataFileName) && File.Exists(dataFileName))
				{
					Process.Start("explorer.exe", "/select,\"" + dataFileName + "\"");
				}
			}
			catch (Exception ex) 
			{
			    handleError("Cannot open folder containing data file (Log4View.PelmeFen.FenraTraMessageDetailView.buttonDataFileOpenFolder_Click)", ex);
			}
		}

		private void toolStripButtonDataFileOpenFolder_Click(object sender, EventArgs e)
		{
			try
			{
				String dataFileName = this.textBoxDataFile.Text;
				if (!String.IsNullOrEmpty(dataFileName) && File.Exists(dataFileName))
				{
					// "/select," opens the containing folder with the file highlighted. The quotes
					// keep paths with spaces intact.
					Process.Start("explorer.exe", "/select,\"" + dataFileName + "\"");
				}
			}
			catch (Exception ex)
			{
				handleError("Cannot open folder containing data file (Log4View.PelmeFen.FenraTraMessageDetailView.buttonDataFileOpenFolder_Click)", ex);
			}

		}
	}
}
