/*
 * Decodes a simple ASCII stream in which STX starts a frame and CR ends it, keeping only sign and
 * digit characters and converting them to Weight.
 */
using SolleNia.Communications.Port;
using SolleNia.Utility.Logging;
using System;

namespace SolleNia.Communications.Scales
{
    public class GenericScale : BaseScale
    {
        public GenericScale() : base()
        {
           
        }

        protected override void CharacterReceived(char c)
        {
            // Masks off the high bit, so a byte sent with parity, such as 0xB1, is treated as '1'.
            char d = (char)(c & 127);

            if (d == 2) InputBuffer = ""; //first weight character received, reset weight
            else if(d == '\r') ProcessInputBuffer(); //last weight characters received, process them
            else if ((d == '-') || (d >= '0' && d <= '9')) InputBuffer += d.ToString(); //otherwise add digits
        }

        protected override void ProcessInputBuffer()
        {
            string textweight = "";

            //parse for sign and digits
            try
            {
                // Characters were already filtered on receipt, and a decimal point never reaches
                // the buffer, so a received "12.5" becomes 125.
                for (int i = 0; i < InputBuffer.Length; i++)
                {
                    char c = InputBuffer[i];
                    if ((c == '-') || (c >= '0' && (c <= '9')))
                    {
                        textweight += c.ToString();
                    }
                }
            }
            catch (Exception ex) { EventLogger.LogError(ex); Weight = -1.0; }

            //try to store weight, set weight to negative if failure
            try
            {
                // Empty text leaves Weight unchanged; text such as "-" or "12-3" fails conversion
                // and sets Weight to -3.
                if(!String.IsNullOrEmpty(textweight))
                {
                    this.Weight = Convert.ToDouble(textweight);
                }
            }
            catch (Exception ex) 
            {
                System.Diagnostics.Trace.TraceError(String.Format("Error converting weight data on scale '{0}': {1}",this.ScaleName,ex.Message));
                EventLogger.LogError(ex); textweight = string.Empty; this.Weight = -3;
            }

            base.ProcessInputBuffer();
        }
    }
}
