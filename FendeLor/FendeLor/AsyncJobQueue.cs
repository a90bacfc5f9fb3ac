using System.Threading;
using System;
using System.Collections.Generic;

namespace FendeLor
{
    /// <summary>
    /// Single producer multiple consumer task queue
    /// </summary>
    public class AsyncJobQueue : IDisposable
    {
        /// <summary>
        /// Represents the method that will handle events thrown by any jobs
        /// executed in the queue.
        /// </summary>
        public delegate void JobExceptionThrownEventHandler(
            object sender, JobExceptionThrownEventArgs e);

        /// <summary>
        /// Represents the method that handles debug messages from the async job
        /// queue.
        /// </summary>
        public delegate void DebugMessageEventHandler(
            object sender, DebugMessageEventArgs e);

        /// <summary>
        /// Synchronize item queue
        /// </summary>
        private readonly object _locker = new object();

        private bool _processing;
        private Thread _worker;
        private readonly Queue<NamedAsyncJob> _itemQueue = new Queue<NamedAsyncJob>(16);

        /// <summary>
        /// Creates a new job queue that will process asynchronous operations submitted
        /// <see cref="AsyncJob"/>s in the background.
        /// </summary>
        public AsyncJobQueue()
        {
            // A background thread does not keep the process alive if the queue is never disposed.
            _worker = new Thread(Consume) { IsBackground = true };
            lock (_locker)
                _processing = true;
            _worker.Start();
        }

        /// <summary>
        /// Checks if a worker thread is currently processing an <see cref="AsyncJob"/>.
        /// </summary>
        public bool IsProcessing
        {
            get
            {
                lock (_locker)
                {
                    return _processing;
                }
            }
        }

        /// <summary>
        /// Checks if there are any <see cref="AsyncJob">asynchronous projects</see> 
        /// that are waiting to be processed.
        /// </summary>
        public bool HasPendingJobs
        {
            get
            {
                lock (_locker)
                {
                    // This count includes a queued stop signal, so it stays true after Dispose
                    // until the worker takes the signal.
                    return _itemQueue.Count > 0;
                }
            }
        }

        /// <summary>
        /// Occurs when unhandled exceptions are thrown from <see cref="AsyncJob"/>s
        /// that were submitted to the queue for processing.
        /// </summary>
        public event JobExceptionThrownEventHandler JobExceptionThrown;

        private void RaiseJobExceptionThrown(Exception ex)
        {
            var handler = JobExceptionThrown;
            if (handler != null)
                handler(this, new JobExceptionThrownEventArgs(ex));
        }

        /// <summary>
        /// Occurs when a debug message is raised by the queue. These messages are purely
        /// informational and this event should not be used to catch exceptions.
        /// </summary>
        public event DebugMessageEventHandler DebugMessage;

        private void RaiseDebugMessage(string message)
        {
            // Exceptions from debug handlers are swallowed so tracing cannot stop the worker or an
            // enqueue.
            try
            {
                var handler = DebugMessage;
                if (handler != null)
                    handler(this, new DebugMessageEventArgs(message));
            }
            catch
            {
                /* do not propagate debug-only events */
            }
        }

        /// <summary>
        /// Represents the action that represents an asyncrounous job
        /// to be executed by the queue.
        /// </summary>
        public delegate void AsyncJob();

        private class NamedAsyncJob
        {
            public string Name { get; private set; }
            public AsyncJob Action { get; private set; }

            public NamedAsyncJob(AsyncJob action, string name)
            {
                Action = action;
                // A null name becomes empty so the debug messages always have a string to
                // concatenate.
                Name = name ?? string.Empty;
            }

            public NamedAsyncJob(AsyncJob action)
                : this(action, null)
            {
            }
        }

        /// <summary>
        /// Enqueues an <see cref="AsyncJob"/> to be processed in the background 
        /// worker thread of 
        /// </summary>
        /// <param name="action">The asycnronous <see cref="AsyncJob">job</see> to be processed by the queue.</param>
        public void EnqueueItem(AsyncJob action)
        {
            // Null actions are dropped because null is reserved for the stop signal.
            if (action != null)
                InternalEnqueueItem(new NamedAsyncJob(action));
        }

        /// <summary>
        /// Enqueues an <see cref="AsyncJob"/> to be processed in the background 
        /// worker thread of 
        /// </summary>
        /// <param name="action">The asycnronous <see cref="AsyncJob">job</see> to be processed by the queue.</param>
        /// <param name="name">The optional name of the <paramref name="action" /> that can help with debugging.</param>
        public void EnqueueItem(AsyncJob action, string name)
        {
            if (action != null)
                InternalEnqueueItem(new NamedAsyncJob(action, name));
        }

        private void Shutdown(bool waitForWorker)
        {
            // Signal the consumer to exit.
            InternalEnqueueItem(null);
            if (waitForWorker)
                _worker.Join();
        }

        private void InternalEnqueueItem(NamedAsyncJob item)
        {
            lock (_locker)
            {
                // The debug handler runs while _locker is held, so it runs inside the queue lock.
                if (item != null)
                    RaiseDebugMessage("Enqueue item: " + item.Name);
                _itemQueue.Enqueue(item); // We must pulse because we're 
                // A single pulse is enough because there is only one consumer thread.
                Monitor.Pulse(_locker); // changing a blocking condition.
            }
        }

        private void Consume()
        {
            while (true)                        // Keep consuming until
            {
                NamedAsyncJob item;

                lock (_locker)                // told otherwise.
                {
                    // This is set on every pass, including while the worker is idle. IsProcessing
                    // therefore reads true from construction until the stop signal is taken, not
                    // only while a job runs.
                    _processing = true;
                    // Loop on the count, not the wakeup: the 10-second timeout and any pulse both
                    // return here, and only a non-empty queue lets the worker go on to dequeue.
                    while (_itemQueue.Count == 0)
                        Monitor.Wait(_locker, System.TimeSpan.FromSeconds(10));
                    // Wait for next item
                    item = _itemQueue.Dequeue();
                }

                // A null item is the stop signal. Items are taken in FIFO order, so jobs queued
                // before it still run, and anything queued after it is never run.
                if (item == null)
                {
                    lock (_locker) _processing = false;
                    return; // This signals our exit.
                }

                RaiseDebugMessage("Item start action: " + item.Name);
                // Catching here keeps one failing job from ending the worker, so later jobs still
                // run.
                try
                {
                    item.Action();                // Execute item.
                }
                catch (Exception ex)
                {
                    RaiseJobExceptionThrown(ex);
                }
                RaiseDebugMessage("Item action ended: " + item.Name);
            }
        }

        public void Dispose()
        {
            Dispose(true);

        }
        /// <summary>
        /// This class destructor signals the worker thread to stop.
        /// </summary>
        ~AsyncJobQueue()
        {
            Dispose(false);
        }

        /// <summary>
        /// Performs all necessary cleanup of disposing the object.
        /// </summary>
        /// <param name="managedRessources"><c>true</c>, if managed ressources should be disposed; otherwise <c>false</c>.</param>
        private void Dispose(bool managedRessources)
        {
            // This does not wait for the worker, so jobs already queued keep running after Dispose
            // returns.
            Shutdown(false);
        }
    }

}
