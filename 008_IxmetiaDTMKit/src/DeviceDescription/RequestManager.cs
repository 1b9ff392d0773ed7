using System;
using System.Collections;

namespace Ixmetia.DTMKit.DeviceDescription
{
    /// <summary>
    /// Diese Klasse verwaltet Aufträge an das Device. Ein Auftrag besteht aus den Parametern, die uploadet 
    /// bzw. downloadet werden sollen, einem Auftragstyp, einer Events (falls der Auftrag mehrfach ausgeführt
    /// wird - zyklischer Upload) und einem UUID. 
    /// </summary>
    public class RequestManager
    {
        #region Constructor

        /// <summary>
        /// Constructor
        /// </summary>
        public RequestManager()
        {
        }
        #endregion

        #region Properties

        /// <summary>
        /// Anzahl der noch offenen Jobs.
        /// </summary>
        /// <value>Anzahl der noch offenen Jobs.</value>
        public int NJobs
        {
            get
            {
                // Counts only queued jobs from both queues; jobs already taken by NextJob sit in
                // the pending list and are counted by NPendingJobs instead.
                return mJobs.Count + mHighJobs.Count;
            }
        }

        /// <summary>
        /// Anzahl der Jobs mit ShowProgressBar.
        /// </summary>
        /// <value>Anzahl der noch offenen Jobs.</value>
        public int NJobsProgressBar
        {
            get
            {
                // The counter is decremented on dequeue and may drop below zero after Clear resets
                // it while jobs are still in flight, so negative values are reported as zero.
                if (mNJobsProgessBar < 0)
                {
                    return 0;
                }
                return mNJobsProgessBar;
            }
        }

        /// <summary>
        /// Anzahl der PendingJobs.
        /// </summary>
        /// <value>Anzahl der PendingJobs.</value>
        public int NPendingJobs
        {
            get
            {
                return mPendingJobs.Count;
            }
        }

        /// <summary>
        /// Anzahl der Jobs mit ShowProgressBar.
        /// </summary>
        /// <value>Anzahl der noch offenen Jobs.</value>
        public int NPendingJobsProgressBar
        {
            get
            {
                // Remove decrements this for every progress-bar job, including ones that went
                // pending before Clear reset the counter to zero, so it can go negative; callers
                // see zero instead.
                if (mNPendingJobsProgressBar < 0)
                {
                    return 0;
                }
                return mNPendingJobsProgressBar;
            }
        }
        #endregion

        #region public methods

        /// <summary>
        /// Diese Methode erzeugt einen neuen Auftrag.
        /// </summary>
        /// <param name="_isupload">Flag, ob es sich um einen Up/Download handelt.</param>
        /// <param name="highPrio">Dieser Job wird prioritär in der Reihe behandelt.</param>
        /// <param name="_xmldoc">XML-Aufbau, der das Device beschreibt.</param>
        /// <param name="_obj">Parameter, die im Upload/Download übertragen werden sollen.</param>
        /// <param name="_description">Beschreibung des Devices.</param>
        /// <returns>Auftrag, also ein Objekt vom Typ Job.</returns>
        public Job Add(bool _isupload, bool highPrio, string _xmldoc, object _obj, string _description, string requestId)
        {
            // Defaults showProgressBar to true, so every job created through this overload counts
            // toward the progress bar totals.
            return Add(_isupload, highPrio, _xmldoc, _obj, _description, true, requestId);
        }

        /// <summary>
        /// Diese Methode erzeugt einen neuen Auftrag.
        /// </summary>
        /// <param name="_isupload">Flag, ob es sich um einen Up/Download handelt.</param>
        /// <param name="highPrio">Dieser Job wird prioritär in der Reihe behandelt.</param>
        /// <param name="_xmldoc">XML-Aufbau, der das Device beschreibt.</param>
        /// <param name="_obj">Parameter, die im Upload/Download übertragen werden sollen.</param>
        /// <param name="_description">Beschreibung des Devices.</param>
        /// <param name="showProgressBar"></param>
        /// <returns>Auftrag, also ein Objekt vom Typ Job.</returns>
        public Job Add(bool _isupload, bool highPrio, string _xmldoc, object _obj,
            string _description, bool showProgressBar, string requestId)
        {
            // erzeuge neuer Auftrag
            var _job = new Job((_isupload == true ? Job.JobType.UPLOAD : Job.JobType.DOWNLOAD), _xmldoc, _obj,
                _description, showProgressBar, requestId);
            // Priority must be set before Add, because Enqueue picks the queue from HighPriority
            // at the moment of insertion.
            _job.HighPriority = highPrio;
            Add(_job);
            return _job;
        }

        /// <summary>
        /// Clears all pending Jobs.
        /// </summary>
        public void Clear()
        {
            // Resets queued and pending jobs and both counters together, so the counts match the
            // now empty collections.
            lock (this.mLock)
            {
                mJobs.Clear();
                mHighJobs.Clear();
                mPendingJobs.Clear();
                mNJobsProgessBar = 0;
                mNPendingJobsProgressBar = 0;
            }
        }

        public string NewInvokeId
        {
            get
            {
                // Returns a fresh id on every read; two reads never give the same value, so store
                // the result if it is needed again.
                return System.Guid.NewGuid().ToString();
            }
        }
        #endregion

        #region private methods (all we do to a concurrence queue)
        #region methods to enqueue and dequeue from two queues

