// Stand-in for the Nito.AsyncEx 4.x types that 5.x dropped (IAsyncInitialization, INotifyTaskCompletion, NotifyTaskCompletion.Create):
// a task wrapper that raises PropertyChanged for its state and Result when the task ends.
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;

namespace Nito.AsyncEx
{
    public interface IAsyncInitialization
    {
        Task Initialization { get; }
    }

    public interface INotifyTaskCompletion : INotifyPropertyChanged
    {
        Task TaskCompleted { get; }
        bool IsCompleted { get; }
        bool IsNotCompleted { get; }
        bool IsSuccessfullyCompleted { get; }
    }

    public interface INotifyTaskCompletion<TResult> : INotifyTaskCompletion
    {
        TResult Result { get; }
    }

    public static class NotifyTaskCompletion
    {
        public static INotifyTaskCompletion<TResult> Create<TResult>(Task<TResult> task) => new NotifyTaskCompletionImpl<TResult>(task);
    }

    internal sealed class NotifyTaskCompletionImpl<TResult> : INotifyTaskCompletion<TResult>
    {
        private readonly Task<TResult> _task;

        public NotifyTaskCompletionImpl(Task<TResult> task)
        {
            _task = task;
            if (task.IsCompleted) { TaskCompleted = Task.CompletedTask; return; }
            // Notifications go out on the creator's context (the UI thread when created there), else where the task ended.
            var scheduler = SynchronizationContext.Current == null ? TaskScheduler.Current : TaskScheduler.FromCurrentSynchronizationContext();
            TaskCompleted = task.ContinueWith(t => Raise(), CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, scheduler);
        }

        private void Raise()
        {
            var handler = PropertyChanged;
            if (handler == null) return;
            handler(this, new PropertyChangedEventArgs(nameof(IsCompleted)));
            handler(this, new PropertyChangedEventArgs(nameof(IsNotCompleted)));
            // A faulted or cancelled task raises only the two notices above here, whereas
            // Nito.AsyncEx also raises Status and its fault or cancel properties, which this stub
            // does not have.
            if (_task.Status != TaskStatus.RanToCompletion) return;
            handler(this, new PropertyChangedEventArgs(nameof(IsSuccessfullyCompleted)));
            handler(this, new PropertyChangedEventArgs(nameof(Result)));
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public Task TaskCompleted { get; }
        public TResult Result => _task.Status == TaskStatus.RanToCompletion ? _task.Result : default(TResult);
        public bool IsCompleted => _task.IsCompleted;
        public bool IsNotCompleted => !_task.IsCompleted;
        public bool IsSuccessfullyCompleted => _task.Status == TaskStatus.RanToCompletion;
    }
}
