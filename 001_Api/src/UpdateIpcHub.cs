/*
 * Lets several running processes that registered update controllers under the same host id agree
 * on whether an update may start. The first registration for a host id runs a pipe server named
 * from this process id and that host id. NotifyOtherInstances probes every other process for such
 * a pipe, sends it a start request, asks the other local controllers directly, then waits on
 * per-process IpcWaiter objects until replies arrive or time runs out. OnMessageReceived serves
 * both sides: for a request it polls the matching local controllers, combines their answers and
 * sends them back to the caller's own pipe; for a reply it releases the waiter for that process.
 * The static tables are shared across threads under their own locks, and _done, set once a
 * close-and-update answer is sent, makes later calls return early.
 */
using LannoRex.Api;
using LannoRex.Api.Internal;
using Microsoft.Win32.SafeHandles;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

/// <summary>
/// Coordinates update start notifications between the running instances of an application over named pipes.
/// </summary>
internal class UpdateIpcHub
{
    /// <summary>
    /// Holds event arguments.
    /// </summary>
    private class EventArgsHolder
    {
        /// <summary>
        /// Holds the event arguments.
        /// </summary>
        private EventArgs _e;

        public EventArgsHolder(EventArgs e)
        {
            _e = e;
        }
    }

    /// <summary>
    /// Holds the weak reference used in wrapping the <see cref="UpdateController"/>.
    /// </summary>
    private class ControllerRegistration
    {
        /// <summary>
        /// Held weakly so that a registration does not keep its controller alive; once the
        /// controller is collected, Controller returns null and UnregisterControllerDangling drops
        /// the entry.
        /// </summary>
        private WeakReference _controllerReference;
        /// <summary>
        /// The host id the controller was registered under, compared against the product id of
        /// incoming requests and the host id passed to the public methods.
        /// </summary>
        private Guid _hostId;
        public ControllerRegistration(UpdateController controller, Guid hostId)
        {
            _controllerReference = new WeakReference(controller);
            _hostId = hostId;
        }
        public UpdateController Controller
        {
            // Returns null when the target was collected, so every caller tests for null before
            // use.
            get { return _controllerReference.Target as UpdateController; }
        }
        public Guid InstanceId
        {
            get { return _hostId; }
        }
    }
    /// <summary>
    /// Waits for the response of another process.
    /// </summary>
    private class IpcWaiter : IDisposable
    {
        /// <summary>
        /// NotifyOtherInstances drops any waiter still listed 100 seconds or more after this time.
        /// </summary>
        private DateTime _startedAt;
        private Guid _callerGuid;
        /// <summary>
        /// Together with _callerGuid, decides which reply this waiter accepts: OnMessageReceived
        /// matches a reply's ProductId to the guid and its MajorVersion to this process id.
        /// </summary>
        private int _processId;
        private object _result;
        private bool _gotResult;
        /// <summary>
        /// Starts unsignaled; SetResponse signals it so AwaitResponse returns before its timeout.
        /// </summary>
        private ManualResetEvent _event;
        public IpcWaiter(Guid callerGuid, int processId)
        {
            _startedAt = DateTime.Now;
            _callerGuid = callerGuid;
            _processId = processId;
            _event = new ManualResetEvent(false);
        }
        public void Dispose()
        {
            _event.Close();
        }
        public DateTime StartedAt
        {
            get { return _startedAt; }
        }
        public Guid InstanceGuid
        {
            get { return _callerGuid; }
        }
        public int ProcessId
        {
            get { return _processId; }
        }
        public object Response
        {
            get { return _result; }
        }
        public bool HasResponse
        {
            get { return _gotResult; }
        }
        /// <summary>
        /// Stores the reply before signalling the event, so a thread woken in AwaitResponse finds
        /// HasResponse true and the result set.
        /// </summary>
        public void SetResponse(object result)
        {
            _result = result;
            _gotResult = true;
            _event.Set();
        }
        /// <summary>
        /// Returns when a response arrives or after the timeout in milliseconds; callers check
        /// HasResponse to tell which.
        /// </summary>
        public void AwaitResponse(int timeout)
        {
            _event.WaitOne(timeout, false);
        }
    }

    /// <summary>
    /// Pairs a latch with the waiter it counts.
    /// </summary>
    private class WaitContext
    {
        private CountdownLatch _latch;
        private IpcWaiter _waiter;
        public WaitContext(CountdownLatch latch, IpcWaiter waiter)
        {
            _latch = latch;
            _waiter = waiter;
        }
        public CountdownLatch Latch
        {
            get { return _latch; }
        }
        public IpcWaiter Waiter
        {
            get { return _waiter; }
        }
    }