        /// <summary>
        /// If a job is dequeued.
        /// </summary>
        /// <param name="jobQueue">the queue from dequeued the job.</param>
        /// <returns>the dequeued job.</returns>
        private Job Dequeue(Queue jobQueue)
        {
            // Callers hold mLock; the queue must not be empty, because Queue.Dequeue throws on an
            // empty queue.
            var job = jobQueue.Dequeue() as Job;
            if (job != null && job.ShowProgressBar)
            {
                mNJobsProgessBar--;
            }

            return job;
        }

        /// <summary>
        /// Adds a job to a queue.
        /// </summary>
        /// <param name="job">the job to add.</param>
        private void Enqueue(Job job)
        {
            // High priority jobs go to a separate queue that NextJob always drains first, so
            // within each priority the order stays first in, first out.
            if (job.HighPriority)
            {
                mHighJobs.Enqueue(job);
            }
            else
            {
                mJobs.Enqueue(job);
            }

            if (job.ShowProgressBar)
            {
                mNJobsProgessBar++;
            }
        }
        #endregion

        #region methods using the queues (those methods must be thread safe!)

        /// <summary>
        /// This method adds an Job to the Manager.
        /// </summary>
        /// <param name="_job">Added Job.</param>
        public void Add(Job _job)
        {
            // All access to the queues, the pending list and the counters goes through mLock,
            // because Queue and ArrayList are not synchronized on their own.
            lock (this.mLock)
            {
                Enqueue(_job);
            }
        }

        /// <summary>
        /// Diese Methode gibt einen bestimmten Eintrag aus der Queue zurück.
        /// </summary>
        /// <param name="invokeId">UUID des Auftrags.</param>
        /// <returns>Erfolgreiche Suche -> gefundener Auftrag.</returns>
        public Job Get(string invokeId)
        {
            lock (this.mLock)
            {
                // Searches only jobs already handed out by NextJob; a job that is still queued is
                // not found and null is returned.
                foreach (Job job in mPendingJobs)
                {
                    if (job.invokeId.Equals(invokeId))
                    {
                        return job;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Diese Methode removed den Auftrag.
        /// </summary>
        /// <param name="job">zu entfernender Auftrag.</param>
        public void Remove(Job job)
        {
            lock (this.mLock)
            {
                // Removing a job that is not in the list does nothing to the list, yet the
                // progress-bar counter is still decremented for it.
                mPendingJobs.Remove(job);
                if (job.ShowProgressBar)
                {
                    mNPendingJobsProgressBar--;
                }
            }
        }

        /// <summary>
        /// Diese Methode holt den nächsten Auftrag aus der Queue.
        /// </summary>
        /// <param name="onlyhighpriority"></param>
        /// <returns>Falls die Queue einen Eintrag enthält, wird dieser zurückgegeben, andernfalls NULL 
        /// (Queue leer).</returns>
        public Job NextJob(bool onlyhighpriority)
        {
            lock (this.mLock)
            {
                Job nextJob = null;
                // A high priority job is taken even when onlyhighpriority is false, so normal jobs
                // wait until the high priority queue is empty.
                if (mHighJobs.Count > 0)
                {
                    nextJob = Dequeue(mHighJobs);
                }
                else if (!onlyhighpriority)
                {
                    if (mJobs.Count > 0)
                    {
                        nextJob = Dequeue(mJobs);
                    }
                }

                if (nextJob != null)
                {
                    // The job moves from a queue to the pending list inside the same lock, so
                    // IsLastJobOfRequest never sees it in neither place.
                    mPendingJobs.Add(nextJob);
                    if (nextJob.ShowProgressBar)
                    {
                        mNPendingJobsProgressBar++;
                    }
                }
                return nextJob;
            }
        }

        /// <summary>
        /// Check, if the given job is the last job of this request.
        /// Required for progress bar handling.
        /// </summary>
        /// <param name="job">the given job.</param>
        /// <returns></returns>
        public bool IsLastJobOfRequest(Job job)
        {
            lock (this.mLock)
            {
                // look for jobs with the same id in the queue
                foreach (Job queueJob in mHighJobs)
                {
                    if (queueJob.RequestId == job.RequestId)
                    {
                        return false;
                    }
                }

                // look for jobs woith the same id in the queue
                foreach (Job queueJob in mJobs)
                {
                    if (queueJob.RequestId == job.RequestId)
                    {
                        return false;
                    }
                }

                // look for jobs with the same id in the pending jobs
                foreach (Job pendingJob in mPendingJobs)
                {
                    // The job itself is usually still pending, so it is skipped by invokeId; any
                    // other job with the same RequestId, queued or pending, means this is not the
                    // last one.
                    if (pendingJob.invokeId != job.invokeId && pendingJob.RequestId == job.RequestId)
                    {
                        return false;
                    }
                }

                return true;
            }
        }



        #endregion
        #endregion
        #region Member Variables

        /// <summary>
        /// Eine Instanz der Klasse System.Object.
        /// </summary>
        private object mLock = new object();

        // All new jobs in normal priority
        private Queue mJobs = new Queue();

        // All new jobs in high priority
        private Queue mHighJobs = new Queue();

        // Liste der Aufträge, die aus den Queues geholt wurden und gerade bearbeitet werden.
        private ArrayList mPendingJobs = new ArrayList();

        /// <summary>
        /// Raised on Enqueue and lowered on Dequeue for jobs with ShowProgressBar; read through
        /// NJobsProgressBar, which clamps negatives to zero.
        /// </summary>
        private int mNJobsProgessBar;
        private int mNPendingJobsProgressBar;
        #endregion
    }
}
