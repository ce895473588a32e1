using System;
using System.Threading;

namespace EvbeDex.Common.ExtensionMethods
{
	/// <summary>
	/// Locks for the length of a using block.
	/// </summary>
	public static class RWLSExtension
	{
		/// <summary>
		/// Takes an exclusive lock on the object; disposing the result releases it.
		/// </summary>
		public static IDisposable FullLock(this object locker)
		{
			return new LockHolder(locker);
		}

		private sealed class LockHolder : IDisposable
		{
			private object locker;

			public LockHolder(object locker)
			{
				Monitor.Enter(locker);
				this.locker = locker;
			}

			public void Dispose()
			{
				object l = Interlocked.Exchange(ref locker, null);
				if (l != null) Monitor.Exit(l);
			}
		}
	}
}
