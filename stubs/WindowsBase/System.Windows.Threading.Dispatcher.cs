// Part of the test-only WindowsBase stand-in: a dispatcher with one thread of its own that runs the queued work one item at a
// time, as WPF's UI thread does; work on that thread awaits back to it. Invoke from another thread waits for its turn and
// passes a failure back to the caller; a failure of work queued with BeginInvoke is unhandled, as in WPF, and ends the process.
using System.Collections.Concurrent;
using System.Runtime.ExceptionServices;
using System.Threading;
using System.Threading.Tasks;

namespace System.Windows.Threading
{
    public enum DispatcherPriority { Normal = 9 }

    public sealed class DispatcherOperation
    {
        internal DispatcherOperation(Task task) { Task = task; }
        public Task Task { get; }
    }

    public sealed class Dispatcher
    {
        [ThreadStatic] static Dispatcher current;
        readonly BlockingCollection<Action> queue = new BlockingCollection<Action>();
        Thread thread;

        Dispatcher() { }
        public static Dispatcher CurrentDispatcher => current ?? (current = new Dispatcher());

        // The thread starts with the first use, so a thread that only makes dispatcher objects starts none.
        public Thread Thread
        {
            get
            {
                lock (queue)
                    if (thread == null)
                    {
                        thread = new Thread(Run) { IsBackground = true, Name = "Dispatcher" };
                        thread.Start();
                    }
                return thread;
            }
        }

        public bool CheckAccess() => Thread == Thread.CurrentThread;

        void Run()
        {
            current = this;
            SynchronizationContext.SetSynchronizationContext(new DispatcherSynchronizationContext(this));
            foreach (var work in queue.GetConsumingEnumerable()) work();
        }

        Task<object> Queue(Func<object> work, bool handled)
        {
            var done = new TaskCompletionSource<object>(TaskCreationOptions.RunContinuationsAsynchronously);
            if (!CheckAccess() || !handled)
                queue.Add(() =>
                {
                    try { done.SetResult(work()); }
                    catch (Exception e) when (handled) { done.SetException(e); }
                    catch (Exception e)
                    {
                        Console.Error.WriteLine($"Unhandled exception in work queued on the dispatcher: {e}");
                        throw;
                    }
                });
            else
                try { done.SetResult(work()); } catch (Exception e) { done.SetException(e); }
            return done.Task;
        }

        static object Call(Delegate method, object[] args)
        {
            try { return method.DynamicInvoke(args); }
            catch (Reflection.TargetInvocationException e) { ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
        }

        // GetResult rethrows the work's own exception.
        static T Wait<T>(Task<object> task) => (T)task.GetAwaiter().GetResult();

        public void Invoke(Action callback) => Wait<object>(Queue(() => { callback(); return null; }, true));
        public TResult Invoke<TResult>(Func<TResult> callback) => Wait<TResult>(Queue(() => callback(), true));
        public object Invoke(Delegate method, params object[] args) => Wait<object>(Queue(() => Call(method, args), true));
        public DispatcherOperation BeginInvoke(Delegate method, params object[] args) =>
            new DispatcherOperation(Queue(() => Call(method, args), false));
        public DispatcherOperation BeginInvoke(DispatcherPriority priority, Delegate method) => BeginInvoke(method);
    }

    sealed class DispatcherSynchronizationContext : SynchronizationContext
    {
        readonly Dispatcher dispatcher;
        public DispatcherSynchronizationContext(Dispatcher dispatcher) { this.dispatcher = dispatcher; }
        public override void Post(SendOrPostCallback d, object state) => dispatcher.BeginInvoke(d, state);
        public override void Send(SendOrPostCallback d, object state) => dispatcher.Invoke(d, state);
        public override SynchronizationContext CreateCopy() => this;
    }

    public abstract class DispatcherObject
    {
        protected DispatcherObject() { Dispatcher = Dispatcher.CurrentDispatcher; }
        public Dispatcher Dispatcher { get; }
        public bool CheckAccess() => Dispatcher.CheckAccess();
    }

    // Ticks are queued on the dispatcher of the thread that made the timer, as WPF's are.
    public class DispatcherTimer
    {
        Timer timer;
        TimeSpan interval;
        public DispatcherTimer() { Dispatcher = Dispatcher.CurrentDispatcher; }
        public Dispatcher Dispatcher { get; }
        public event EventHandler Tick;
        public bool IsEnabled => timer != null;
        public TimeSpan Interval
        {
            get => interval;
            set { interval = value; timer?.Change(value, value); }
        }
        public void Start()
        {
            if (timer == null) timer = new Timer(_ => Dispatcher.BeginInvoke(new Action(() => Tick?.Invoke(this, EventArgs.Empty))), null, interval, interval);
        }
        public void Stop() { timer?.Dispose(); timer = null; }
    }
}
