/*
 * Plays a fixed array of frames. FrameSet picks frames by a wrapping index, and Carousel runs a
 * thread-pool timer for an owner control that advances the index under a lock and raises
 * FrameChanged with the new frame. When the timer fires off the owner's thread, the event goes to
 * that thread through BeginInvoke. Setting CurrentFrames resets the index to 0 and replaces the
 * timer, and Dispose stops it for good.
 */
using System;
using System.Threading;

// One image (or icon, or spinner position) or a series of frames shown one after the other every Interval ms.
internal sealed class FrameSet<T>
{
    private readonly T[] frames;

    public FrameSet(T frame) : this(new T[] { frame }, 0)
    {
    }

    public FrameSet(T[] frames, int interval)
    {
        this.frames = frames ?? throw new ArgumentNullException(nameof(frames));
        Interval = interval;
    }

    public int Count => frames.Length;

    public int Interval { get; }

    /// <summary>
    /// The index wraps, so any count of ticks maps to a frame: with 3 frames, index 4 gives frame
    /// 1. An empty array yields default(T) instead of throwing.
    /// </summary>
    public T GetFrame(int index) => frames.Length == 0 ? default(T) : frames[index % frames.Length];
}

internal sealed class FrameChangedArgs<T> : EventArgs
{
    public FrameChangedArgs(T frame)
    {
        Frame = frame;
    }

    public T Frame { get; }
}

// Plays a FrameSet for its owner: a timer moves to the next frame and raises FrameChanged on the owner's thread.
internal sealed class Carousel<T> : IDisposable
{
    private readonly IControlInvoker owner;
    private readonly object sync = new object();
    private Timer timer;
    private FrameSet<T> frames;
    private int index;
    private bool disposed;

    public Carousel(IControlInvoker owner)
    {
        this.owner = owner ?? throw new ArgumentNullException(nameof(owner));
    }

    public event EventHandler<FrameChangedArgs<T>> FrameChanged;

    public FrameSet<T> CurrentFrames
    {
        get => frames;
        set
        {
            // The lock keeps the frame swap, the index reset and the timer swap together, so a
            // tick running at the same time sees either the old set or the new one, never a mix.
            lock (sync) {
                if (ReferenceEquals(frames, value))
                    return;
                frames = value;
                index = 0;
                timer?.Dispose();
                timer = null;
                // A timer runs only for two or more frames and a positive interval. A single
                // frame, such as one built by the one-frame constructor with interval 0, stays
                // still, and nothing restarts after Dispose.
                if (!disposed && value != null && value.Count > 1 && value.Interval > 0)
                    timer = new Timer(OnTick, null, value.Interval, value.Interval);
            }
        }
    }

    public T CurrentFrame
    {
        get
        {
            lock (sync)
                return frames == null ? default(T) : frames.GetFrame(index);
        }
    }

    /// <summary>
    /// A tick can still arrive after its timer was swapped or disposed, which is why disposed and a
    /// null set are checked under the lock. The event is raised outside the lock, so handlers never
    /// run while sync is held.
    /// </summary>
    private void OnTick(object state)
    {
        T frame;
        lock (sync) {
            if (disposed || frames == null)
                return;
            index = (index + 1) % frames.Count;
            frame = frames.GetFrame(index);
        }
        if (owner.HasBeenDisposed)
            return;
        var args = new FrameChangedArgs<T>(frame);
        if (owner.InvokeRequired) {
            // A hidden owner, or one that cannot invoke, gets no event for this tick, although the
            // index has already moved on. The catch covers the owner's handle going away between
            // the check and BeginInvoke.
            if (owner.CanInvoke && owner.Visible)
                try {
                    owner.BeginInvoke(new Action(() => FrameChanged?.Invoke(this, args)));
                } catch (InvalidOperationException) {
                }
        } else {
            FrameChanged?.Invoke(this, args);
        }
    }

    public void Dispose()
    {
        lock (sync) {
            disposed = true;
            timer?.Dispose();
            timer = null;
        }
    }
}
