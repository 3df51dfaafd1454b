/*
 * Progress bar contract: range and current value as doubles, an indeterminate-state toggle, and
 * End.
 */
using System;
namespace com.fenratra.BelteDor.Interfaces
{
    public interface IProgressBar
    {
        double Maximum { get; set; }
        double Minimum { get; set; }
        double Current { get; set; }
        void SetIndeterminateState(Boolean State);
        void End();
    }
}
