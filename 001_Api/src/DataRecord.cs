/// <summary>
/// Plain mutable record holding a name, link count, severity kind and size.
/// </summary>
internal class DataRecord
{
    public string name;
    public int linkCount;
    public ErrorSeverity kind;
    public long size;
}