    /// <summary>
    /// Holds counter objects.
    /// </summary>
    private class CountdownLatch : IDisposable
    {
        /// <summary>
        /// Number of Arrive calls so far; the event is set once it reaches _total.
        /// </summary>
        private int _counter;
        private int _total;
        private ManualResetEvent _event;
        public CountdownLatch(int total)
        {
            _total = total;
            _event = new ManualResetEvent(false);
        }
        public void Dispose()
        {
            _event.Close();
        }
        /// <summary>
        /// Blocks until all expected arrivals have happened or the timeout in milliseconds elapses,
        /// whichever comes first.
        /// </summary>
        public void Wait(int timeout)
        {
            _event.WaitOne(timeout, false);
        }
        /// <summary>
        /// With a total of 3, the third call sets the event; any further calls leave it set.
        /// </summary>
        public void Arrive()
        {
            _counter++;
            if (_counter >= _total)
            {
                _event.Set();
            }
        }
    }

    /// <summary>
    /// Starts the receiver for a host id in the background.
    /// </summary>
    private sealed class RegistrationContext
    {
        /// <summary>
        /// Host id passed to RegisterHostReceiver when Register runs on a task.
        /// </summary>
        public Guid TargetGuid;

        internal void Register()
        {
            RegisterHostReceiver(TargetGuid);
        }
    }

