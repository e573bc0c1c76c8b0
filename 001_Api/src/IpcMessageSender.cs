/*
 * Client side of a named-pipe link: it connects to a local pipe, writes UTF-8 JSON requests
 * asynchronously, and on shutdown waits for the last write before releasing the stream.
 * SendRequest wraps data in a PipeRequest envelope and hands it to SendAsync, whose task completes
 * once the write and flush finish. Start must run before any send, because SendAsync throws while
 * the pipe is unconnected.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;

internal class PipeClient : IUpdateChecker, IPipeService
{
    private readonly NamedPipeClientStream clientPipe;
    /// <summary>
    /// Task of the most recent send. Stop waits on it so that the final write completes before the
    /// pipe is disposed.
    /// </summary>
    private Task<PipeResponse> sending;

    public PipeClient(string pipeId)
    {
        clientPipe = new NamedPipeClientStream(".", pipeId, PipeDirection.InOut, PipeOptions.Asynchronous);
    }

    public void Start()
    {
        // The timeout is in milliseconds, so this waits up to five minutes for the server before
        // throwing.
        clientPipe.Connect(300000);
    }

    public void Stop()
    {
        try
        {
            ((IAsyncResult)sending)?.AsyncWaitHandle.WaitOne();
            this.clientPipe.WaitForPipeDrain();
        }
        catch (PlatformNotSupportedException)
        {
            // no drain on byte-mode pipes outside Windows: the write has completed above
        }
        finally
        {
            this.clientPipe.Dispose();
            this.clientPipe.Close();
        }
    }

    public Task<PipeResponse> SendRequest<T>(string type, T data)
    {
        // The data is serialized on its own and stored as a JSON string inside the envelope, so
        // the receiver has to deserialize twice.
        var content = JsonSerializer.Serialize(new PipeRequest() { Payload = JsonSerializer.Serialize(data), Name = type });
        return SendAsync(content);
    }

    public Task<PipeResponse> SendAsync(string content)
    {
        // The write callback settles this task: EndMessageSend's result on success, or the thrown
        // exception on failure.
        var tsc = new TaskCompletionSource<PipeResponse>();
        if (this.clientPipe.IsConnected)
        {
            var byteContent = Encoding.UTF8.GetBytes(content);
            this.clientPipe.BeginWrite(byteContent, 0, byteContent.Length, (iar) =>
            {
                try
                {
                    tsc.SetResult(EndMessageSend(iar));
                }
                catch (Exception ex)
                {
                    tsc.SetException(ex);
                }
            }, null);
        }
        else
        {
            throw new IOException("Client pipe is not connected");
        }
        return sending = tsc.Task;
    }

    private PipeResponse EndMessageSend(IAsyncResult iar)
    {
        this.clientPipe.EndWrite(iar);
        this.clientPipe.Flush();
        return new PipeResponse()
        {
            Success = true
        };
    }
}

/// <summary>
/// Outcome of a send. The client only ever sets Success, and sets it to true.
/// </summary>
internal class PipeResponse
{
    private object result;
    private bool success;
    private string errorMessage;

    public object Result { get => result; set => result = value; }
    public bool Success { get => success; set => success = value; }
    public string ErrorMessage { get => errorMessage; set => errorMessage = value; }
}
