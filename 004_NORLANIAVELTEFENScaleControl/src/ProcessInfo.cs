/*
 * Log entry raised by ProcessInfoUpdated; isError marks WriteErrorLog messages.
 */
namespace NORLANIA.VELTEFEN.ScaleControl
{
    public class ProcessInfo : EventArgs
    {
        public string Message { get; set; }
        public bool isError { get; set; }
        public string AddiMessage { get; set; }
    }
}
