/*
 * Drives one scale at a time and reports its readings through events. The constructor loads config
 * and the scale list. ActivateScale builds a GenericScale from the chosen Scale record, starts it
 * and arms a timer whose callback polls the scale's properties. The callback raises
 * ScaleDataUpdated when weight or motion changes and ScaleStateUpdated when the state changes.
 * DeActivateScale stops and disposes the scale and reports Invalid, and Dispose calls it only
 * while a scale is active. Log lines go out only as ProcessInfoUpdated events.
 */
using NORLANIA.VELTEFEN.ScaleControl.Config;
using NORLANIA.VELTEFEN.ScaleControl.API;
using NORLANIA.VELTEFEN.ScaleControl.Models;
using SolleNia.Communications.Port;
using SolleNia.Communications.Scales;

namespace NORLANIA.VELTEFEN.ScaleControl
{
    public class ScaleController : IDisposable
    {
        private BaseScale? magicScale;
        /// <summary>
        /// Created disarmed and run only between StartTimer and StopTimer; each tick stops it first
        /// and re-arms it at the end, so reads never overlap and the gap between them is
        /// scaleReadInterval milliseconds.
        /// </summary>
        private Timer tmrCheck;
        /// <summary>
        /// Last library state reported; a tick raises ScaleStateUpdated only when the live state
        /// differs.
        /// </summary>
        public SolleNia.Communications.Scales.ScaleState lastState;
        public CurrentScaleData? lastReading;
        public Scale? currentScale;

        private configData _config;
        List<Scale> scales;

        public event EventHandler<CurrentScaleData>? ScaleDataUpdated;
        public event EventHandler<CurrentScaleStateData>? ScaleStateUpdated;
        public event EventHandler<ProcessInfo>? ProcessInfoUpdated;

        public ScaleController(Guid? CompanyOid)
        {
            // A due time and period of Infinite keep the callback from running until a scale is
            // activated.
            tmrCheck = new Timer(tmrCheckIn_Elapsed, "Startup", Timeout.Infinite, Timeout.Infinite);
            // Forces a fresh read of config.json rather than reusing a cached copy.
            _config = AppConfig.getConfigData(true);
            lastState = SolleNia.Communications.Scales.ScaleState.OutOfRange;
            // The list is fetched once here, so ActivateScale only finds scales that existed at
            // construction; an API exception here propagates out of the constructor.
            scales = APIManager.GetScales(CompanyOid);
            WriteInfoLog("Initialized Successfully", "Init");
        }

        public void ActivateScale(Guid ScaleOid)
        {
            // This is the only caller of ActivateMagicScale and it passes true, so a GenericScale
            // is always built.
            ActivateMagicScale(ScaleOid, true);
        }

        private void tmrCheckIn_Elapsed(object state)
        {
            StopTimer();
            // Copied to a local so a DeActivateScale that clears the field during the tick cannot
            // null it mid-read; with no scale the tick returns without re-arming the timer.
            BaseScale? magicScale = this.magicScale;
            if (magicScale == null) return;

            CurrentScaleData thisData = new CurrentScaleData
            {
                Weight = magicScale.Weight,
                dataDateTime = magicScale.LastDataTime,
                Motion = magicScale.Motion,
                OverLoad = magicScale.OverLoad,
                scale = currentScale,
                UnderLoad = magicScale.UnderLoad
            };

            // Readings are raised only on the first tick or when Weight or Motion changes: last
            // 10.0 still, new 10.0 still gives no event, new 10.5 does; OverLoad or UnderLoad
            // changes alone raise nothing.
            if (lastReading == null)
            {
                ScaleDataUpdated?.Invoke(this, thisData);
                lastReading = thisData;
            }
            else if (thisData.Weight != lastReading.Weight || thisData.Motion != lastReading.Motion)
            {
                ScaleDataUpdated?.Invoke(this, thisData);
                lastReading = thisData;
            }

            // Since lastState starts as OutOfRange, the first tick raises a state event unless the
            // scale is itself OutOfRange.
            if (lastState != magicScale.State)
            {
                ScaleStateUpdated?.Invoke(this, new CurrentScaleStateData
                {
                    scale = currentScale,
                    scaleState = GetScaleState(magicScale.State)
                });
                lastState = magicScale.State;
            }

            StartTimer();
        }

        private void StartTimer()
        {
#pragma warning disable CS8602 // Dereference of a possibly null reference.
            tmrCheck.Change(_config.scaleReadInterval, _config.scaleReadInterval);
#pragma warning restore CS8602 // Dereference of a possibly null reference.
        }

        private void StopTimer()
        {
            tmrCheck.Change(Timeout.Infinite, Timeout.Infinite);
        }

