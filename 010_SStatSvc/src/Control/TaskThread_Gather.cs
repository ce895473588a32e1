/*
 * Imports one site's raw web-server logs into its per-day Smarter data files, resuming each log
 * where the previous pass stopped. DoWork runs when the task queue starts this thread. If the FTP
 * thread is busy with the same site, it puts itself back in the queue; otherwise it takes the
 * directory lock for the site's Smarter log path, builds the source reader Log and the writer
 * Log2, and walks the matching log files in name order. ProcessFile reads one file record by
 * record into Log2 and updates that file's SiteHistoryEntry. DoWork saves that entry after each
 * file and uses it to decide which files to re-read or delete. Progress, errors and memory use are
 * published through TaskManager's static per-site tables and through LastErrorLog.
 */
using System;

namespace SStatSvc.Control
{
	public class TaskThread_Gather : SStatSvc.Control.TaskThread
	{
		/// <summary>
		/// Good and skipped record totals summed over every file of one DoWork run; only the
		/// closing timing line in DoWork reads them.
		/// </summary>
		private long LinesProcessed=0;
		private long LinesSkipped=0;
		/// <summary>
		/// Per-site record of each log file's resume point, timestamp and counts, plus the site's
		/// first and last entry times; loaded in DoWork and saved after each file.
		/// </summary>
		private SStatSvc.Config.SiteHistory History;
		/// <summary>
		/// Source log reader, picked by LogFileFormat in DoWork; ProcessFile casts it back to the
		/// same concrete type, so both methods' switches must list the same formats.
		/// </summary>
		private SStatSvc.LogFiles.LogFile Log=null;
		
		/// <summary>
		/// Writer for the per-day Smarter output files; created and disposed once per DoWork run,
		/// and opened and closed per day inside ProcessFile.
		/// </summary>
		private SStatSvc.LogFiles.Smarter.SmarterLogFile Log2=null;

		/// <summary>
		/// Handle to this process for working-set readings; if fetching it fails here,
		/// RecordMemoryUsage tries again.
		/// </summary>
		private System.Diagnostics.Process thisProcessPointer=null;

		public TaskThread_Gather(SStatSvc.Config.SiteSettings CurrentAssignmentIn){
			TaskType=TaskTypes.Gather_And_Calculate;
			CurrentAssignment=CurrentAssignmentIn;
			this.SiteID=CurrentAssignment.SiteID;
			this.History=new SStatSvc.Config.SiteHistory(CurrentAssignment.SiteID,CurrentAssignment.FullSmarterLogPath,false);
			
			this.ThreadName="Gather_For_"+CurrentAssignmentIn.SiteID;
			try{
				thisProcessPointer=System.Diagnostics.Process.GetCurrentProcess();
			}catch(Exception){
			}
		}
		protected override void DoWork(){
			bool shouldExit=false;
			// While FTP is working on this site the task re-queues itself instead of waiting, so
			// no worker thread is held; ImmediateRefreshFlag is set before re-queuing.
			if(FtpDownloadThread.CurrentSiteID==CurrentAssignment.SiteID){
				SStatSvc.Utility.Log.Trace(CurrentAssignment.DomainName+" - Waiting to gather until FTP finished",10);
				FtpDownloadThread.ImmediateRefreshFlag=true;
				ServiceWorker.tasks.AddTask(this);
				return;
			}
			SStatSvc.Utility.Log.Trace(CurrentAssignment.DomainName+" - Starting import",10);
			try{
				//wait for drectory lock -- import, nothing else is allowed to be working on this directory
				if(!System.Threading.Monitor.TryEnter(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath),TIMETOWAITFORLOCKS))return;
				// Set only after TryEnter succeeds, so the outer finally releases the lock only
				// when this thread holds it; if TryEnter times out, the method returns with
				// nothing started.
				shouldExit=true;

				TaskManager.CurrentOperation[CurrentAssignment.SiteID]="GATHER_START";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID]="";

				// The finally below sets Status back to InQueue whatever the outcome.
				CurrentAssignment.Status=SStatSvc.Config.StatusType.Analyzing;

				//RUN THE ROUTINE

