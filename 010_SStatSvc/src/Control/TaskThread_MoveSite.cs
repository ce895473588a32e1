/*
 * Moves a site's log directory to another server while holding the site's directory lock. MovePath
 * walks the tree depth-first, subfolders before files. It sends each file to the destination IP
 * and deletes the local copy once the send returns. If the walk completes without an abort, the
 * move status is set to OK and the local directory is removed. Any error, including the pause
 * exception, leaves the move status at "moving" with an "ERROR:" message. An abort leaves both the
 * partly moved tree and the local directory in place.
 */
using System;
using System.Threading;
using System.IO;
using EvbeDex.Common;
using SStatSvc.Communication;
using SStatSvc.Config;
using SStatSvc.Utility;

namespace SStatSvc.Control
{
    public class TaskThread_MoveSite : TaskThread
    {
        public TaskThread_MoveSite(SiteSettings CurrentAssignmentIn)
        {
            TaskType = TaskTypes.Move_Site;
            SiteID = CurrentAssignmentIn.SiteID;
            CurrentAssignment = CurrentAssignmentIn;
            ThreadName = "Move_" + CurrentAssignmentIn.SiteID;
            Log.Trace("MOVING: TASK SCHEDULED: " + CurrentAssignment.DomainName + " to " + CurrentAssignment.MoveServerID);
        }

        protected override void DoWork()
        {
            bool boolLocked = false;
            try
            {
                // If the lock is not obtained within TIMETOWAITFORLOCKS, the task ends without any
                // status change and without RaiseDone.
                if (!Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath), TIMETOWAITFORLOCKS))
                    return;
                boolLocked = true;
                TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "MOVE_STARTING";
                TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
                try
                {
                    if (ServerSettings.Settings.GatherPaused == -1)
                        throw new Exception("Statistics actions have been paused through an automatic or administrative action.  Please refer to the logs files.");

                    Log.Trace("MOVING: " + CurrentAssignment.DomainName + " to " + CurrentAssignment.MoveServerID);
                    // The destination is MoveSmarterLogPath/WebLogs/<SiteID>. Subfolder paths
                    // below that are built up by the recursion in MovePath.
                    MovePath(CurrentAssignment.FullSmarterLogPath, Path.Combine(CurrentAssignment.MoveSmarterLogPath, "WebLogs" + Path.DirectorySeparatorChar + CurrentAssignment.SiteID), CurrentAssignment.MoveDestIP);
                    if (!ShouldAbort)
                    {
                        Log.Trace("MOVING: " + CurrentAssignment.DomainName + " DONE");
                        // Tell the others something changed...
                        ServiceWorker.SetMoveStatus(CurrentAssignment.SiteID, "", "OK");
                        // Attempt to erase the site's directory
                        try
                        {
                            // Removes whatever remains locally, including emptied subfolders. A
                            // failure here is ignored because the move itself already counts as
                            // done.
                            Directory.Delete(CurrentAssignment.FullSmarterLogPath, true);
                        }
                        catch (Exception) { }
                    }
                }
                catch (Exception exc)
                {
                    if ((exc.ToString().IndexOf("been paused through an automatic") == -1))
                    {
                        Log.Trace(exc);
                    }
                    // The status is reported for every error. Only the pause message is kept out
                    // of the trace log.
                    ServiceWorker.SetMoveStatus(CurrentAssignment.SiteID, "moving", "ERROR: " + exc.ToString());
                }
                finally
                {
                    RaiseDone();
                }
                // Reached whether or not the move failed, because the catch above handles every
                // exception.
                TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "";
                TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = "";
            }
            finally
            {
                if (boolLocked) Monitor.Exit(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath));
            }
        }

        /// <summary>
        /// Recurses into subfolders first, then sends this folder's files. Each local file is
        /// deleted only after SendFileTo returns. If a send throws, that file stays put and the
        /// exception propagates to DoWork's catch.
        /// </summary>
        protected void MovePath(string source, string dest, string destServerIP)
        {
            TaskManager.CurrentOperation[CurrentAssignment.SiteID] = "MOVE_MOVINGFILE";
            TaskManager.CurrentOperationData[CurrentAssignment.SiteID] = source;
            Log.Trace("Moving site " + CurrentAssignment.SiteID + " from [" + source + "] to [" + dest + "] on " + destServerIP);
            if (!Directory.Exists(source)) 
                return;
            DirectoryInfo s_dir = new DirectoryInfo(source);
            CopyFile objCopier = new CopyFile();
            if (s_dir.Exists)
            {
                foreach (DirectoryInfo s_sub in s_dir.GetDirectories("*"))
                {
                    // An abort returns at once from this level. Callers higher up also check
                    // ShouldAbort before sending their own files.
                    if (ShouldAbort)
                        return;
                    MovePath(s_sub.FullName, Path.Combine(dest, s_sub.Name), destServerIP);
                }
                foreach (FileInfo s_file in s_dir.GetFiles("*"))
                {
                    if (ShouldAbort)
                        break;
                    objCopier.SendFileTo(destServerIP, Path.Combine(source, s_file.Name), Path.Combine(dest, s_file.Name));
                    File.Delete(Path.Combine(source, s_file.Name));
                }
            }
        }
    }
}
