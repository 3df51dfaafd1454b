// Stand-in for the Log4View host's plug-in interface (Prosa.Log4View.Extensibility): the custom control base class,
// its factory interface and the API that the host hands to the control. Plain: the host program sets the current
// message, keeps the message views and tells the controls when their status or the configuration changes.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Prosa.Log4View.Message;

namespace Prosa.Log4View.Extensibility
{
	/// <summary>A control that the host shows in a window of its own; created by an <see cref="ICustomControlFactory"/>.</summary>
	public class CustomControl : UserControl
	{
		protected Log4ViewApi API { get; private set; }

		internal void Attach(Log4ViewApi api)
		{
			API = api;
		}

		protected internal virtual void UpdateStatus()
		{
		}

		protected internal virtual void PersistConfiguration()
		{
		}
	}

	/// <summary>Exported (MEF) by a plug-in; the host lists it in its menu and creates its control.</summary>
	public interface ICustomControlFactory
	{
		CustomControl CreateCustomControl();
		string MenuCaption { get; }
		string ControlId { get; }
		Image Glyph { get; }
	}

	/// <summary>A message view of the host: a list of log messages.</summary>
	public interface IMessageViewApi
	{
		int MessageCount { get; }
	}

	public class MessageView : IMessageViewApi
	{
		public List<LogMessage> Messages { get; } = new List<LogMessage>();

		public int MessageCount
		{
			get { return Messages.Count; }
		}
	}

	public class CurrentMessageChangedArgs : EventArgs
	{
		public CurrentMessageChangedArgs(LogMessage currentMessage)
		{
			CurrentMessage = currentMessage;
		}

		public LogMessage CurrentMessage { get; private set; }
	}

	/// <summary>What the host offers its custom controls.</summary>
	public class Log4ViewApi
	{
		private readonly List<CustomControl> _controls = new List<CustomControl>();
		private LogMessage _currentMessage;

		public event EventHandler<CurrentMessageChangedArgs> CurrentMessageChanged;
		public event EventHandler ConfigurationChanged;

		public List<IMessageViewApi> MessageViews { get; } = new List<IMessageViewApi>();

		public LogMessage CurrentMessage
		{
			get { return _currentMessage; }
			set
			{
				_currentMessage = value;
				CurrentMessageChanged?.Invoke(this, new CurrentMessageChangedArgs(value));
			}
		}

		/// <summary>Hands this API to a control; call before the control is shown (its Load reads the API).</summary>
		public void AddControl(CustomControl control)
		{
			control.Attach(this);
			_controls.Add(control);
		}

		/// <summary>Tells the controls that the message views changed.</summary>
		public void UpdateStatus()
		{
			foreach (CustomControl control in _controls)
			{
				control.UpdateStatus();
			}
		}

		/// <summary>Tells the controls that the settings changed.</summary>
		public void RaiseConfigurationChanged()
		{
			ConfigurationChanged?.Invoke(this, EventArgs.Empty);
		}
	}
}