				SStatSvc.Utility.Timing tmr = new SStatSvc.Utility.Timing();
				tmr.StartTiming();

				try{

				SStatSvc.LogFiles.Smarter.Lookups.LookupSupport Lookups = new SStatSvc.LogFiles.Smarter.Lookups.LookupSupport(CurrentAssignment);

				// Any format name not listed falls to the W3C reader; ProcessFile repeats this
				// switch for Open, Seek and Position.
				switch(CurrentAssignment.LogFileFormat.ToLower()){
					case "clf": case "apacheclf": case "iplanetclf":
						Log=new SStatSvc.LogFiles.CLFLogFile(CurrentAssignment);
						break;
					case "iis":
						Log=new SStatSvc.LogFiles.IISLogFile(CurrentAssignment);
						break;
					case "ncsa": case "apachencsaex":
						Log=new SStatSvc.LogFiles.NCSALogFile(CurrentAssignment);
						break;
					default:
						Log=new SStatSvc.LogFiles.W3CLogFile(CurrentAssignment);
						break;
				}
				Log2=new SStatSvc.LogFiles.Smarter.SmarterLogFile(CurrentAssignment,Lookups,this.CurrentAssignment.FullSmarterLogPath);

				if(!this.ShouldAbort){
					TaskManager.CurrentOperation[CurrentAssignment.SiteID]="GATHER_SYNC";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID]="";
					// Keys are file names compared without case, so files are taken in sorted name
					// order; each value is the last write time that the history entry is compared
					// against.
					System.Collections.SortedList shouldProccess= System.Collections.Specialized.CollectionsUtil.CreateCaseInsensitiveSortedList();
					System.IO.DirectoryInfo di=new System.IO.DirectoryInfo(CurrentAssignment.LogFilePath);
					foreach(System.IO.FileInfo fi in di.GetFiles(CurrentAssignment.LogFileWildcard)){
						shouldProccess.Add(fi.Name,fi.LastWriteTime);
					}
					this.History.Load();
					
					// The catch blocks below match this message with IndexOf: they record it in
					// LastErrorLog but skip the trace.
					if(SStatSvc.Config.ServerSettings.Settings.GatherPaused==-1){
						throw new Exception("Statistics gathering has been paused through an automatic or administrative action.  Please refer to the logs files.");
					}
					bool aborted=false;
					foreach(string name in shouldProccess.Keys){
						if(this.ShouldAbort){
							aborted=true;
							break;
						}



						SStatSvc.Config.SiteHistoryEntry historyEntry=GetHistoryEntry(name);
						DateTime lastLogStamp=(DateTime)shouldProccess[name];
						// A file is re-read when its write time differs from the saved one, or
						// when it was last written today or yesterday, so growing files are
						// reopened every pass. For example, a file written two days ago with an
						// unchanged stamp goes to the else branch and is only checked for
						// deletion.
						if(historyEntry.LastTimeStamp!=lastLogStamp || (lastLogStamp.Date==DateTime.Now.Date || lastLogStamp.Date==DateTime.Now.Subtract(new TimeSpan(1,0,0,0)).Date)){
							//check for modified logs - 
							//reparse changed log
							TaskManager.CurrentOperation[CurrentAssignment.SiteID]="GATHER_PROCESSINGFILE";
							TaskManager.CurrentOperationData[CurrentAssignment.SiteID]=name;
							ProcessFile(name,ref historyEntry,lastLogStamp);
							this.History.Entries[name]=historyEntry;
							// Saved after every file, so a failure later in the loop keeps the
							// progress already made.
							this.History.Save();

							if(CurrentAssignment.LogMaxDays>0){
								// Deletion needs both an age beyond LogMaxDays and a saved stamp
								// equal to the file's stamp; ProcessFile sets that stamp only when
								// it reads to the end without abort, so a partly read file is
								// kept.
								if(DateTime.Now.Subtract(lastLogStamp).TotalDays>CurrentAssignment.LogMaxDays && (historyEntry.LastTimeStamp==lastLogStamp)){
									//this file was parsed without any issues and is out of date - time to delete it
									try{
										System.IO.File.Delete(System.IO.Path.Combine(CurrentAssignment.LogFilePath,name));
									}catch(Exception e){
										e.ToString();
									}
								}
								
							}
						}else{
							//check for old logs
							if(CurrentAssignment.LogMaxDays>0){
								if(DateTime.Now.Subtract(lastLogStamp).TotalDays>CurrentAssignment.LogMaxDays && (historyEntry.LastTimeStamp==lastLogStamp)){
									//this file was parsed without any issues and is out of date - time to delete it
									try{
										System.IO.File.Delete(System.IO.Path.Combine(CurrentAssignment.LogFilePath,name));
									}catch(Exception e){
										e.ToString();
									}
								}
								
							}
						}
					}

					//now we do some maintenance on the database.
					//check the smarter log folder for "XXXX-XX" folders
					//delete all folders except the oldest and the most recent if the count 
					//of these exceeds the siteid.SmarterLogMaxMonths
					if(!aborted && this.CurrentAssignment.SmarterLogMaxMonths>0){
						// The pattern matches names of four characters, a dash and two characters;
						// sorting by name puts the oldest month first for year-month names.
						string [] dirs=System.IO.Directory.GetDirectories(this.CurrentAssignment.FullSmarterLogPath,"????-??");
						System.Array.Sort(dirs);
						// Deletes from the front and keeps the newest SmarterLogMaxMonths + 1
						// folders: with 10 folders and a limit of 6, the loop runs for i = 0..2
						// and leaves 7; with 7 or fewer folders nothing is deleted.
						for(int i=0;i<(dirs.Length-CurrentAssignment.SmarterLogMaxMonths-1);i++){
							try{
								System.IO.Directory.Delete(dirs[i],true);
							}catch(Exception){}
						}
					}
				}

