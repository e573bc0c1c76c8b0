/*
 * Snapshot of one reading from the active scale, sent with ScaleDataUpdated; dataDateTime is when
 * the scale last reported.
 */
using NORLANIA.VELTEFEN.ScaleControl.Models;

namespace NORLANIA.VELTEFEN.ScaleControl
{
    public class CurrentScaleData : EventArgs
    {
        public Scale? scale { get; set; }
        public DateTime dataDateTime { get; set; }
        public bool Motion { get; set; }
        public bool OverLoad { get; set; }
        public bool UnderLoad { get; set; }
        public double Weight { get; set; }
    }
}
