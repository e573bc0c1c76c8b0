/*
 * Auto-detecting scale decoder that matches each CR-terminated line against the frame shapes of
 * several indicator families. The decoder that accepts a frame sets Weight, Units, Motion, State
 * and Model and clears InputBuffer, so the later shape checks see an empty string. A line still
 * left in the buffer falls through to a generic digit parser. Model, learned from the last
 * recognised frame, selects the zero command and decides IsLegalScale. Malformed Bilanciai frames
 * and generic parse failures end with Weight -1 and State Invalid.
 */
using SolleNia.Communications.Port;
using SolleNia.Utility.Logging;
using System;
using System.Collections.Generic;

namespace SolleNia.Communications.Scales
{
    public class MagicScale : BaseScale
    {
        /// <summary>
        /// Btek has the value 0, so a new instance reports Btek until a frame sets Model, and
        /// IsLegalScale returns true before any data arrives.
        /// </summary>
        public enum ScaleModel
        {
            Btek = 0,
            Bilanciai,
            Toledo,
            ZM305,
            GSE,
        }

        /// <summary>
        /// Weight captured by ReadGeneric before each assignment; used only for its motion check.
        /// </summary>
        private double LastWeight = 0;
        /// <summary>
        /// Until this time, a motion flag raised by a large jump stays set.
        /// </summary>
        private DateTime MotionTimeout;

        public ScaleModel Model { get; protected set; }


        /// <summary>
        /// CR ends a frame, LF discards the buffer, and every other byte, including STX, is kept,
        /// so decoders see STX at index 0.
        /// </summary>
        protected override void CharacterReceived(char c)
        {
            // ** if it's the terminator, process the input buffer **
            if (c == '\r')
            {
                ProcessInputBuffer();
            }
            else if (c == '\n')
            {
                InputBuffer = String.Empty;
            }
            else
            {
                // ** append the character to the input buffer **
                InputBuffer += c.ToString();
            }
        }

        public override bool IsLegalScale()
        {
            return ((Model == ScaleModel.Bilanciai) || (Model == ScaleModel.Btek) || (Model == ScaleModel.Toledo));
        }

        /// <summary>
        /// Decode weight packets here
        /// </summary>
        protected override void ProcessInputBuffer()
        {
            // ** Wrap everything in a try/catch, to catch bad weight data **
            try
            {
                // ** if we have no data in the input buffer, do nothing and return **
                if (String.IsNullOrEmpty(InputBuffer)) return;

                // ** if this is bilanciai model (REV 3.30), process the input buffer and return
                if ((InputBuffer.Length == 28) && (InputBuffer[0] == '$'))
                {
                    // Bilanciai frames are 28 characters starting with '$'; ReadBilanciai rethrows
                    // its errors, so a bad frame reaches the catch below.
                    ReadBilanciai();
                }

                // ** if this is BTek **
                if ((InputBuffer.Length == 12) && (InputBuffer[0] == 2))
                {
                    // Btek and Toledo frames both begin with STX (char 2) and are told apart only
                    // by length, 12 versus 16.
                    ReadBtek();
                }

                // ** if this is Toledo POUND **
                if ((InputBuffer.Length == 16) && (InputBuffer[0] == 2))
                {
                    ReadToledo();
                }

                // ** if this is ZM305 Scale **
                if ((InputBuffer.Length == 14) && (InputBuffer.EndsWith("G")))
                {
                    // ZM305 frames are 14 characters ending in 'G'.
                    ReadZM305();
                }

                // ** if this is GSE Scale **
                if ((InputBuffer.EndsWith("Gross")) || (InputBuffer.EndsWith("Tare")) || (InputBuffer.EndsWith("Net")))
                {
                    // GSE frames are recognised by a trailing Gross, Tare or Net word, whatever
                    // their length.
                    ReadGSE();
                }

                // ** if we haven't processed the input buffer, do generic parsing (takes ALL digits and concats **
                if (!String.IsNullOrEmpty(InputBuffer))
                {
                    System.Diagnostics.Trace.WriteLine(String.Format("'{0}'", InputBuffer));
                    // Decoders clear InputBuffer only on success, so a frame that matched a shape
                    // but was rejected is parsed here generically instead, for example a Btek
                    // frame with an unknown unit letter.
                    ReadGeneric();
                }
            }
            catch (System.Exception exception)
            {
                // ** if an exception happens, set the weight to -1 **
                Weight = -1;
                // Reached from ReadBilanciai rethrows and from ReadGeneric conversion errors; the
                // other decoders catch their own exceptions.
                State = ScaleState.Invalid;
                System.Diagnostics.Trace.WriteLine(exception.ToString());
            }
            finally
            {
                // ** call base-class method to clear out input buffer, and log machine weight **
                base.ProcessInputBuffer();
            }
        }

