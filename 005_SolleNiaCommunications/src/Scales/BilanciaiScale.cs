using SolleNia.Communications.Port;
using System;

namespace SolleNia.Communications.Scales
{
    public class BilanciaiScale : BaseScale
    {
        public BilanciaiScale():base()
        {
            
        }
        
        protected override void CharacterReceived(char c)
        {
            // ** if it's the terminator, process the input buffer **
            if (c == '\r')
            {
                // CR triggers decoding and LF clears the buffer, as in the other line-based
                // scales.
                ProcessInputBuffer();
            }
            else if (c == '\n') { InputBuffer = string.Empty; }
            else
            {
                // ** append the character to the input buffer **
                InputBuffer += c.ToString();
            }
        }

        /// <summary>
        /// Decode weight packets here
        /// </summary>
        protected override void ProcessInputBuffer()
        {
           
            // ** Wrap everything in a try/catch, to catch bad weight data **
            try
            {
                // ** If the input buffer is less than the length of a packet, do nothing **
                if (InputBuffer.Length < 28) return;

                // ** Process the input buffer **
                var netWeight = Convert.ToDouble(InputBuffer.Substring(2, 9).Trim());
                // Net from characters 2 to 10 plus tare from 13 to 20 gives the reported weight.
                var tareWeight = Convert.ToDouble(InputBuffer.Substring(13, 8).Trim());
                Weight = netWeight + tareWeight;                
            }
            catch (System.Exception exception)
            {
                // ** if an exception happens, set the weight to -1 **
                Weight = -1;
                System.Diagnostics.Trace.WriteLine(exception.ToString());
            }
            finally
            {
                // ** call base-class method to clear out input buffer, and log machine weight **
                base.ProcessInputBuffer();
            }
        }

        public override void ZeroScale()
        {
            // Each command is given 500 ms before the next one.
            SendData("EX\r"); System.Threading.Thread.Sleep(500);
            SendData("AZ\r"); System.Threading.Thread.Sleep(500);
            SendData("SX\r");
        }
    }
}