        /// <summary>
        /// Maps library states by name; any value outside the five listed ones becomes Invalid.
        /// </summary>
        private ScaleState GetScaleState(SolleNia.Communications.Scales.ScaleState s)
        {
            switch (s)
            {
                case SolleNia.Communications.Scales.ScaleState.Valid:
                    return ScaleState.Valid;
                case SolleNia.Communications.Scales.ScaleState.Over:
                    return ScaleState.Over;
                case SolleNia.Communications.Scales.ScaleState.Under:
                    return ScaleState.Under;
                case SolleNia.Communications.Scales.ScaleState.OutOfRange:
                    return ScaleState.OutOfRange;
                case SolleNia.Communications.Scales.ScaleState.Invalid:
                    return ScaleState.Invalid;
                default:
                    return ScaleState.Invalid;
            }
        }

        /// <summary>
        /// Always raises an Invalid state event, even when no scale was active, and clears
        /// lastReading so the next activation reports its first reading.
        /// </summary>
        public void DeActivateScale()
        {
            if (magicScale != null)
            {
                magicScale.Stop();
                magicScale.Dispose();
                magicScale = null;
            }
            lastReading = null;
            lastState = SolleNia.Communications.Scales.ScaleState.Invalid;
            ScaleStateUpdated?.Invoke(this, new CurrentScaleStateData
            {
                scale = currentScale,
                scaleState = GetScaleState(SolleNia.Communications.Scales.ScaleState.Invalid)
            });
        }

        public void WriteInfoLog(string Message, string AddiMessage)
        {
            ProcessInfoUpdated?.Invoke(this, new ProcessInfo
            {
                AddiMessage = AddiMessage,
                isError = false,
                Message = Message
            });
        }
        public void WriteErrorLog(string Message, string AddiMessage)
        {
            ProcessInfoUpdated?.Invoke(this, new ProcessInfo
            {
                AddiMessage = AddiMessage,
                isError = true,
                Message = Message
            });
        }

        /// <summary>
        /// With no active scale nothing is stopped and no state event is raised.
        /// </summary>
        public void Dispose()
        {
            if (magicScale != null)
            {
                DeActivateScale();
            }
        }

        private void ActivateMagicScale(Guid ScaleOid, bool useGeneric = false)
        {
            WriteInfoLog("Activate Scale Called. ScaleOid: " + ScaleOid.ToString(), "ActivateScale");
            // Searches only the list loaded by the constructor; an unknown id is logged as an
            // error and the current scale, if any, keeps running.
            Scale? scale = scales.Find(x => x.oid.Equals(ScaleOid));
            if (scale == null)
            {
                WriteErrorLog("No Scale Found with ID specified, exiting", "ActivateScale");
                return;
            }
            UniversalPortType portType;

            if (!Enum.TryParse(scale.portType, out portType)) portType = UniversalPortType.TCP;
            UniversalParity parity;
            if (!Enum.TryParse(scale.parity, out parity)) parity = UniversalParity.None;
            WriteInfoLog("Magic Scale Data:", "Magic Scale");

            // The timer stops before the old scale is stopped and disposed so no tick reads it
            // meanwhile; the field is then overwritten with the new instance.
            if (magicScale != null)
            {
                StopTimer();
                magicScale.Stop();
                magicScale.Dispose();
            }

            if (useGeneric)
                magicScale = new GenericScale();
            else
                magicScale = new MagicScale();

            magicScale.Oid = scale.oid;
            magicScale.ScaleName = scale.scaleName;
            WriteInfoLog("Scale Name:" + scale.scaleName, "Magic Scale");
            magicScale.Capacity = scale.capacity;
            WriteInfoLog("Scale Capacity:" + scale.capacity, "Magic Scale");

            magicScale.Port = new UniversalPort();
            WriteInfoLog("Universal Port Data:", "Universal Port");

            magicScale.Port.Host = scale.hostName;
            WriteInfoLog("magicScale.Port.Host:" + scale.hostName, "Universal Port");
            magicScale.Port.Port = scale.port;
            WriteInfoLog("magicScale.Port.port:" + scale.port.ToString(), "Universal Port");
            magicScale.Port.PortType = portType;
            WriteInfoLog("magicScale.Port.portType:" + scale.portType, "Universal Port");

            magicScale.Port.Baud = scale.baudRate;
            magicScale.Port.Parity = parity;
            magicScale.Port.DataBits = scale.dataBits;

            magicScale.Port.ListenPort = scale.listenPort;
            WriteInfoLog("magicScale.Port.listenPort:" + scale.listenPort.ToString(), "Universal Port");
            magicScale.Port.Listen = scale.listen;
            WriteInfoLog("magicScale.Port.listen:" + scale.listen.ToString(), "Universal Port");

            // A start failure is logged but not rethrown, so currentScale is still set and the
            // timer still started.
            try
            {
                magicScale.Start();
            }
            catch (Exception ex)
            {
                WriteErrorLog("Error Starting Magic Scale:" + ex.Message, "Magic Scale Start");
            }
            currentScale = scale;
            StartTimer();
        }

    }
}
