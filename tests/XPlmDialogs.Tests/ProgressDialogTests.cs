/*
 * Drives the progress dialog modelessly. Show(null) returns while the dialog keeps running, three
 * AddPos calls step past the range 0 to 2 without ending it, and only Destroy makes IsRunning
 * false.
 */
using XPlmComDialogs;
using Xunit;

namespace XPlmDialogs.Tests
{
    /// <summary>The progress dialog as the PDM connector drives it while it updates references (run under Xvfb).</summary>
    public class ProgressDialogTests
    {
        [Fact]
        public void ProgressDialog_RunsModelessPastItsRangeAndEndsOnDestroy()
        {
            var progressbar = new CXPlmProgressDlgClass();
            progressbar.SetCaption("Update references");
            progressbar.SetRange(0, 2);
            progressbar.SetPos(0);
            progressbar.Show(null);
            Assert.True(progressbar.IsRunning());

            foreach (string name in new[] { "a.asm", "b.par", "c.par" })
            {
                progressbar.SetText(name);
                // The third call moves the position one step past the upper bound of 2.
                progressbar.AddPos();
            }
            Assert.True(progressbar.IsRunning());

            progressbar.Destroy();
            Assert.False(progressbar.IsRunning());
        }
    }
}
