/*
 * Event data holding one received character and an optional identifier of the connection it came
 * from.
 */
using System;

namespace SolleNia.Communications.Port
{
    public class CharacterReceivedEventArgs : EventArgs
    {
        public CharacterReceivedEventArgs() : base() { }

        public char c { get; set; }
        public string? ConnectionId { get; set; }      
    }
}
