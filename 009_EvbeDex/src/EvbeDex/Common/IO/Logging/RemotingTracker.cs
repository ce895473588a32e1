using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;

namespace EvbeDex.Common.IO.Logging
{
	/// <summary>
	/// Times a remote call for the length of a using block and writes the name and duration to
	/// the trace listeners when disposed. Without a name the calling method's name is used.
	/// </summary>
	public sealed class RemotingTracker : IDisposable
	{
		private readonly string name;
		private readonly Stopwatch watch = Stopwatch.StartNew();
		private bool disposed;

		public RemotingTracker()
		{
			MethodBase caller = new StackFrame(1, false).GetMethod();
			name = caller == null ? "" : caller.DeclaringType + "." + caller.Name;
		}

		public RemotingTracker(string name)
		{
			this.name = name;
		}

		public RemotingTracker(string name, string sourceFile, int sourceLine)
		{
			this.name = string.Format(CultureInfo.InvariantCulture, "{0} ({1}:{2})", name, Path.GetFileName(sourceFile.Replace('\\', '/')), sourceLine);
		}

		public void Dispose()
		{
			if (disposed) return;
			disposed = true;
			watch.Stop();
			Trace.WriteLine(string.Format(CultureInfo.InvariantCulture, "Remoting call {0}: {1} ms", name, watch.ElapsedMilliseconds), "RemotingTracker");
		}
	}
}
