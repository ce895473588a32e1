using System;
using System.IO;

namespace SStatSvc.LogFiles
{
	/// <summary>
	/// Reads and writes common-format log lines one record at a time, counting good and bad records
	/// and the character position reached.
	/// </summary>
	public class CLFLogFile : SStatSvc.LogFiles.LogFile
	{
		private long CurrentPosition=0;
		private Stream fs=null;
		private StreamReader sr=null;
		private StreamWriter sw=null;

		public long Position{
			get{
				return this.CurrentPosition;
			}
		}


		public CLFLogFile(SStatSvc.Config.SiteSettings detailsIn):base(detailsIn,""){
		}

		public void Open(string path, FileAccess access){
			Close();
			LineOffset=0;
			ThisPath=path;
			BadRecordCount=0;
			GoodRecordCount=0;
			CurrentPosition=0;
			if(access==FileAccess.Read)
				fs=SStatSvc.Utility.FileHelper.SafeOpenFile(path,FileMode.Open,access);
			else
				fs=SStatSvc.Utility.FileHelper.SafeOpenFile(path,FileMode.Create,access);
			if((access&FileAccess.Read)>0){
				sr=new LogLineReader(fs);
			}
			if((access&FileAccess.Write)>0){
				sw=new StreamWriter(fs);
			}
		}
		public override void Close(){
			// The writer goes first: its buffered lines are flushed before the shared stream closes.
			if(sw!=null){
				sw.Close();
				sw=null;
			}
			if(sr!=null){
				sr.Close();
				sr=null;
			}
			if(fs!=null){
				fs.Close();
				fs=null;
			}
		}

		public override LogFileEntry Read(){
			LogFileEntry ReturnEntry=null;
			if(sr==null){
				return null;
			}

			// Lines that fail to split or parse are skipped, so one call may consume many lines
			// and only returns null at end of file.
			do{
				string line=sr.ReadLine();
				if(line==null){
					return null;
				}

				// swap \0 with space
				line=line.Replace('\0',' ');

				//string is empty - read the next one to see if we have a multiline.
				while(line.Trim().Length==0){
					string newline=sr.ReadLine();
					if(newline==null){
						//we've hit the end of the file, exiting
						return null;
					}
					// swap \0 with space
					newline=newline.Replace('\0',' ');
	
					line+="\r\n"+newline;
				}

				// The byte offset after the line, which Seek takes when a file is resumed.
				this.CurrentPosition=sr.BaseStream.Position;
				this.LineOffset++;

				string [] parts=CleanAndSplitLine(line);
				if(parts!=null && parts.Length>0){
					ReturnEntry=this.ImportLine(parts,line);
				}
			}while(ReturnEntry==null);
			
			return ReturnEntry;
		}
		private SStatSvc.LogFiles.LogFileEntry ImportLine(string [] parts,string line){
			SStatSvc.LogFiles.LogFileEntry ReturnEntry=null;
			
			try{
				// Lines with fewer than five parts count as bad records; empty lines are not
				// counted at all.
				if(parts.Length>=5){
					ReturnEntry=ParseLogLine(parts);

					if(ReturnEntry.ClientIP.Length>0){
						SStatSvc.LogFiles.Smarter.Lookups.Lookup_ClientIP.GetIPAddress(ReturnEntry.ClientIP);
					}

					if(ReturnEntry.ServerIP.Length>0){
						SStatSvc.LogFiles.Smarter.Lookups.Lookup_ClientIP.GetIPAddress(ReturnEntry.ServerIP);
					}

					this.GoodRecordCount++;
				}else{
					if(line.Length!=0)this.BadRecordCount++;
				}
			}catch(Exception e){
				e.ToString();
				this.BadRecordCount++;
				ReturnEntry=null;
			}
			
			return ReturnEntry;
		}
		public void Seek(long pos){
			if(sr==null) return;
			if(sr.BaseStream==null) return;
			// The reader keeps no text of its own, so reading goes on at pos; the caller reads
			// and drops one line after seeking.
			this.sr.BaseStream.Seek(pos,SeekOrigin.Begin);
			this.CurrentPosition=pos;
		}

