/*
 * Base for weighing devices built on BaseDevice, where subclass decoders set Weight and each
 * assignment to Weight drives a traffic-light latch against Threshold. A 500 ms timer runs only
 * between Start and Stop. It pushes the current weight to an optional scoreboard port and to
 * clients, and cycles the device port when input goes stale. ProcessInputBuffer records the time
 * of the last decoded packet, which the timer checks for staleness. Start opens the ports and
 * shows green; Stop closes them and shows red.
 */
using SolleNia.Communications.Devices;
using SolleNia.Communications.Port;
using System;
using System.Collections;

namespace SolleNia.Communications.Scales
{
    public class BaseScale : BaseDevice
    {
        /// <summary>
        /// Created in the constructor but idle until Start enables it; each tick runs
        /// TxTimer_Elapsed on a thread-pool thread.
        /// </summary>
        System.Timers.Timer? TxTimer;
        private ArrayList _Cameras;
        public ArrayList Cameras { get { return _Cameras; } }

        public int ModuleId { get; set; }        
        public int Offscale1 { get; set; }       
        public int Offscale2 { get; set; }    
        public Guid Oid { get; set; }     
        public int ScaleId { get; set; }
        public string? ScaleName { get; set; }       
        public int RedOutput { get; set; }
        public int GreenOutput { get; set; }
        public int GateOutput { get; set; }
        public bool TrafficLightReset { get; set; }
        public bool TrafficLightState { get; set; }        
        public string? WeightFormat { get; set; }
        public bool Motion { get; set; }
        public ScaleState State { get; set; }
        public string? Units { get; set; }        
        public bool OverLoad { get; protected set; }
        public bool UnderLoad { get; protected set; }
        public string? Capacity { get; set; }

        private double _Threshold;
        /// <summary>
        /// A non-positive value is replaced by 2000, so assigning 0 or -5 yields 2000; until the
        /// setter has run, the getter returns 0.
        /// </summary>
        public double Threshold
        {
            get { return _Threshold; }
            set
            {
                if (value <= 0)
                {
                    _Threshold = 2000;
                }
                else
                {
                    _Threshold = value;
                }
            }
        }

        public bool InvertOutputs { get; set; }
        /// <summary>
        /// Time of the last packet handed to ProcessInputBuffer, or of the last Start or stale-port
        /// cycle; the timer measures staleness from it.
        /// </summary>
        protected DateTime _LastDataTime;
        public DateTime LastDataTime { get { return _LastDataTime; } }

        private double _Weight;

        public virtual bool IsLegalScale()
        {
            return false;
        }

        public UniversalPort? ScoreboardPort { get; set; }

        public BaseScale() : base()
        {
            // Composite format used for the scoreboard line; a weight of 1234 gives "1234"
            // followed by CR LF.
            this.WeightFormat = "{0}\r\n";
            TxTimer = new System.Timers.Timer();
            TxTimer.Elapsed += new System.Timers.ElapsedEventHandler(TxTimer_Elapsed);
            TxTimer.Interval = 500;
            _Cameras = new ArrayList();
        }

        private void TxTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // A scoreboard failure is swallowed here so the staleness check and client broadcast
            // below still run in the same tick.
            try
            {
                if (ScoreboardPort != null)
                {
                    string s = String.Format(this.WeightFormat, Weight);
                    ScoreboardPort.SendData(s);
                }
            }
            catch { }

            try
            {
                if (Port != null)
                {
                    TimeSpan age = System.DateTime.Now.Subtract(_LastDataTime);
                    // When age.Seconds exceeds 3, the weight is zeroed, the timestamp is reset and
                    // the port is toggled. An active port is closed and an inactive one is opened,
                    // so a silent link is closed in one stale period and reopened in the next.
                    if (age.Seconds > 3)
                    {
                        if (Port.Active)
                        {
                            // Zeroing goes through the Weight setter, so a latched red light turns
                            // green here.
                            Weight = 0;
                            _LastDataTime = System.DateTime.Now; Port.Close();
                        }
                        else
                        {
                            Weight = 0;
                            _LastDataTime = System.DateTime.Now; Port.Open();
                        }
                    }
                }
                // Runs on every tick, whether or not data arrived, sending the weight as a CR LF
                // terminated line through SendToClients.
                this.SendToClients(String.Format("{0}\r\n", Weight));
            }
            catch { }
        }

