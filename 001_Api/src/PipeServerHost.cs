/*
 * Hosts a multi-client named-pipe server by keeping one PipeServer per connection under a shared
 * pipe name. Start creates the first listening instance, and whenever an instance accepts a client
 * the host creates another so the next client can connect. Events from the instances are raised on
 * pipe callback threads; the host posts them to the synchronization context captured at
 * construction and re-raises them from there. Closed instances are unsubscribed, stopped and
 * dropped from the dictionary, which is keyed by each instance's Id.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using LannoRex.Api.Internal.IPC;

internal class PipeServerHost : IUpdateNotifier, IPipeService
{
    private readonly string name;
    private readonly SynchronizationContext syncContext;
    /// <summary>
    /// Keyed by PipeServer.Id, the same value that arrives as ConnectionId when an instance closes.
    /// </summary>
    private readonly IDictionary<string, IUpdateNotifier> ipcs;
    /// <summary>
    /// Passed as the maximum number of server instances, so at most this many pipes with this name
    /// can exist at once, the listening one included.
    /// </summary>
    private const int BASE_NAMED_PIPE_CONNECTION_LIMIT = 10;

    public event EventHandler<MessageEventArgs> Closed;
    public event EventHandler<StatusEventArgs> Connected;
    public event EventHandler<ResultEventArgs> MessageReceived;

    event EventHandler<ResultEventArgs> IUpdateNotifier.MessageReceived
    {
        add => this.MessageReceived += value;
        remove => this.MessageReceived -= value;
    }

    event EventHandler<StatusEventArgs> IUpdateNotifier.Connected
    {
        add => this.Connected += value;
        remove => this.Connected -= value;
    }

    event EventHandler<MessageEventArgs> IUpdateNotifier.Closed
    {
        add => this.Closed += value;
        remove => this.Closed -= value;
    }

    public PipeServerHost()
        : this(Guid.NewGuid().ToString())
    {
    }

    public PipeServerHost(string name)
    {
        this.name = name;
        // Captured on the constructing thread. When no context is current, AsyncOperationManager
        // supplies a default one that posts to the thread pool.
        this.syncContext = AsyncOperationManager.SynchronizationContext;
        this.ipcs = new ConcurrentDictionary<string, IUpdateNotifier>();
    }

    public string PipeName => this.name;

    string IUpdateNotifier.Id => this.name;

    public void Start()
    {
        this.CreateNewPipeServerStream();
    }

    public void Stop()
    {
        // Each instance is unsubscribed before it is stopped, and any exception is swallowed so
        // the remaining instances are still stopped.
        foreach (var ipc in this.ipcs.Values)
        {
            try
            {
                this.RemoveConnection(ipc);
                ipc.Stop();
            }
            catch(Exception)
            {
            }
        }
        this.ipcs.Clear();
    }

    #region Private methods 

    private void CreateNewPipeServerStream()
    {
        PipeServer ipc = new PipeServer(this.name, BASE_NAMED_PIPE_CONNECTION_LIMIT);
        this.ipcs[ipc.Id] = ipc;
        ipc.MessageReceived += this.Ipc_Received;
        ipc.Closed += this.Ipc_ConnectionClosed;
        ipc.Connected += this.Ipc_ConnectionStarted;

        ipc.Start();
    }

    private void RemoveConnection(string id)
    {
        // Throws KeyNotFoundException when the id is not in the dictionary.
        var ipc = this.ipcs[id];
        this.RemoveConnection(ipc);
        ipc.Stop();
        this.ipcs.Remove(id);
    }

    private void RemoveConnection(IUpdateNotifier ipc)
    {
        ipc.Connected -= this.Ipc_ConnectionStarted;
        ipc.MessageReceived -= this.Ipc_Received;
        ipc.Closed -= this.Ipc_ConnectionClosed;
    }

    private void PostConnectionClosed(MessageEventArgs arg)
    {
        this.syncContext.Post(OnConnectionClosed, arg);
    }

    private void PostConnectionStarted(StatusEventArgs arg)
    {
        this.syncContext.Post(OnConnectionStarted, arg);
    }

    private void PostIpcReceived(ResultEventArgs arg)
    {
        this.syncContext.Post(OnIpcReceived, arg);
    }

    #region Event handlers

    private void Ipc_ConnectionStarted(object sender, StatusEventArgs arg)
    {
        this.PostConnectionStarted(arg);
        // Opens the next listening instance right away, so new clients can connect while this one
        // is being served.
        this.CreateNewPipeServerStream();
    }

    private void Ipc_Received(object sender, ResultEventArgs arg)
    {
        this.PostIpcReceived(arg);
    }

    private void Ipc_ConnectionClosed(object sender, MessageEventArgs arg)
    {
        this.PostConnectionClosed(arg);
        // Removal runs on the pipe thread immediately, while the Closed notification itself is
        // delivered later through the context.
        this.RemoveConnection(arg.ConnectionId);
    }

    #endregion

    #region Dispatchers

    private void OnConnectionStarted(object obj)
    {
        this.Connected.SafeInvoke(this, (StatusEventArgs)obj);
    }

    private void OnIpcReceived(object obj)
    {
        this.MessageReceived.SafeInvoke(this, (ResultEventArgs)obj);
    }

    private void OnConnectionClosed(object obj)
    {
        this.Closed.SafeInvoke(this, (MessageEventArgs)obj);
    }

    #endregion

    #endregion
}
