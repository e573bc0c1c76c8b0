using System;

internal class MessageEventArgs : EventArgs
{
    public string ConnectionId { get; set; }
}
