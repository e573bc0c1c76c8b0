using System;
using System.Diagnostics;

namespace SolleNia.Utility.Logging
{
    /// <summary>
    /// Records exceptions raised while decoding device data through the trace listeners.
    /// </summary>
    public static class EventLogger
    {
        public static void LogError(Exception ex)
        {
            Trace.TraceError(ex.ToString());
        }
    }
}
