using System;

internal class StatusEventArgs : EventArgs
{
    public string Status { get; set; }
}
