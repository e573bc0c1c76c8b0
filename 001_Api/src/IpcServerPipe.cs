/*
 * Server side of one named-pipe connection: it waits for a single client, reads UTF-8 JSON
 * requests from it, and raises events on connect, on each received request, and on disconnect.
 * Once a connection is accepted, reads chain through StreamReceived, each read issuing the next. A
 * zero-byte read marks the client as gone, which raises Closed and stops the pipe. The disposed
 * flag, checked under the monitor lock, keeps the connect callback and the close path from acting
 * after Stop.
 */
using System;
using System.IO.Pipes;
using System.Text;
using System.Text.Json;

internal class PipeServer : IUpdateNotifier, IPipeService
{
    private readonly NamedPipeServerStream serverPipe;
    private readonly object monitor = new();
    private bool disposed;
    /// <summary>
    /// Bytes read per call. Longer messages arrive over several reads and are joined in a
    /// ReadState.
    /// </summary>
    private const int BUFFER_SIZE = 2048;

    public event EventHandler<ResultEventArgs> MessageReceived;
    public event EventHandler<StatusEventArgs> Connected;
    public event EventHandler<MessageEventArgs> Closed;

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

    public readonly string Id;

    string IUpdateNotifier.Id => this.Id;

    public PipeServer(string pipeName, int maximumNumberOfServerInstances)
    {
        // message-mode pipes exist only on Windows; elsewhere a byte-mode pipe carries one message per connection
        this.serverPipe = new NamedPipeServerStream(pipeName, PipeDirection.InOut, maximumNumberOfServerInstances,
            Environment.OSVersion.Platform == PlatformID.Win32NT ? PipeTransmissionMode.Message : PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
        // A fresh GUID per instance, sent as ConnectionId in Connected and Closed so a host can
        // tell instances apart.
        this.Id = Guid.NewGuid().ToString();
    }

    public string SessionId => this.Id;

    public void Start()
    {
        try
        {
            this.serverPipe.BeginWaitForConnection(WaitForConnectionCallBack, null);
        }
        catch (Exception)
        {
            throw;
        }
    }

    public void Stop()
    {
        this.disposed = true;

        try
        {
            if (this.serverPipe.IsConnected)
            {
                this.serverPipe.Disconnect();
            }
        }
        catch (Exception)
        {
            throw;
        }
        finally
        {
            this.serverPipe.Close();
            this.serverPipe.Dispose();
        }
    }

    #region Private Methods

    private void WaitForConnectionCallBack(IAsyncResult asyncResult)
    {
        // The body runs at most once: it either breaks on disposal or returns after starting the
        // first read.
        while(!this.disposed)
        {
            lock (this.monitor)
            {
                if (this.disposed)
                {
                    break;
                }

                this.serverPipe.EndWaitForConnection(asyncResult);
                this.OnConnectionStarted();
                // Starts the read chain with an empty buffer and empty text for the first message.
                this.BeginRead(new ReadState());
            }
            return;
        }
    }

    private void BeginRead(ReadState state)
    {
        try
        {
            this.serverPipe.BeginRead(state.buffer, 0, BUFFER_SIZE, StreamReceived, state);
        }
        catch (Exception)
        {
            throw;
        }
    }

    private void StreamReceived(IAsyncResult asyncResult)
    {
        // A result of zero means the client closed its end. Any positive count is appended to the
        // message in progress.
        var read = this.serverPipe.EndRead(asyncResult);
        while (read > 0)
        {
            var state = (ReadState)asyncResult.AsyncState;
            state.text.Append(Encoding.UTF8.GetString(state.buffer, 0, read));
            if (!this.IsMessageComplete(state))
            {
                // The same state is reused so the next chunk is appended to the text collected so
                // far.
                this.BeginRead(state);
            }
            else
            {
                var content = state.text.ToString().TrimEnd('\0');
                var request = JsonSerializer.Deserialize<PipeRequest>(content);

                // new message received
                this.OnReceived(request);

                // A fresh state for each message keeps the next request from being appended to
                // this one.
                this.BeginRead(new ReadState());
            }
            return;
        }

        lock (this.monitor)
        {
            // Skips raising Closed when Stop has already run, for example after the host stopped
            // this server.
            if (!this.disposed)
            {
                this.OnConnectionClosed();
                this.Stop();
            }
        }
    }

    /// <summary>
    /// In message mode the pipe reports message boundaries itself. In byte mode a message counts as
    /// complete once the text gathered so far parses as JSON. For example, if a 3000-byte request
    /// comes back as 2048 bytes first, that part fails to parse and one more read is issued.
    /// </summary>
    private bool IsMessageComplete(ReadState state)
    {
        if (this.serverPipe.ReadMode == PipeTransmissionMode.Message)
            return this.serverPipe.IsMessageComplete;
        try
        {
            JsonDocument.Parse(state.text.ToString()).Dispose();
            return true;
        }
        catch (JsonException)
        {
            return false;
        }
    }

    private void OnReceived(PipeRequest request)
    {
        this.MessageReceived?.Invoke(this, new ResultEventArgs 
        {
            Result = request
        });
    }

    private void OnConnectionStarted()
    {
        this.Connected?.Invoke(this, new StatusEventArgs
        {
            ConnectionId = this.Id
        });
    }

    private void OnConnectionClosed()
    {
        this.Closed?.Invoke(this, new MessageEventArgs()
        {
            ConnectionId = this.Id
        });
    }

    /// <summary>
    /// Per-message read buffer, plus the decoded text accumulated across reads.
    /// </summary>
    private class ReadState
    {
        public readonly byte[] buffer;
        public readonly StringBuilder text;

        public ReadState()
        {
            this.buffer = new byte[BUFFER_SIZE];
            this.text = new StringBuilder();
        }
    }
    #endregion
}

internal class PipeRequest
{
    private string name;
    private string payload;

    public string Name { get => name; set => name = value; }
    public string Payload { get => payload; set => payload = value; }
    /// <summary>
    /// Read-only aliases of Name and Payload.
    /// </summary>
    public string MessageType => name;
    public string Content => payload;
}
