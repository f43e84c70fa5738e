using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace MPos.ConnectionLayer
{
    /// <summary>
    /// This class provides methods to post action to execute on another thread 
    /// </summary>
    public class Handler
    {
        /// <summary>
        /// Actions run one at a time, in the order they were enqueued.
        /// </summary>
        private Queue<Runnable> runnableQueue = new Queue<Runnable>();
        private Object postLock = new Object();//lock access to enqueue when dequeue execution
        private Logger logger = new Logger("ConnectionLayer:Handler");
        private bool handlerTaskStarted;
        private CancellationTokenSource cts = new CancellationTokenSource();

        public Handler()
        {
            logger.trace("start handler task");
            this.startHandlerTask();
        }

        public void dispose()
        {
            logger.trace("stop handler task");
            this.stopHandlerTask();
        }

        /// <summary>
        /// Returns at once. Each post enqueues on a separate task, so two posts made close together
        /// may be enqueued in either order.
        /// </summary>
        public async void post(Runnable runnable)
        {
            await Task.Factory.StartNew((() =>
            {
                enqueue(runnable);
            }));
        }

        public object getLock()
        {
            logger.trace("get lock object");
            return this.postLock;
        }
        /// <summary>
        /// Each pulse is sent while holding postLock. While the handler loop is running actions it
        /// holds that lock, so the pulse waits until the handler is back in Monitor.Wait.
        /// </summary>
        private void enqueue(Runnable runnable)
        {
            // The same lock as the dequeue side, so the queue is never touched by both at once.
            lock (postLock)
            {
                logger.trace("enqueue runnable");
                runnableQueue.Enqueue(runnable);
                logger.trace("notify enqueue runnable");
                Monitor.Pulse(postLock);
            }
        }

        /// <summary>
        /// Handler loop: it waits for a pulse, then empties the queue. Actions run while postLock
        /// is held, so an action that blocks stops all later notifications.
        /// </summary>
        private async void startHandlerTask()
        {
            await Task.Factory.StartNew((() =>
            {
                handlerTaskStarted = true;
                while (handlerTaskStarted == true)
                {
                    lock (postLock)
                    {
                        logger.trace("wait dequeue runnable");
                        // An item enqueued while the loop was not waiting has its pulse already
                        // spent: it is run without waiting for another one.
                        if (runnableQueue.Count == 0)
                            Monitor.Wait(postLock);//Monitor.Wait release the lock and pending until receive a notifify
                        while (runnableQueue.Count > 0)
                        {
                            logger.trace("dequeue runnable");
                            Runnable runnable = runnableQueue.Dequeue();
                            if (runnable != null)
                            {
                                logger.trace("run runnable");
                                // A failing action is logged; the loop goes on with the next one.
                                try
                                {
                                    runnable.run();
                                }
                                catch (Exception e)
                                {
                                    logger.error("runnable failed: " + e.Message);
                                }
                            }
                        }
                    }
                }
            }));
        }

        /// <summary>
        /// The loop checks this flag only after a wake-up, so the handler task ends after the next
        /// post at the earliest.
        /// </summary>
        private void stopHandlerTask()
        {
            handlerTaskStarted = false;
        }


    }
}
