// Stands for the phone's main (UI) thread: work posted to it, tasks started on it and the awaits
// that resume on it run one at a time, in order, on the thread that pumps it.
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace EVSAVIK.Phone
{
    sealed class MainLoop : TaskScheduler
    {
        readonly Queue<Task> queue = new Queue<Task>();
        readonly Action<Exception> onError;

        public MainLoop(Action<Exception> onError) { this.onError = onError; }

        public void Post(Action action) => new Task(action).Start(this);

        /// <summary>Runs everything posted until nothing is left; a failed piece of work is reported.</summary>
        public void Pump()
        {
            var old = SynchronizationContext.Current;
            SynchronizationContext.SetSynchronizationContext(new Context(this));
            try
            {
                while (true)
                {
                    Task t;
                    lock (queue) { if (queue.Count == 0) break; t = queue.Dequeue(); }
                    TryExecuteTask(t);
                    if (t.IsFaulted) onError(t.Exception.InnerException);
                }
            }
            finally { SynchronizationContext.SetSynchronizationContext(old); }
        }

        protected override void QueueTask(Task task) { lock (queue) queue.Enqueue(task); }
        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued) => false;
        protected override IEnumerable<Task> GetScheduledTasks() { lock (queue) return queue.ToArray(); }

        sealed class Context : SynchronizationContext
        {
            readonly MainLoop loop;
            public Context(MainLoop loop) { this.loop = loop; }
            public override void Post(SendOrPostCallback d, object state) => loop.Post(() => d(state));
            public override void Send(SendOrPostCallback d, object state) => d(state);
        }
    }
}
