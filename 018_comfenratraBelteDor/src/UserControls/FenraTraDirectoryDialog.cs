/*
 * Shows the WinForms folder picker with a new CommonWND as owner, passed through OldWindow, and
 * returns the chosen path. It returns an empty string when the path is blank, or after an
 * exception has been shown in a message box.
 */
using com.fenratra.BelteDor.UserControls;
using System;

namespace com.fenratra.BelteDor.UserControls
{
	public class FenraTraDirectoryDialog
	{
		static CommonWND WND
		{
			get;
			set;
		}

		public static string Show()
		{
			try
			{
				WND = new CommonWND();

				var winDialog = new System.Windows.Forms.FolderBrowserDialog();

				var hwnd = (new System.Windows.Interop.WindowInteropHelper(WND)).Handle;

				winDialog.ShowDialog(new OldWindow(hwnd));

				if (!string.IsNullOrWhiteSpace(winDialog.SelectedPath))
				{
					return winDialog.SelectedPath;
				}
				else
				{
					return string.Empty;
				}
			}
			catch (System.Exception ex)
			{
				FenraTraMessageBox.Show(ex.ToString(), "Attention", false, null, FenraTraMessageBox.PictureArt.Info);
				return string.Empty;
			}
		}




	}
}
