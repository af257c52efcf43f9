using System;
using System.Collections.Generic;
using System.Linq;
using RenviVik;
using ServiceInterchanger;
using ServiceInterchanger.Interchangers;
using ServiceInterchanger.Interchangers.Net.Complex;

namespace AMEngine
{
    public partial class Engine
    {
        /// <summary>
        /// What a lock of StartOrRefreshLock / UnLock is taken on: a record by its ID, or (Utility)
        /// a named lock on a tool of the manager.
        /// </summary>
        public enum LockTarget
        {
            Assessment,
            Appointment,
            Subject,
            Dataset,
            Archive,
            User,
            Usergroup,
            Utility
        }

        /// <summary>
        /// Takes the lock on the target for piDuration seconds, held by this engine's session; when
        /// the session holds it already, its time starts anew. A lock of another owner makes the
        /// server refuse: the exception names who holds it.
        /// </summary>
        public void StartOrRefreshLock(LockTarget peTarget, Guid poID, int piDuration, string psLockName = "")
        {
            Logging.TraceEnterMethods(this);
            ICLockChain loLockChain = GetLockChain(peTarget, poID, piDuration, psLockName);
            new CreateLocks().SendRequest(loLockChain);
            lock (moHeldLocks)
            {
                moHeldLocks.Add(loLockChain.Locks[0].LockName());
            }
            Logging.TraceLeaveMethods(this);
        }

        /// <summary>
        /// Releases the session's lock on the target. Unless pbIgnoreMissingLocks is set, a lock
        /// that is not (or no longer) there is an error.
        /// </summary>
        public void UnLock(LockTarget peTarget, Guid poID, string psLockName = "", bool pbIgnoreMissingLocks = false)
        {
            Logging.TraceEnterMethods(this);
            ICLockChain loLockChain = GetLockChain(peTarget, poID, 0, psLockName);
            lock (moHeldLocks)
            {
                moHeldLocks.Remove(loLockChain.Locks[0].LockName());
            }
            new RemoveLocks().SendRequest(loLockChain, pbIgnoreMissingLocks);
            Logging.TraceLeaveMethods(this);
        }

        private ICLockChain GetLockChain(LockTarget peTarget, Guid poID, double pdDuration, string psLockName)
        {
            ICLockChain loLockChain = new ICLockChain(moSessionID);
            double ldFactor = Interchanger.PerformanceFactor;
            ICLock loLock;
            switch (peTarget)
            {
                case LockTarget.Assessment:
                    loLock = new ICAssessmentRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.Appointment:
                    loLock = new ICAppointmentRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.Subject:
                    loLock = new ICSubjectRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.Dataset:
                    loLock = new ICDatasetRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.Archive:
                    loLock = new ICArchiveRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.User:
                    loLock = new ICUserRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                case LockTarget.Usergroup:
                    loLock = new ICUsergroupRecordLock(moSessionID, poID, ldFactor, pdDuration, CurrentWinUser);
                    break;
                default:
                    loLock = new ICNamedLock(moSessionID, psLockName, ldFactor, pdDuration, CurrentWinUser);
                    break;
            }
            loLockChain.Locks.Add(loLock);
            return loLockChain;
        }

        /// <summary>
        /// Runs a job of the service under the locks its interchanger asks for (poLockChain, owned
        /// by this session): those the session does not hold already through StartOrRefreshLock are
        /// taken first and released again when the job is done or failed. The ones it holds stay
        /// as they are (the service checks them with the job).
        /// </summary>
        private void RunLocked(ICLockChain poLockChain, Action poJob)
        {
            ICLockChain loTaken = new ICLockChain(poLockChain.OwnerID);
            lock (moHeldLocks)
            {
                loTaken.Locks.AddRange(poLockChain.Locks.Where(l => !moHeldLocks.Contains(l.LockName())));
            }
            if (loTaken.Locks.Count > 0)
            {
                new CreateLocks().SendRequest(loTaken);
            }
            try
            {
                poJob();
            }
            finally
            {
                if (loTaken.Locks.Count > 0)
                {
                    new RemoveLocks().SendRequest(loTaken, true);
                }
            }
        }

        /// <summary>
        /// Seconds the locks of a job are taken for: as long as a request may last.
        /// </summary>
        private double JobLockDuration => Interchanger.RequestTimeout;
    }
}