				// Reached only when no exception was thrown; it clears the site's last import
				// error.
				SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"");

				}catch(System.Threading.ThreadAbortException te){
					SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,te.Message);
					if(te.ToString().IndexOf("been paused through an automatic")==-1)SStatSvc.Utility.Log.Trace(te);
				}catch(ICSharpCode.SharpZipLib.Zip.ZipException ze){
					// we can't process this -- data corruption

					SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"A data file has been corrupted in this site's statistics.  As a precaution, the site will not process any more files until a backup can be restored.");
					SStatSvc.Utility.Log.Trace(ze);
					String ErrorMessage="ERROR: A data file has been corrupted in site "+CurrentAssignment.SiteID+".  As a precaution, the site will not process any more files until a backup can be restored.\r\n\r\n";

					// Pausing the site is how this path stops further imports; the e-mail is sent
					// only when ErrorEmail is non-empty.
					CurrentAssignment.Status=SStatSvc.Config.StatusType.Paused;
					CurrentAssignment.CurrentAction="paused";

					if(SStatSvc.Config.ServerSettings.Settings.ErrorEmail.Length>0){
						SStatSvc.Config.ServerSettings.Settings.SendErrorEmail("Server "+SStatSvc.Utility.Constants.MachineName+" has a corrupted site - details in this message",ErrorMessage+ze.ToString(),"Corrupted"+CurrentAssignment.SiteID);
					}
					if(ze.ToString().IndexOf("been paused through an automatic")==-1)SStatSvc.Utility.Log.Trace(ze);
					

				}catch(System.IO.DirectoryNotFoundException de){
					// Only a missing folder whose message names the site's FTP directory, with FTP
					// enabled, is treated as a download still in progress and re-queued; any other
					// missing folder is recorded as an error.
					if(de.Message.ToUpper().IndexOf(CurrentAssignment.GetFtpDirectory().ToUpper())>=0 && CurrentAssignment.FtpSettings.Enabled){
						SStatSvc.Control.FtpDownloadThread.ImmediateRefreshFlag=true;
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"Waiting to import until FTP finishes the download");
						SStatSvc.Control.ServiceWorker.tasks.AddTask(this);
					} else {
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,de.Message);
					}
				}catch(Exception ue){
					SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,ue.Message);
					if(ue.ToString().IndexOf("been paused through an automatic")==-1)SStatSvc.Utility.Log.Trace(ue);
				}finally{

					TaskManager.CurrentOperation[CurrentAssignment.SiteID]="GATHER_CLOSING";
					TaskManager.CurrentOperationData[CurrentAssignment.SiteID]="";

					// Runs on every exit from the import, including abort and errors; the readers
					// are disposed and the site goes back to InQueue.
					if(Log!=null)Log.Dispose();
					if(Log2!=null)Log2.Dispose();
					CurrentAssignment.Status=SStatSvc.Config.StatusType.InQueue;
					Log=null;
					Log2=null;

					tmr.StopTiming();
					if(LinesProcessed>0){
						// Records per minute is whole records per second times 60: 12,000 records
						// in 30,000 ms gives 400 per second and 24,000 per minute. The seconds
						// value is rounded to three places, then shown with no decimals by N0.
						string logFilesp=String.Format("{0} - Time = {3:N0}s  Read = {1}  Skipped = {2}  Records per minute = {4}",
							CurrentAssignment.DomainName,
							LinesProcessed,
							LinesSkipped,
							Math.Round(tmr.TotalSeconds,3),
							((int)((LinesProcessed+LinesSkipped)*1000d/tmr.TotalMilliseconds))*60);
						SStatSvc.Utility.Log.Trace(logFilesp,10);
					}else{
						// Reached when no good record was read in the run, even if lines were
						// skipped.
						string logFilesp=String.Format("{0} - Time = {1:N3}s  No new records",CurrentAssignment.DomainName,(tmr.TotalMilliseconds/1000d));
						SStatSvc.Utility.Log.Trace(logFilesp);
					}
					this.RecordMemoryUsage();
					// Two collect-and-wait rounds let the second round collect objects whose
					// finalizers ran in the first.
					GC.Collect();
					GC.WaitForPendingFinalizers();
					GC.Collect();
					GC.WaitForPendingFinalizers();
					// RaiseDone sits in this finally, so it fires after every import that got past
					// the lock, whether it succeeded or not.
					RaiseDone();
				}
				
				TaskManager.CurrentOperation[CurrentAssignment.SiteID]="";
				TaskManager.CurrentOperationData[CurrentAssignment.SiteID]="";


			}catch(Exception ex){
				SStatSvc.Utility.Log.Trace(ex);
			}finally{
				if(shouldExit)System.Threading.Monitor.Exit(ServiceWorker.GetDirectoryLocker(CurrentAssignment.FullSmarterLogPath));
			}
		}
		/// <summary>
		/// Returns the saved entry for the file, or a new one holding only the file name; a new
		/// entry joins History only when DoWork stores it after ProcessFile.
		/// </summary>
		private SStatSvc.Config.SiteHistoryEntry GetHistoryEntry(string filename){
			if(this.History.Entries.ContainsKey(filename)){
				return (SStatSvc.Config.SiteHistoryEntry)History.Entries[filename];
			}
			SStatSvc.Config.SiteHistoryEntry newEntry=new SStatSvc.Config.SiteHistoryEntry();
			newEntry.FileName=filename;
			return newEntry;
		}
		/// <summary>
		/// Swaps the two referenced values.
		/// </summary>
		private void Flip<T>(ref T t1,ref T t2){
			T tt=t1;
			t1=t2;
			t2=tt;
		}
		/// <summary>
		/// Reads one log file from its saved position to the end, or until abort, writing each
		/// record to Log2 and updating historyEntry in place; DoWork then saves that entry.
		/// Exceptions are handled here, apart from ZipException.
		/// </summary>
		private void ProcessFile(string filename,ref SStatSvc.Config.SiteHistoryEntry historyEntry,System.DateTime fileStamp){
			try{
				// Stream position captured before each read; it becomes the LastFilePosition of
				// the record returned by that read.
				long lastPosition=-1;

				int rowsProcessedFlag=0;
				
				SStatSvc.LogFiles.LogFileEntry e=null;
				// Date of the Smarter file Log2 has open; MinValue means none is open, so the
				// first record normally opens one.
				DateTime currentLogFileDate=DateTime.MinValue;
			
			
				try{

					// Progress shows the totals from earlier passes until the first refresh in the
					// loop adds this pass's counts.
					TaskManager.CurrentRowsParsed[this.CurrentAssignment.SiteID]=historyEntry.LinesParsed.ToString();
					TaskManager.CurrentRowsSkipped[this.CurrentAssignment.SiteID]=historyEntry.LinesSkipped.ToString();
					TaskManager.CurrentFile[this.CurrentAssignment.SiteID]=filename;
					
					// Open is called on the concrete type; the cast follows the same switch that
					// built Log in DoWork.
					switch(CurrentAssignment.LogFileFormat.ToLower()){
						case "clf": case "apacheclf": case "iplanetclf":
							((SStatSvc.LogFiles.CLFLogFile)Log).Open(System.IO.Path.Combine(CurrentAssignment.LogFilePath,filename),System.IO.FileAccess.Read);
							break;
						case "iis":
							((SStatSvc.LogFiles.IISLogFile)Log).Open(System.IO.Path.Combine(CurrentAssignment.LogFilePath,filename),System.IO.FileAccess.Read);
							break;
						case "ncsa": case "apachencsaex":
							((SStatSvc.LogFiles.NCSALogFile)Log).Open(System.IO.Path.Combine(CurrentAssignment.LogFilePath,filename),System.IO.FileAccess.Read);
							break;
						default:
							((SStatSvc.LogFiles.W3CLogFile)Log).Open(System.IO.Path.Combine(CurrentAssignment.LogFilePath,filename),System.IO.FileAccess.Read);
							break;
						}

					// Resuming: the saved position was taken before the last stored record was
					// read, so after Seek the next Read re-reads that record and drops it. W3C
					// files also get their saved field directive back, since their header lines
					// are not read again.
					if(historyEntry.LastFilePosition>-1){
						switch(CurrentAssignment.LogFileFormat.ToLower()){
							case "clf": case "apacheclf": case "iplanetclf":
								((SStatSvc.LogFiles.CLFLogFile)Log).Seek(historyEntry.LastFilePosition);
								break;
							case "iis":
								((SStatSvc.LogFiles.IISLogFile)Log).Seek(historyEntry.LastFilePosition);
								break;
							case "ncsa": case "apachencsaex":
								((SStatSvc.LogFiles.NCSALogFile)Log).Seek(historyEntry.LastFilePosition);
								break;
							default:
								((SStatSvc.LogFiles.W3CLogFile)Log).Seek(historyEntry.LastFilePosition);
								((SStatSvc.LogFiles.W3CLogFile)Log).ParseFullDirectiveLine(historyEntry.LastFieldDefinition);
								break;
						}

						//skip the last-processed line as we are processing it
						Log.Read();
					}

					if(!this.ShouldAbort){
						Log.GoodRecordCount=0;
						Log.BadRecordCount=0;
						// LineOffset continues from the saved line count, so numbering runs on
						// across passes; it is stored back after the loop.
						Log.LineOffset=historyEntry.LinesProcessed;

						do{
							switch(CurrentAssignment.LogFileFormat.ToLower()){
								case "clf": case "apacheclf": case "iplanetclf":
									lastPosition=((SStatSvc.LogFiles.CLFLogFile)Log).Position;
									break;
								case "iis":
									lastPosition=((SStatSvc.LogFiles.IISLogFile)Log).Position;
									break;
								case "ncsa": case "apachencsaex":
									lastPosition=((SStatSvc.LogFiles.NCSALogFile)Log).Position;
									break;
								default:
									lastPosition=((SStatSvc.LogFiles.W3CLogFile)Log).Position;
									break;
								}

							// A null entry ends the loop; the counters below still step once for
							// that last call.
							e=Log.Read();
							if(e!=null){

								e.Filter(CurrentAssignment);

								//file position from the MAIN INPUT FILEHANDLE
								historyEntry.LastFilePosition=lastPosition;
								// The site's first and last entries, kept in SiteConfig.xml's <Site> element.
								if(this.History.FirstEntry==DateTime.MinValue || e.LogTime<this.History.FirstEntry)this.History.FirstEntry=e.LogTime;
								if(e.LogTime>this.History.LastEntry)this.History.LastEntry=e.LogTime;
							
								// Log2 writes one file per day: a record on the open day is
								// written directly; otherwise a new file is opened for the
								// record's date.
								if(currentLogFileDate.Date==e.LogTime.Date){
									this.Log2.Write(e);
								}else{
									// A record stamped less than 60 seconds before midnight of the
									// open day is moved to that midnight and stays in the open
									// file. For example, 23:59:30 becomes 00:00:00 of the next
									// day, while 23:58:00 makes Log2 switch files.
									if(currentLogFileDate.Date>e.LogTime){
										if(currentLogFileDate.Date.Subtract(e.LogTime).TotalSeconds<60){
											e.LogTime=currentLogFileDate.Date;
										}
									}
									if(currentLogFileDate.Date==e.LogTime.Date){
										Log2.Write(e);
									}else{
									
										Log2.Close();
										Log2.Open(e.LogTime,System.IO.FileAccess.ReadWrite);
										currentLogFileDate=e.LogTime;
										Log2.Write(e);
									}
								}
							}

							rowsProcessedFlag++;
							
							//REFRESH LABEL SO THAT IT DOESN'T APPEAR FROZEN -- only require every 100 records, because this
							//process can cause some slow-down
							if(rowsProcessedFlag%100==0){
								TaskManager.CurrentRowsParsed[this.CurrentAssignment.SiteID]=(historyEntry.LinesParsed+Log.GoodRecordCount).ToString();
								TaskManager.CurrentRowsSkipped[this.CurrentAssignment.SiteID]=(historyEntry.LinesSkipped+Log.BadRecordCount).ToString();
								
							}


							// Every 25,000 loop steps, a forced double collection runs.
							if(rowsProcessedFlag%25000==0){
								GC.Collect();
								GC.WaitForPendingFinalizers();
								GC.Collect();
								GC.WaitForPendingFinalizers();
							}

							// A zero WorkerRowsBeforeSleep turns throttling off and keeps the
							// modulo from dividing by zero; otherwise the thread sleeps
							// WorkerSleepTime at every multiple of that count, for example after
							// steps 5,000, 10,000 and so on.
							if(SStatSvc.Config.ServerSettings.Settings.WorkerRowsBeforeSleep!=0 &&
								rowsProcessedFlag%SStatSvc.Config.ServerSettings.Settings.WorkerRowsBeforeSleep==0){
								System.Threading.Thread.Sleep(SStatSvc.Config.ServerSettings.Settings.WorkerSleepTime);
							}
						}while(e!=null && !this.ShouldAbort);
						// Only a read to the end marks the file done; after an abort the stamp
						// stays old, so DoWork neither deletes the file nor skips it on the next
						// pass.
						if(!this.ShouldAbort){
							//if here, the file was fully parsed and inserted into the database -- so we can record
							//that this file has been fully imported and whether the insert worked or not.
							historyEntry.LastTimeStamp=fileStamp;
						}
			
						switch(CurrentAssignment.LogFileFormat.ToLower()){
							case "clf": case "apacheclf": case "iplanetclf":
							case "iis":
							case "ncsa": case "apachencsaex":
								break;
							default:
								// W3C keeps the last field directive so that a later Seek can
								// parse columns without the header.
								historyEntry.LastFieldDefinition=((SStatSvc.LogFiles.W3CLogFile)Log).LastFieldDefinition;
								break;
						}

						// LineOffset is an absolute line count, so it replaces the saved value,
						// while the good and bad counters cover only this pass and are added.
						historyEntry.LinesProcessed=Log.LineOffset;
						historyEntry.LinesParsed+=Log.GoodRecordCount;
						historyEntry.LinesSkipped+=Log.BadRecordCount;
						this.LinesProcessed+=Log.GoodRecordCount;
						this.LinesSkipped+=Log.BadRecordCount;
						
						this.RecordMemoryUsage();
					}

					SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"");
				}catch(ICSharpCode.SharpZipLib.Zip.ZipException ze){
					// we can't process this -- data corruption
					SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"A data file has been corrupted in this site's statistics.  As a precaution, the site will not process any more files until a backup can be restored.");
					// Rethrown after recording, so DoWork's own ZipException handler pauses the
					// site and sends the e-mail.
					throw ze;
				}catch(System.IO.DirectoryNotFoundException de){
					// Unlike DoWork's check, any missing folder counts as an unfinished FTP
					// download when FTP is enabled, and the task is re-queued.
					if(CurrentAssignment.FtpSettings.Enabled){
						SStatSvc.Control.FtpDownloadThread.ImmediateRefreshFlag=true;
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"Waiting to import until FTP finishes the download");
						SStatSvc.Control.ServiceWorker.tasks.AddTask(this);
					} else {
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,de.Message);
						SStatSvc.Utility.Log.Trace(de);
					}
				}catch(System.IO.IOException ie){
					// A file-in-use failure is neither traced nor recorded; the stamp stays old,
					// so the file is tried again on a later pass.
					if(ie.Message.IndexOf("The process cannot access the file")==-1)
						SStatSvc.Utility.Log.Trace(ie);
				}catch(Exception op){
					//this directory is not found when the FTP download is not finished yet, this is an error
					//that we can wait out, so we will just reinsert this into the task thread queue after waiting
					//till the ftp is finished
					if(op.Message.IndexOf("System.IO.DirectoryNotFoundException")>=0 && CurrentAssignment.FtpSettings.Enabled){
						SStatSvc.Control.FtpDownloadThread.ImmediateRefreshFlag=true;
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,"Waiting to import until FTP finishes the download");
						SStatSvc.Control.ServiceWorker.tasks.AddTask(this);
					}else{
						SStatSvc.Config.LastErrorLog.SetError(CurrentAssignment.SiteID,SStatSvc.Config.LastErrorLog.Categories.Import,op.Message);
						SStatSvc.Utility.Log.Trace(op);
					}
				}
			}finally{
				// Runs after every file, even when an error is rethrown: it closes the source file
				// and the open day file and clears the per-file progress entries.
				Log2.Close();
				Log.Close();
				GC.Collect();
				GC.WaitForPendingFinalizers();
				GC.Collect();
				GC.WaitForPendingFinalizers();
				CurrentAssignment.EraseTempFiles();

				TaskManager.CurrentRowsParsed[this.CurrentAssignment.SiteID]="";
				TaskManager.CurrentRowsSkipped[this.CurrentAssignment.SiteID]="";
				TaskManager.CurrentFile[this.CurrentAssignment.SiteID]="";
			}
		}
		/// <summary>
		/// Publishes the current site to TaskManager and, once SSCollect has started, tracks the
		/// process working set: current, lowest and highest, plus the site and running-query count
		/// at the highest. Any exception is swallowed, so monitoring cannot stop an import.
		/// </summary>
		private void RecordMemoryUsage(){
			try{
				TaskManager.CurrentSiteName=CurrentAssignment.DomainName;
				TaskManager.CurrentSiteID=CurrentAssignment.SiteID;
				if(SStatSvc.SSCollect.Started){
					//update the currently allocated memory value
					try{
						if(thisProcessPointer==null)thisProcessPointer=System.Diagnostics.Process.GetCurrentProcess();
					}catch(Exception){}
					if(thisProcessPointer==null)return;
					thisProcessPointer.Refresh();
					//in Bytes
					float WorkingSet=thisProcessPointer.WorkingSet64;


					// A low of 0 counts as unset, so the first reading becomes the low.
					TaskManager.MemoryUsageCurrent=WorkingSet;
					//update the lowest memory value
					if(TaskManager.MemoryUsageLow>WorkingSet || TaskManager.MemoryUsageLow==0){
						//update the lowest memory value
						TaskManager.MemoryUsageLow=WorkingSet;
					}
					//update the highest memory value
					if(TaskManager.MemoryUsageHigh<WorkingSet){
						//update the highest memory value
						TaskManager.MemoryUsageHigh=WorkingSet;
						//get the siteid and site name
						TaskManager.MemoryHighSiteID=CurrentAssignment.SiteID;
						TaskManager.MemoryHighSiteName=CurrentAssignment.DomainName;
						TaskManager.HighRunningQueries=TaskManager.RunningQueries;
					}
				}
			}catch(Exception){
			}
		}
	}
}