		public override void Write(LogFileEntry entry) {
			System.Text.StringBuilder sb=new System.Text.StringBuilder();

			// The zone format "zz00" writes only whole hours, so half-hour zones are not written
			// out exactly.
			sb.AppendFormat("{0} - {1} [{2:d/MMM/yyyy:HH:mm:ss zz00}] \"{3} {4}{5}{6} {7}\" {8} {9}{10}",
				Clean(entry.ClientIP),
				Clean(entry.UserName),
				DateTime.SpecifyKind(entry.LogTime, DateTimeKind.Utc).ToLocalTime(),
				ProtocolMethodToString(entry.Method),
				entry.URIStem,
				(entry.URIQuery.Length>0?"?":""),
				CleanQuery(entry.URIQuery),
				ProtocolVersionToString(entry.ProtocolVersion),
				Clean(entry.ProtocolStatus.ToString()),
				Clean((entry.BytesReceived+entry.BytesSent).ToString()),
				CombinedFields(entry)
			);
			

			sw.WriteLine(sb.ToString());
			this.LineOffset++;
			this.CurrentPosition+=sb.ToString().Length+2;

			return;
		}

		/// <summary>
		/// What follows the common fields of a line: nothing here; the combined format's referrer and agent.
		/// </summary>
		protected virtual string CombinedFields(LogFileEntry entry){
			return "";
		}

		/// <summary>
		/// Splits on spaces and tabs, keeping text inside double quotes or square brackets as one
		/// part, so the request and timestamp each stay whole.
		/// </summary>
		private static string [] CleanAndSplitLine(string line){
	
			System.Collections.ArrayList result=new System.Collections.ArrayList(9);
			System.Text.StringBuilder currentWord=new System.Text.StringBuilder(256);
			bool hasword=false;
			char currentMarker=' ';

			foreach(char c in line){
				switch(c){
					case '"':
						// A quote only ends a part opened by a quote; a quote inside an unquoted
						// word is dropped.
						if(hasword && currentMarker=='"'){
							result.Add(currentWord.ToString());
							currentWord.Length=0;
							hasword=false;
							currentMarker=' ';
						}else if(!hasword){
							currentMarker='"';
							hasword=true;
							currentWord.Length=0;
						}
						break;
					case '[':
						if(!hasword){
							currentMarker='[';
						}else{
							currentWord.Append(c);
						}
						break;
					case ']':
						if(hasword){
							if(currentMarker=='['){
								result.Add(currentWord.ToString());
								currentWord.Length=0;
								hasword=false;
							}else{
								currentWord.Append(c);
							}
						}
						break;
					case '\t':
					case ' ':
						if(!hasword){
							currentMarker=' ';
						}else{
							if(currentMarker==' '){
								result.Add(currentWord.ToString());
								currentWord.Length=0;
								hasword=false;
							}else{
								currentWord.Append(c);
							}
						}
						break;
					default:
						currentWord.Append(c);
						hasword=true;
						break;
				}
			}
			if(hasword){ 
				result.Add(currentWord.ToString());
				currentWord.Length=0;
				hasword=false;
			}

			return (string [])result.ToArray(typeof(string));
			
		}

		private static string [] CleanAndSplitLineold(string line){
			System.Collections.ArrayList result=new System.Collections.ArrayList(11);
			//Clean this up a bit by removing extra beginning and ending
			//whitespace
			line=line.Trim();
			if(line.Length==0){
				return null;
			}
			//replace any tab characters found
			line=line.Replace('\t',' ');
			//replace any double spaces
			string oldline=null;
			while(true){
				oldline=line.Replace("  "," ");
				if(oldline.Length==line.Length) break;
				line=oldline;
			}

			//split the line into parts
			string [] parts=line.Split(new char [] {'"','[',']',' '});
			//clean the parts by removing the leading and trailing whitespace
			int pcount=0;
			foreach(string word in parts){
				string cleanWord=word.Trim();
				if(cleanWord.Length>0){
					if(pcount==4){
						//combine this part with the request URI, replacing the whitespace
						result[3]=result[3]+" "+cleanWord;
					}else{
						result.Add(cleanWord);
					}
					pcount++;
				}
			}
			//convert the arraylist into a string[] - if the array doesn't have all 
			//the right parts, the parse doesn't destroy this one record, but only skips
			//it.

			return (string [])result.ToArray(typeof(string));
		}