    /// <summary>
    /// Pipe server handler for two message types: a start request from another process, and a reply
    /// to a request this process sent.
    /// </summary>
    private static void OnMessageReceived(object sender, EventArgs e)
    {
        // Once _done is set, incoming messages are ignored.
        lock (_manLock)
        {
            // we're done? return.
            if (_done) return;
        }

        ResultEventArgs args = e as ResultEventArgs;

        // discard if not something understandable
        if (args == null) return;

        string messageType = args.Result.MessageType;
        // Start request from another process: Revision carries the sender's process id, so the
        // reply goes to the sender's own pipe for the same host id.
        if (messageType == ResourceStrings.GetString("", 59173))
        {
            UpdateStartResult request = JsonSerializer.Deserialize<UpdateStartResult>(args.Result.Content);
            Guid productId = request.ProductId;
            string channelName = GetHostChannelName(request.ProductId, request.Revision);

            // Starts as Unknown so the first controller answer replaces it in
            // CombineStartingResponse; if no live controller matches, Unknown is sent back.
            UpdateStartingResponse cancelActionResult = UpdateStartingResponse.Unknown;
            lock (_controllers)
            {
                foreach (ControllerRegistration registration in _controllers)
                {
                    UpdateController controller = registration.Controller;
                    if (controller != null && registration.InstanceId == request.ProductId)
                    {
                        // Each live controller registered under the requested host id is asked,
                        // and its answer is merged into the combined result.
                        UpdateStartingResponse updateResult = controller.RequestUpdateStart(request.Title, request.Description, request.Priority, request.Response);
                        CombineStartingResponse(updateResult, ref cancelActionResult);
                    }
                }
            }

            // Pipe failures are swallowed; the sender then never gets this reply and records a
            // timeout for this process.
            try
            {
                PipeClient client = new(channelName);
                client.Start();
                // The reply puts this process id in MajorVersion and the host id in ProductId, the
                // two values the sender's waiter compares on.
                client.SendRequest(ResourceStrings.GetString("", 59059), new UpdateStartRequest
                {
                    ProductId = productId,
                    ProductName = request.Title,
                    MajorVersion = Process.GetCurrentProcess().Id,
                    MinorVersion = -1,
                    Response = cancelActionResult
                });
                client.Stop();
            }
            catch (IOException)
            {
                // something wrong happened on the other side
            }
            catch (TargetInvocationException)
            {
                // something wrong happened
            }

            // A close-and-update answer marks the hub done, stops and forgets every receiver,
            // clears the registrations and ends this process with exit code 0.
            if (cancelActionResult == UpdateStartingResponse.CloseAndUpdate)
            {
                lock (_manLock)
                {
                    _done = true;
                }
                lock (_delegatingReceivers)
                {
                    foreach (IUpdateNotifier receiver in _delegatingReceivers.Values)
                    {
                        receiver.Stop();
                    }
                    _delegatingReceivers.Clear();
                }
                _controllers.Clear();
                Environment.Exit(0);
            }
        }
        else if (messageType == ResourceStrings.GetString("", 59059))
        {
            // Reply to a request sent by NotifyOtherInstances: every waiter whose host id and
            // process id match gets the response and is released.
            UpdateStartRequest response = JsonSerializer.Deserialize<UpdateStartRequest>(args.Result.Content);
            lock (_delegatingInstances)
            {
                foreach (IpcWaiter waiter in _delegatingInstances)
                {
                    if (waiter.InstanceGuid == response.ProductId && waiter.ProcessId == response.MajorVersion)
                    {
                        waiter.SetResponse(response.Response);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Returns a map from process id to answer: one entry per other process that had a pipe for
    /// hostId, plus this process's id when another local controller answered. Values are
    /// UpdateStartingResponse, or default(IpcTimeout) for a process that did not reply in time. The
    /// calling controller itself is never asked, and proposedResponse is cast to
    /// UpdateStartingResponse, so it must hold that type.
    /// </summary>
    public static Dictionary<int, object> NotifyOtherInstances(UpdateController controller, Guid hostId, string customData, int priority, object proposedResponse)
    {
        // After a close-and-update decision the method returns an empty map without contacting
        // anyone.
        lock (_manLock)
        {
            // we're done? return.
            if (_done) return new Dictionary<int, object>();
        }

        // get all processes
        Process[] myProcesses = Process.GetProcesses();

        int currentProcessId = Process.GetCurrentProcess().Id;
        // Sent as the request title, so receiving controllers see which executable asks.
        string currentProcessFile = Process.GetCurrentProcess().MainModule!.FileName;

        Dictionary<int, object> retValues = new();

        List<IpcWaiter> createdInstances = new();

        // loop through all processes
        foreach (Process process in myProcesses)
        {
            // current process is not relevant
            if (process.Id == currentProcessId) continue;

            // get the host for this process
            string channelName = GetHostChannelName(hostId, process.Id);

            // flag
            bool hasChannel = false;

            // try to connect to the pipe
            using (SafeFileHandle hPipe = NativeMethods.CreateFile(
                "\\\\.\\pipe\\" + channelName,
                0xC0000000u,
                3u,
                IntPtr.Zero,
                3u,
                0x40110080u,
                IntPtr.Zero))
            {
                // The handle only probes whether that process has a pipe for this host id; it is
                // closed at the end of the using block, and the message itself goes through
                // PipeClient.
                if (hPipe.IsInvalid)
                {
                    // no such pipe, i.e. no instance of updater there
                    Marshal.GetLastWin32Error(); // <- just to clear the last error!
                }
                else
                {
                    // all well, send a message
                    hasChannel = true;
                }
            }

            // Processes without a pipe for this host id are skipped and get no entry in the
            // result.
            if (!hasChannel)
            {
                continue;
            }

            // A pipe failure skips to the next process; if it happens after the waiter was
            // created, that process is still reported as timed out.
            try
            {
                PipeClient client = new(channelName);
                client.Start();

                // prepare the waiter and add it to our list, will need later
                IpcWaiter delegatingInstance;
                // The waiter is listed before the request is sent, so a reply arriving at once
                // already finds it in _delegatingInstances.
                lock (_delegatingInstances)
                {
                    delegatingInstance = new(hostId, process.Id);
                    createdInstances.Add(delegatingInstance);
                    _delegatingInstances.Add(delegatingInstance);
                }

                // Revision carries this process id so the receiver can build the channel name to
                // reply on.
                client.SendRequest(ResourceStrings.GetString("", 59539), new UpdateStartResult
                {
                    ProductId = hostId,
                    Revision = currentProcessId,
                    Title = currentProcessFile,
                    Description = customData,
                    Priority = priority,
                    Response = (UpdateStartingResponse)proposedResponse
                });
                client.Stop();
            }
            catch (IOException)
            {
                // something wrong happened on the other side
                continue;
            }
            catch (TargetInvocationException)
            {
                // something wrong happened
                continue;
            }
        }

        UpdateStartingResponse cancelActionResult;
        bool hasSomeResponse;

        // get all controllers on this side
        lock (_controllers)
        {
            // Local controllers for the same host id, other than the caller and with IPC enabled,
            // are asked directly; their merged answer is stored under this process id.
            cancelActionResult = UpdateStartingResponse.Unknown;
            hasSomeResponse = false;
            foreach (ControllerRegistration provider in _controllers)
            {
                UpdateController other = provider.Controller;
                if (provider.InstanceId == hostId && other != null && !ReferenceEquals(other, controller) && other.IsIpcEnabled)
                {
                    UpdateStartingResponse updateResult = other.HandleUpdateStarting(currentProcessFile, customData, priority, proposedResponse);
                    CombineStartingResponse(updateResult, ref cancelActionResult);
                    hasSomeResponse = true;
                }
            }
            if (hasSomeResponse)
            {
                // all good, update the return list
                retValues[Process.GetCurrentProcess().Id] = cancelActionResult;
            }
        }

        // Each waiter waits up to 65 seconds on a pool thread and then arrives at the latch, while
        // this thread waits up to 70 seconds; with three remote processes all three must arrive
        // before that outer limit for the wait to end early.
        if (createdInstances.Count > 0)
        {
            using (CountdownLatch counter = new(createdInstances.Count))
            {
                foreach (IpcWaiter createdInstance in createdInstances)
                {
                    ThreadPool.QueueUserWorkItem(new WaitCallback(delegateInstance_DoWork), new WaitContext(counter, createdInstance));
                }
                counter.Wait(70_000);
            }
            // Every waiter created by this call is removed and disposed, its reply or a timeout
            // recorded under its process id.
            lock (_delegatingInstances)
            {
                foreach (IpcWaiter instance in createdInstances)
                {
                    // remove the instance
                    _delegatingInstances.Remove(instance);

                    // if it has gotten any response
                    if (instance.HasResponse)
                    {
                        // record it
                        retValues[instance.ProcessId] = instance.Response;
                    }
                    else
                    {
                        // otherwise record a default timeout
                        retValues[instance.ProcessId] = default(IpcTimeout);
                    }
                    instance.Dispose();
                }

                // remove spurious objects
                for (var i = _delegatingInstances.Count - 1; i >= 0; i--)
                {
                    // Waiters left by other calls that are 100 seconds old or more are dropped as
                    // well.
                    if ((DateTime.Now - _delegatingInstances[i].StartedAt).TotalSeconds >= 100)
                    {
                        _delegatingInstances.RemoveAt(i);
                    }
                }
            }
        }

        return retValues;
    }

    /// <summary>
    /// Merges one answer into a running result: Unknown takes any answer, UpdateWithoutClosing is
    /// replaced by any other answer, CloseAndUpdate is replaced only by CancelUpdate, and other
    /// values stay. For example UpdateWithoutClosing, then CloseAndUpdate, then CancelUpdate ends
    /// at CancelUpdate, while CancelUpdate followed by CloseAndUpdate stays CancelUpdate.
    /// </summary>
    private static void CombineStartingResponse(UpdateStartingResponse response, ref UpdateStartingResponse combined)
    {
        if (combined == UpdateStartingResponse.Unknown
            || (combined == UpdateStartingResponse.UpdateWithoutClosing && response != UpdateStartingResponse.UpdateWithoutClosing)
            || (combined == UpdateStartingResponse.CloseAndUpdate && response == UpdateStartingResponse.CancelUpdate))
        {
            combined = response;
        }
    }

    /// <summary>
    /// Pool-thread body for one waiter: waits up to 65 seconds for its reply, then counts itself on
    /// the shared latch.
    /// </summary>
    private static void delegateInstance_DoWork(object parameter)
    {
        WaitContext context = (WaitContext)parameter;
        context.Waiter.AwaitResponse(65_000);
        context.Latch.Arrive();
    }

    /// <summary>
    /// Registers an <see cref="UpdateController"/> object.
    /// </summary>
    /// <remarks>
    /// The first registration for a host id starts the receiver that answers the other processes.
    /// </remarks>
    public static void Register(UpdateController controller, Guid hostId)
    {
        // The context carries the host id into the task that starts the receiver.
        RegistrationContext registration = new();
        registration.TargetGuid = hostId;

        // are we done?
        lock (_manLock)
        {
            if (_done)
            {
                // yup, ignore
                return;
            }
        }

        // A receiver is started only for the first registration under this host id; later
        // registrations share it.
        lock (_controllers)
        {
            // determine if we're the first instance of this host type
            bool firstHostInstance = true;
            foreach (ControllerRegistration provider in _controllers)
            {
                if (provider.InstanceId == registration.TargetGuid)
                {
                    // no, we're not
                    firstHostInstance = false;
                    break;
                }
            }
            // register the controller (add it to the list of registered
            // controllers)
            _controllers.Add(new(controller, registration.TargetGuid));

            // The receiver starts on a task, so Register returns before the pipe server is
            // running.
            if (firstHostInstance)
            {
                // it hasn't been initialized, so we must initialize it
                Task.Factory.StartNew(registration.Register);
            }

            // finally check that we don't have any loose references floating around
            UnregisterControllerDangling();
        }
    }

    /// <summary>
    /// Unregister an <see cref="UpdateController"/>, stopping the receiver when no controller for the host id remains.
    /// </summary>
    public static void Unregister(UpdateController controller, Guid hostId)
    {
        lock (_manLock)
        {
            if (_done) return;
        }
        lock (_controllers)
        {
            bool hadRemoved = false;
            for (var i = _controllers.Count - 1; i >= 0; i--)
            {
                ControllerRegistration provider = _controllers[i];
                // Only the first entry, searching from the end, that matches both the host id and
                // this controller instance is removed.
                if (provider.InstanceId == hostId && ReferenceEquals(provider.Controller, controller))
                {
                    _controllers.RemoveAt(i);
                    hadRemoved = true;
                    break;
                }
            }
            // The receiver is stopped only when no live controller remains under this host id.
            if (hadRemoved && !HasHostInstance(hostId))
            {
                // this guid isn't registered elsewhere
                UnregisterHostReceiver(hostId);
            }
            UnregisterControllerDangling();
        }
    }

    /// <summary>
    /// Removes registrations whose controller was collected and stops the receiver of each affected
    /// host id that has no live controller left; Register and Unregister call it while holding the
    /// _controllers lock.
    /// </summary>
    private static void UnregisterControllerDangling()
    {
        // Used as a set of host ids, so duplicates collapse to one key.
        Dictionary<Guid, object> dictionary = new();
        for (var i = _controllers.Count - 1; i >= 0; i--)
        {
            if (_controllers[i].Controller == null)
            {
                dictionary[_controllers[i].InstanceId] = null;
                _controllers.RemoveAt(i);
            }
        }
        foreach (Guid controllerHostId in dictionary.Keys)
        {
            if (!HasHostInstance(controllerHostId))
            {
                UnregisterHostReceiver(controllerHostId);
            }
        }
    }

    /// <summary>
    /// Counts only registrations whose controller is still alive.
    /// </summary>
    private static bool HasHostInstance(Guid hostId)
    {
        for (var i = _controllers.Count - 1; i >= 0; i--)
        {
            ControllerRegistration provider = _controllers[i];
            if (provider.Controller != null && provider.InstanceId == hostId)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Process id 1234 with host id g gives the name "1234_g"; NotifyOtherInstances adds the pipe
    /// path prefix when probing.
    /// </summary>
    private static string GetHostChannelName(Guid guid, int pid)
    {
        return string.Format(CultureInfo.InvariantCulture, "{0}_{1}", pid, guid);
    }

    /// <summary>
    /// Starts a pipe server named from this process id and the host id and hooks OnMessageReceived;
    /// any exception is swallowed, leaving that host id without a receiver.
    /// </summary>
    private static void RegisterHostReceiver(Guid guid)
    {
        int currentProcessId = Process.GetCurrentProcess().Id;
        try
        {
            PipeServerHost receiver = new(GetHostChannelName(guid, currentProcessId));

            receiver.MessageReceived += OnMessageReceived;

            // Dictionary.Add throws on a host id that is already present; that exception is
            // swallowed before Start runs.
            _delegatingReceivers.Add(guid, receiver);

            receiver.Start();
        }
        catch (Exception)
        {
        }
    }

    /// <summary>
    /// Detaches the handler before stopping so this receiver delivers no further messages to
    /// OnMessageReceived; unknown host ids are ignored.
    /// </summary>
    private static void UnregisterHostReceiver(Guid guid)
    {
        lock (_delegatingReceivers)
        {
            if (_delegatingReceivers.TryGetValue(guid, out IUpdateNotifier receiver))
            {
                receiver.MessageReceived -= OnMessageReceived;
                receiver.Stop();
                _delegatingReceivers.Remove(guid);
            }
        }
    }

    /// <summary>
    /// Table for all update controllers.
    /// </summary>
    private static List<ControllerRegistration> _controllers = new();

    /// <summary>
    /// Table of the pipe receivers per host id.
    /// </summary>
    private static Dictionary<Guid, IUpdateNotifier> _delegatingReceivers = new();

    /// <summary>
    /// Waiters for the responses of other processes.
    /// </summary>
    private static List<IpcWaiter> _delegatingInstances = new();

    /// <summary>
    /// Lock for managing the tables.
    /// </summary>
    private static object _manLock = new object();

    /// <summary>
    /// Value stating we've had the update.
    /// </summary>
    private static bool _done;
}
