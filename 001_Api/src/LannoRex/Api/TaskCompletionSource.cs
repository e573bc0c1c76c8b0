namespace LannoRex.Api;

using System.Threading.Tasks;

/// <summary>
/// A <see cref="TaskCompletionSource{TResult}"/> without a result (.NET Framework 4.8 has only the generic one).
/// </summary>
internal sealed class TaskCompletionSource
{
    private readonly TaskCompletionSource<bool> inner = new TaskCompletionSource<bool>();

    public Task Task => inner.Task;

    public void SetResult() => inner.SetResult(true);

    public void SetCanceled() => inner.SetCanceled();

    public void SetException(System.Exception exception) => inner.SetException(exception);
}