		private static SStatSvc.LogFiles.LogFileEntry ParseLogLine(string [] parts){
			LogFileEntry entry=new SStatSvc.LogFiles.LogFileEntry();
			int partCounter=0;
			foreach(string part in parts){
				string cleanPart=part.Trim();
				//skip any empty fields
				if(cleanPart.Length<=1 && cleanPart=="-"){
					partCounter++;
					continue;
				}
				switch(partCounter){
					case 0: //client ip
						entry.ClientIP=cleanPart;

						break;
					case 2: //username
						entry.UserName=cleanPart;
						break;
					case 3:
					{
						//stamp looks like: 27/Apr/2005:13:50:42 0700
						//or like: 27/Apr/2005:13:50:42 0612
						//HOWEVER, as of 6/27/2007 the minus (-) zone seems to alsoo be supported on
						//  apache (other systems prepend sign to the zone of 0vvv)
						string [] pieces=cleanPart.Split(new char [] {':'},2);
						string [] finalPieces=pieces[1].Split(new char [] {' '});
						entry.LogTime=DateTime.Parse(pieces[0]+" "+finalPieces[0]);
						if(finalPieces.Length>1){
							if(finalPieces[1].Trim().Length==5){
								// A five-character zone such as -0700 splits into a signed hour
								// part and a minute part; the logged local time is moved back by
								// the offset, so 13:50:42 -0700 becomes 20:50:42.
								int hours=int.Parse(finalPieces[1].Trim().Substring(0,3));
								int minutes=int.Parse(finalPieces[1].Trim().Substring(3));
								// The minute part carries no sign of its own, so it takes the sign
								// of the hour part; -0130 gives -1 hour and -30 minutes.
								if(hours < 0) minutes*=-1;
								entry.LogTime=entry.LogTime.AddMinutes(-1*(hours*60+minutes));
							}else{
								// Other zone lengths have all zeros stripped; only a two-character
								// result such as "+7" from "+0700" is applied, as whole hours.
								finalPieces[1]=finalPieces[1].Replace("0","");
								if(finalPieces[1].Trim()=="+" || finalPieces[1].Trim().Length==0){
									finalPieces[1]="0";
								}
								if(finalPieces[1].Trim().Length==2){
									int timeoffset=int.Parse(finalPieces[1]);
									entry.LogTime=entry.LogTime.AddHours(-1*timeoffset);
								}
							}
						}
						break;
					}
					case 4:
						//method and URI
						string [] request=cleanPart.Split(new char [] {' '});
						if(request.Length>=2){
							entry.Method=StringToProtocolMethod(request[0]);
							//split off the ? part
							string [] URIParts=request[1].Split(new char [] {'?'},2);
							entry.URIStem=URIParts[0];
							if(URIParts.Length>1){
								entry.URIQuery=URIParts[1];
							}
						}
						if(request.Length>=3){
							entry.ProtocolVersion=StringToProtocolVersion(request[2]);
						}

						break;
					case 5:
						entry.ProtocolStatus=SimpleParseInt16(cleanPart);
						break;
					case 6:
						entry.BytesSent=SimpleParseInt32(cleanPart);
						break;
					case 7: //combined format: referrer and user agent
						entry.Referrer=cleanPart;
						break;
					case 8:
						entry.UserAgent=cleanPart;
						break;
					default:
						break;
				}
				
				partCounter++;
			}				
			return entry;
		}
		
	}
}