        private void ReadGeneric()
        {
            string weight = string.Empty;

            for (int i = 0; i < InputBuffer.Length; i++)
            {
                char c = InputBuffer[i];
                // Keeps the sign, decimal point and digits from anywhere in the line, so "ST,GS,
                // 1234.5 lb" yields 1234.5.
                if ((c == '-') || (c == '.') || (c >= '0' && (c <= '9')))
                {
                    weight += c.ToString();
                }
            }

            if(string.IsNullOrEmpty(weight))
            {
                Weight = -1;
                State = ScaleState.Invalid;
                return;
            }

            double d = Convert.ToDouble(weight);
            // A difference from LastWeight of more than 60 sets Motion and holds it for 3 seconds;
            // smaller differences clear Motion only after that hold expires. With LastWeight 1000
            // and a reading of 1100, the difference is 100 and motion starts.
            if (Math.Abs(d - LastWeight) > 60)
                { Motion = true; MotionTimeout = DateTime.Now.AddSeconds(3); }
            else
            {
                if (Motion && DateTime.Now > MotionTimeout) Motion = false;
            }

            // LastWeight takes the weight that was current before this reading, not d itself.
            LastWeight = Weight;
            this.Weight = d;
            // Generic readings always report pounds and a valid state.
            Units = "lb";
            State = ScaleState.Valid;
        }

        private void ReadBilanciai()
        {
            try
            {
                Units = "lb";
                // Net weight is in characters 2 to 10 and tare in 13 to 20; their sum becomes
                // Weight, so a net of 1500 and a tare of 200 give 1700.
                var netWeight = Convert.ToDouble(InputBuffer.Substring(2, 9).Trim());
                var tareWeight = Convert.ToDouble(InputBuffer.Substring(13, 8).Trim());
                Weight = netWeight + tareWeight;
                Model = ScaleModel.Bilanciai;
                State = ScaleState.Valid;

                // Status byte at index 25: with bit 0x02 set, Motion is false. With bit 0x04 set,
                // State is first set to Over and then, by the later test, to Invalid.
                var status = (byte)InputBuffer[25];

                if ((status & 0x04) == 0x04)
                    State = ScaleState.Over;

                Motion = ((status & 0x02) != 0x02);

                if ((status & 0x04) == 0x04) State = ScaleState.Invalid;

                InputBuffer = String.Empty;
            }
            catch(Exception e) { System.Diagnostics.Trace.WriteLine(e.ToString()); throw; }
        }

        private void ReadBtek()
        {
            try
            {
                string strBuffer = InputBuffer;

                // Frame layout: STX at 0, sign at 1, seven weight characters at 2 to 8, unit L or
                // K at 9, function G or N at 10 and status at 11.
                char sign = strBuffer[1];
                char unitOfMeasure = strBuffer[9];
                char function1 = strBuffer[10];
                char function2 = strBuffer[11];
                string weight = strBuffer.Substring(2, 7).Trim();

                // Only a space or '-' sign is handled; any other sign returns without clearing the
                // buffer, leaving the frame to ReadGeneric.
                switch (sign)
                {
                    case ' ':
                    case '-':
                        if ((unitOfMeasure != 'L') && (unitOfMeasure != 'K')) return;
                        switch (function1)
                        {
                            case 'G':
                            case 'N':
                                // Overload forces weight 0, sets the Over state and consumes the
                                // frame.
                                if (function2 == 'O') { OverLoad = true; UnderLoad = false; Weight = 0; State = ScaleState.Over; InputBuffer = string.Empty; return; }
                                else { OverLoad = false; }
                                // Underload sets weight 0, sets the Under state and consumes the
                                // frame.
                                if (function2 == 'U') { UnderLoad = true; Weight = 0; State = ScaleState.Under; InputBuffer = string.Empty; return; }
                                else { UnderLoad = false; }
                                // Apart from O and U, only a blank, Z or M status is accepted; M
                                // marks motion.
                                if ((function2 != ' ') && (function2 != 'Z') && (function2 != 'M')) return;

                                State = ScaleState.Valid;
                                if (function2 == 'O') State = ScaleState.Over;
                                if (function2 == 'U') State = ScaleState.Under;

                                if (sign == '-')
                                    Weight = -Convert.ToDouble(weight);
                                else
                                    Weight = Convert.ToDouble(weight);

                                Motion = (function2 == 'M');
                                if (unitOfMeasure == 'L') { Units = "lb"; }
                                else { Units = "kg"; }

                                Model = ScaleModel.Btek;

                                InputBuffer = string.Empty;
                                break;
                        }
                        break;
                }
            }
            catch (Exception e) { System.Diagnostics.Trace.WriteLine(e.ToString()); }
        }

