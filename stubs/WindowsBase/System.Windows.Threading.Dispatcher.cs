// Part of the test-only WindowsBase stand-in: a dispatcher without a message loop. Invoke runs the work at once on
// the calling thread; BeginInvoke queues it to the thread pool, so the caller does not wait.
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
        Dispatcher() { Thread = Thread.CurrentThread; }
        public static Dispatcher CurrentDispatcher => current ?? (current = new Dispatcher());
        public Thread Thread { get; }
        public bool CheckAccess() => Thread == Thread.CurrentThread;
        public void Invoke(Action callback) => callback();
        public TResult Invoke<TResult>(Func<TResult> callback) => callback();
        public object Invoke(Delegate method, params object[] args) => method.DynamicInvoke(args);
        public DispatcherOperation BeginInvoke(Delegate method, params object[] args) =>
            new DispatcherOperation(Task.Run(() => method.DynamicInvoke(args)));
        public DispatcherOperation BeginInvoke(DispatcherPriority priority, Delegate method) => BeginInvoke(method);
    }

    public abstract class DispatcherObject
    {
        protected DispatcherObject() { Dispatcher = Dispatcher.CurrentDispatcher; }
        public Dispatcher Dispatcher { get; }
        public bool CheckAccess() => Dispatcher.CheckAccess();
    }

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
            if (timer == null) timer = new Timer(_ => Tick?.Invoke(this, EventArgs.Empty), null, interval, interval);
        }
        public void Stop() { timer?.Dispose(); timer = null; }
    }
}
