/*
 * Immutable session description holding a name, process id, token, host, port and an arbitrary
 * data object. The constructor sets every value once through private setters, and the values are
 * read back through public getters.
 */
using System;

internal class SessionInfo
{
    private string name;
    private int processId;
    private Guid token;
    private string host;
    private int port;
    private object data;

    public SessionInfo(string name, int processId, Guid token, string host, int port, object data)
    {
        this.Name = name;
        this.ProcessId = processId;
        this.Token = token;
        this.Host = host;
        this.Port = port;
        this.Data = data;
    }

    public string Name { get => name; private set => name = value; }
    public int ProcessId { get => processId; private set => processId = value; }
    public Guid Token { get => token; private set => token = value; }
    public string Host { get => host; private set => host = value; }
    public int Port { get => port; private set => port = value; }
    public object Data { get => data; private set => data = value; }
}
