internal class DataRecord
{
    public string label;
    public int count;
    public ErrorSeverity extra;
    public long size;
}
