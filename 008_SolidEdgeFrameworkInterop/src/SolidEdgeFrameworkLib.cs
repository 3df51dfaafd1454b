/*
 * Defines integer-coded enumerations for application events: which frame becomes active, where a
 * document open came from, and document loading stages.
 */
namespace SolidEdge.Framework.Interop
{
#region SolidEdgeConstants

	/// <summary>
	/// Values start at 1, so the default value 0 matches no named member here or in the enums
	/// below.
	/// </summary>
	public enum ApplicationActiveFrameSwitchingEvent
	{
		ApplicationSwitchingToMainFrame = 1,
		ApplicationSwitchingToFloatingFrame = 2
	}

	public enum ApplicationBeforeDocumentOpenEvent
	{
		OpenFromUnknown = 1,
		OpenFromMRU = 2,
		OpenDropTagetApplication = 3,
		OpenDropTargetDocumentView = 4,
		OpenFromAutomation = 5,
		OpenFromClipboardForCopyPasted = 6
	}

	public enum ApplicationDocumentLoadingEvent
	{
		ApplicationWaitingForNextLevel = 1
	}
#endregion SolidEdgeConstants
}
