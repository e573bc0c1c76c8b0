/*
 * Args for ScaleStateUpdated; ScaleState mirrors the library's states, unknown values mapped to
 * Invalid.
 */
using NORLANIA.VELTEFEN.ScaleControl.Models;

namespace NORLANIA.VELTEFEN.ScaleControl
{
    public class CurrentScaleStateData : EventArgs
    {
        public Scale? scale { get; set; }
        public ScaleState scaleState { get; set; }
    }

    public enum ScaleState
    {
        Valid = 0,
        Over = 1,
        Under = 2,
        OutOfRange = 3,
        Invalid = 4
    }
}
