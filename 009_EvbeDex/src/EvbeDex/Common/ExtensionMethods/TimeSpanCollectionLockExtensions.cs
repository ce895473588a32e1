using System.Collections.Generic;
using System.Threading;

namespace System
{
	/// <summary>
	/// Time spans from whole numbers: Thread.Sleep(5.Seconds())
	/// </summary>
	public static class TimeSpanNumberExtensions
	{
		public static TimeSpan Seconds(this int value) { return TimeSpan.FromSeconds(value); }
		public static TimeSpan Minutes(this int value) { return TimeSpan.FromMinutes(value); }
		public static TimeSpan Hours(this int value) { return TimeSpan.FromHours(value); }
		public static TimeSpan Days(this int value) { return TimeSpan.FromDays(value); }
	}

	public static class CollectionExtensions
	{
		/// <summary>
		/// The value for the key, or the type's default when the key is missing
		/// </summary>
		public static TValue GetValueOrDefault<TKey, TValue>(this Dictionary<TKey, TValue> dictionary, TKey key)
		{
			TValue value;
			return dictionary.TryGetValue(key, out value) ? value : default(TValue);
		}

		public static List<T> Clone<T>(this List<T> list)
		{
			return list == null ? null : new List<T>(list);
		}
	}

	public static class ReaderWriterLockSlimExtensions
	{
		/// <summary>
		/// Holds the write lock until the result is disposed
		/// </summary>
		public static IDisposable WriteLock(this ReaderWriterLockSlim locker)
		{
			locker.EnterWriteLock();
			return new Releaser(locker.ExitWriteLock);
		}

		public static IDisposable ReadLock(this ReaderWriterLockSlim locker)
		{
			locker.EnterReadLock();
			return new Releaser(locker.ExitReadLock);
		}

		private sealed class Releaser : IDisposable
		{
			private Action release;

			public Releaser(Action release) { this.release = release; }

			public void Dispose()
			{
				Action r = Interlocked.Exchange(ref release, null);
				if (r != null) r();
			}
		}
	}
}
