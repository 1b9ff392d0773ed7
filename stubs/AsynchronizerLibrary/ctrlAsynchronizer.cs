// Stands in for AsynchronizerLibrary's ctrlAsynchronizer (004_PWHARTScan): a queue of method calls.
// Each queued call runs later on the UI thread, one at a time; OnExecutionFinished (with the call's
// result and the caller's state) and OnExecutionCompleted are raised before the next call runs, an
// exception raises OnError instead.
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

namespace AsynchronizerLibrary
{
    public class ctrlAsynchronizer : UserControl
    {
        public delegate void OnExecutionFinishedEventHandler(object oResult, object oState);
        public delegate void OnExecutionCompletedEventHandler(object oState);
        public delegate void OnErrorEventHandler(string oMsg);

        public event OnExecutionFinishedEventHandler OnExecutionFinished;
        public event OnExecutionCompletedEventHandler OnExecutionCompleted;
        public event OnErrorEventHandler OnError;

        private class Item { public Delegate Method; public object[] Params; public object State; public string Name; }

        private readonly Queue<Item> m_Queue = new Queue<Item>();
        private readonly SynchronizationContext m_Context;
        private bool m_Posted;
        private bool m_Stopped;

        public ctrlAsynchronizer()
        {
            m_Context = SynchronizationContext.Current ?? new WindowsFormsSynchronizationContext();
        }

        public string AsynchronizerName { get; set; }

        /// <summary>Queues the call; it runs on the UI thread after the calls queued before it.</summary>
        public object StartAsyncMethod(Delegate method, object[] parameters, object state, string name)
        {
            if (m_Stopped) return false;
            lock (m_Queue) m_Queue.Enqueue(new Item { Method = method, Params = parameters, State = state, Name = name });
            Post();
            return true;
        }

        /// <summary>Drops the queued calls and takes no more until ResetManager.</summary>
        public void StopManager()
        {
            m_Stopped = true;
            lock (m_Queue) m_Queue.Clear();
        }

        public void ResetManager()
        {
            lock (m_Queue) m_Queue.Clear();
            m_Stopped = false;
        }

        private void Post()
        {
            lock (m_Queue)
            {
                if (m_Posted || m_Queue.Count == 0) return;
                m_Posted = true;
            }
            m_Context.Post(delegate { RunNext(); }, null);
        }

        private void RunNext()
        {
            Item item;
            lock (m_Queue)
            {
                m_Posted = false;
                if (m_Queue.Count == 0) return;
                item = m_Queue.Dequeue();
            }
            try
            {
                object result = item.Method == null ? null : item.Method.DynamicInvoke(item.Params);
                OnExecutionFinished?.Invoke(result, item.State);
                OnExecutionCompleted?.Invoke(item.State);
            }
            catch (Exception ex)
            {
                Exception inner = ex is System.Reflection.TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
                OnError?.Invoke(item.Name + ": " + inner.Message);
            }
            Post();
        }
    }
}
