using System;

internal class MessageEventArgs : EventArgs
{
    public string Message { get; set; }
}
