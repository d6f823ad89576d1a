using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace ePad_VisionDemo
{
	/// <summary>
	/// The Windows event calls that ePadVisDemo makes, with their Windows meaning, built on .NET
	/// wait handles since there is no Windows API here. A handle is a GCHandle of an EventWaitHandle.
	/// </summary>
	public class Win32
	{
		public const uint INFINITE = 0xFFFFFFFF;

		/// <summary>An auto-reset event unless manualReset; the attributes and name are not used.</summary>
		public static IntPtr CreateEvent(IntPtr eventAttributes, bool manualReset, bool initialState, string name)
		{
			EventResetMode mode = manualReset ? EventResetMode.ManualReset : EventResetMode.AutoReset;
			return GCHandle.ToIntPtr(GCHandle.Alloc(new EventWaitHandle(initialState, mode)));
		}

		public static bool SetEvent(IntPtr hEvent)
		{
			return Event(hEvent).Set();
		}

		public static bool ResetEvent(IntPtr hEvent)
		{
			return Event(hEvent).Reset();
		}

		/// <summary>
		/// Waits for any one of the first count handles (waitAll false and INFINITE are what the
		/// demo asks for) in short slices: returns the index of the handle that was signalled, or
		/// count when the caller should pump window messages before it waits again.
		/// </summary>
		public static int MsgWaitForMultipleObjects(int count, IntPtr[] handles, bool waitAll, uint milliseconds, int wakeMask)
		{
			WaitHandle[] events = new WaitHandle[count];
			for (int i = 0; i < count; i++)
				events[i] = Event(handles[i]);
			int index = WaitHandle.WaitAny(events, 20);
			return index == WaitHandle.WaitTimeout ? count : index;
		}

		static EventWaitHandle Event(IntPtr hEvent)
		{
			return (EventWaitHandle)GCHandle.FromIntPtr(hEvent).Target;
		}
	}
}
