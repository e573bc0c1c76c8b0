using System;

internal class ResultEventArgs : EventArgs
{
    public PipeRequest Result { get; set; }
}
