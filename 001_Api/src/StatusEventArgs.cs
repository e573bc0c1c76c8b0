using System;

internal class StatusEventArgs : EventArgs
{
    public string ConnectionId { get; set; }
}
