namespace LannoRex.Api.Internal
{
    /// <summary>
    /// Stands for the answer of another running instance that gave none in time.
    /// </summary>
    internal struct IpcTimeout
    {
    }
}
