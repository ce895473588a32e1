/*
 * Presents a RemoteFileSender as a forward-only read stream. Each Read serves bytes from the last
 * fetched chunk, and asks the sender for the next chunk at the current position only when that
 * chunk is used up. Seeking, writing and setting the length throw, and Position only reports how
 * far reading has got.
 */
using System;
using System.IO;
using RalveLia.Config.FileManagement;

namespace RalveLia.Config.Remoting {
	/// <summary>
	/// Reads a remote file from start to end, fetching chunkSize bytes per remoting call.
	/// </summary>
	public class RemoteStream : Stream {
		private readonly RemoteFileSender sender;
		private readonly long totalSize;
		private readonly int chunkSize;
		private byte[] chunk=new byte[0];
		private int chunkPos;
		private long position;

		public RemoteStream(RemoteFileSender sender, long totalSize, int chunkSize) {
			this.sender=sender;
			this.totalSize=totalSize;
			this.chunkSize=chunkSize;
		}

		public override int Read(byte[] buffer, int offset, int count) {
			// A Read never spans two chunks, so it can return fewer than count bytes and callers
			// must loop. With chunkSize 4096 and count 1000, reads return 1000 four times, then
			// 96, then fetch from offset 4096.
			if(chunkPos>=chunk.Length) {
				// Once position reaches totalSize, the stream ends without another remoting call.
				if(position>=totalSize) {
					return 0;
				}
				chunk=sender.ReadChunk(position, chunkSize);
				chunkPos=0;
				// An empty chunk means the file ended before totalSize, and returning 0 ends the
				// stream.
				if(chunk.Length==0) {
					return 0;
				}
			}
			int n=Math.Min(count, chunk.Length-chunkPos);
			Buffer.BlockCopy(chunk, chunkPos, buffer, offset, n);
			chunkPos+=n;
			position+=n;
			return n;
		}

		public override bool CanRead { get { return true; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return false; } }
		public override long Length { get { return totalSize; } }

		public override long Position {
			get { return position; }
			set { throw new NotSupportedException(); }
		}

		public override void Flush() {
		}

		public override long Seek(long offset, SeekOrigin origin) {
			throw new NotSupportedException();
		}

		public override void SetLength(long value) {
			throw new NotSupportedException();
		}

		public override void Write(byte[] buffer, int offset, int count) {
			throw new NotSupportedException();
		}
	}
}
