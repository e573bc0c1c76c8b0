using SolleNia.Communications.Port;
using System;

namespace SolleNia.Communications.Scales
{
    public class ToledoScale : BaseScale
    {
        protected override void CharacterReceived(char c)
        {
            // ** If this is the terminator, process the input buffer **
            if (c == '\r')
            {
                // STX and LF clear the buffer, so indexes below count from the byte after STX.
                ProcessInputBuffer();
            }            
            else if ((c == (char)0x02) || (c == '\n'))
            {
                InputBuffer = String.Empty;
            }
            else
            {
                // *** Just keep appending the data buffer
                InputBuffer = InputBuffer + c.ToString();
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
                if (String.IsNullOrEmpty(InputBuffer) || (InputBuffer.Length < 10)) return;

                // Layout: [0] function, [1] and [2] status, [3..8] weight; status 1 bit 0x02 means
                // negative, 0x08 motion, 0x10 kilograms.
                char cFunc = InputBuffer[0];
                byte bStat1 = (byte)InputBuffer[1];
                byte bStat2 = (byte)InputBuffer[2];
                double weight = Convert.ToDouble(InputBuffer.Substring(3, 6).Trim());

                if ((bStat1 & 0x02) == 0x02) Weight = -weight;
                else Weight = weight;

                Motion = ((bStat1 & 8) == 0x08) ? true : false;                
                if ((bStat1 & 16) == 0x10) Units = "kg";
                else Units = "lb";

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
    }
}