        /// <summary>
        /// The setter latches with TrafficLightReset. Below Threshold while the flag is clear, it
        /// shows green and sets the flag; at or above Threshold while the flag is set, it shows red
        /// and clears it. With Threshold 2000, readings of 500, 2500, 2600 and 1900 give green,
        /// red, nothing and green, so each light call fires once per crossing.
        /// </summary>
        public double Weight
        {
            get { return _Weight; }

            set
            {
                _Weight = value;
                             
                if (_Weight < this.Threshold && !TrafficLightReset)
                {
                    this.TrafficLightReset = true;
                    GreenLight();
                }

                if (_Weight >= this.Threshold && TrafficLightReset)
                {
                    RedLight();
                    this.TrafficLightReset = false;
                }
            }
        }       

        public override void Dispose()
        {
            base.Dispose();
        }

        /// <summary>
        /// Stamps the receive time before the base call; subclass overrides call this last, after
        /// setting Weight, so every decoded packet, good or bad, keeps the timer from treating the
        /// port as stale.
        /// </summary>
        protected override void ProcessInputBuffer()
        {
            _LastDataTime = DateTime.Now;
            base.ProcessInputBuffer();
        }

        /// <summary>
        /// Appends a new Camera to Cameras and returns it so the caller can adjust it further;
        /// duplicate names are not checked.
        /// </summary>
        public Camera AddCamera(string CameraName,string URL,bool Enabled)
        {
            var cam = new Camera() { Name = CameraName, URL = URL, Enabled = Enabled };
            this.Cameras.Add(cam);
            return cam;
        }
      
        public void SetOutput(int output, bool state)
        {
            
        }

        //manually reset light
        public void ResetLight()
        {
            // Sets the latch flag without touching any output: no green call follows, and the next
            // weight at or above Threshold triggers RedLight.
            this.TrafficLightReset = true;
        }

        public void OpenGate()
        {
            System.Diagnostics.Trace.TraceInformation(String.Format("{0} Open Gate", this.ScaleName));
            // Blocks the calling thread for 2 seconds between asserting and releasing the gate
            // output.
            SetOutput(this.GateOutput, true);
            System.Threading.Thread.Sleep(2000);
            SetOutput(this.GateOutput, false);
        }

        public void GreenLight()
        {
            System.Diagnostics.Trace.TraceInformation(String.Format("{0} Green Light", this.ScaleName));
            TrafficLightState = true;
            // When both colours share one output, that output alone carries the state: true here
            // and false in RedLight.
            if (GreenOutput == RedOutput)
            {
                SetOutput(this.GreenOutput, true);
            }
            else
            {
                SetOutput(this.GreenOutput, true);
                SetOutput(this.RedOutput, false);
            }
        }

        public void RedLight()
        {
            System.Diagnostics.Trace.TraceInformation(String.Format("{0} Red Light", this.ScaleName));
            TrafficLightState = false;
            if (GreenOutput == RedOutput)
            {
                SetOutput(this.GreenOutput, false);
            }
            else
            {
                SetOutput(this.GreenOutput, false);
                SetOutput(this.RedOutput, true);
            }
        }
                
        public override void Start()
        {
            base.Start();
            // The timer is enabled and _LastDataTime reset before the ports open, so the first
            // tick does not treat old data as stale.
            this.TxTimer.Enabled = true;
            _LastDataTime = DateTime.Now;
            if (this.Port != null)
            {
                this.Port.Open();
            }
            if (this.ScoreboardPort != null)
            {
                this.ScoreboardPort.Open();
            }
            this.GreenLight();
        }

        public override void Stop()
        {            
            // Mirrors Start: ticks stop before the ports close, so later ticks do not reopen a
            // closed port; ends by showing red.
            base.Stop();
            this.TxTimer.Enabled = false;
            if (this.Port != null)
            {
                this.Port.Close();
            }
            if (this.ScoreboardPort != null)
            {
                this.ScoreboardPort.Close();
            }
            this.RedLight();
        }

        public virtual void ZeroScale()
        {
            // Default for models without a zero command; MagicScale overrides this to send
            // model-specific commands.
            throw new Exception("This scale does not support the Zero function");
        }                
    }
}