        private void ReadToledo()
        {
            try
            {
                if (String.IsNullOrEmpty(InputBuffer) || (InputBuffer.Length < 10)) return;

                // Because the STX byte stays at index 0, the function character is at 1, status
                // bytes at 2 and 3, and six weight characters at 4 to 9.
                char cFunc = InputBuffer[1];
                byte bStat1 = (byte)InputBuffer[2];
                byte bStat2 = (byte)InputBuffer[3];
                double weight = Convert.ToDouble(InputBuffer.Substring(4, 6).Trim());

                // Bits of the first status byte: 0x02 negative sign, 0x04 out of range, 0x08
                // motion, and 0x10 kilograms rather than pounds.
                if ((bStat1 & 0x02) == 0x02)
                    Weight = -weight;
                else
                    Weight = weight;

                // motion
                Motion = ((bStat1 & 8) == 0x08) ? true : false;

                // out of range
                State = ((bStat1 & 4) == 0x04) ? ScaleState.OutOfRange : ScaleState.Valid;

                // units
                if ((bStat1 & 16) == 0x10)
                    Units = "kg";
                else
                    Units = "lb";

                Model = ScaleModel.Toledo;
                InputBuffer = String.Empty;
            }
            catch (Exception e) { System.Diagnostics.Trace.WriteLine(e.ToString()); }
        }

        private void ReadZM305()
        {
            try
            {
                string strBuffer = InputBuffer;
                // Weight is in characters 0 to 8 and a two-letter unit at 10 and 11; any unit
                // other than lb or kg leaves the buffer for ReadGeneric.
                string units = strBuffer.Substring(10, 2);
                string weight = strBuffer.Substring(0, 9).Trim();

                if ((units != "lb") && (units != "kg")) return;

                Weight = Convert.ToDouble(weight);
                Units = units; Model = ScaleModel.ZM305;
                InputBuffer = String.Empty;
            }
            catch (Exception e) { System.Diagnostics.Trace.WriteLine(e.ToString()); }
        }

        private void ReadGSE()
        {
            try
            {
                string strBuffer = InputBuffer;

                // Weight is the text before the first space, trimmed of spaces and STX; a line
                // with no space, or one starting with a space, returns unparsed. "1234 lb Gross"
                // gives a weight of 1234 in lb.
                int pos = strBuffer.IndexOf(' ');
                if (pos <= 0) return;
                string weight = strBuffer.Substring(0, pos).Trim(new char[] { ' ', '\x02' });
                strBuffer = strBuffer.Remove(0, pos + 1);

                string units = strBuffer.Substring(0, 2); if ((units != "lb") && (units != "kg")) return;

                // Only Gross lines change Weight; Tare and Net lines set Model and are consumed
                // without affecting Weight.
                if (InputBuffer.EndsWith("Gross")) { Weight = Convert.ToDouble(weight); Units = units; }

                Model = ScaleModel.GSE; InputBuffer = String.Empty;
            }
            catch (Exception e) { System.Diagnostics.Trace.WriteLine(e.ToString()); }
        }

        public override void ZeroScale()
        {
            // Zeroing depends on the Model learned from incoming frames; Toledo, ZM305 and GSE
            // fall through to the base, which throws.
            switch (Model)
            {
                case ScaleModel.Bilanciai:
                    ZeroBilanciaiScale(); break;
                case ScaleModel.Btek:
                    SendData("Z\r"); break;
                default:
                    base.ZeroScale(); break;

            }
        }

        private void ZeroBilanciaiScale()
        {
            // Blocks the caller for about a second while the three commands are sent with 500 ms
            // pauses between them.
            SendData("EX\r"); System.Threading.Thread.Sleep(500);
            SendData("AZ\r"); System.Threading.Thread.Sleep(500);
            SendData("SX\r");
        }
    }
}
