// Stand-in for the pad's driver library, its core part (namespace Interlink.ePad.ePadCore): the
// types and members that the two programs call, working on the pad of Pad.cs.
using System;
using System.Threading;
using System.Windows.Forms;

namespace Interlink.ePad.ePadCore
{
	public delegate void SignatureDataDelegate(int xAxis, int yAxis, int pressure, int timeStamp);

	/// <summary>A driver error code.</summary>
	public enum HERROR : uint
	{
	}

	public class ePadException : Exception
	{
		public ePadException(HERROR error) : base("pad error 0x" + ((uint)error).ToString("X8"))
		{
		}

		internal ePadException(string message) : base(message)
		{
		}
	}

	/// <summary>The pads attached, and the connection to one of them.</summary>
	public class ePadCore : IDisposable
	{
		internal SynchronizationContext context;
		internal bool opened;
		internal int openedAt;

		public ePadCore()
		{
			Pad.Load();
		}

		public int DeviceCount
		{
			get { return Pad.Devices; }
		}

		public void Open(int index)
		{
			context = SynchronizationContext.Current as WindowsFormsSynchronizationContext;
			openedAt = Environment.TickCount;
			opened = Pad.Open(this as IOpenPad, index);
			if (!opened)
				throw new ePadException("ePad open failed at index " + index);
		}

		public void Close()
		{
			if (!opened)
				return;
			opened = false;
			Pad.Close(this as IOpenPad);
		}

		public void Dispose()
		{
			Close();
		}

		/// <summary>Throws as the driver does when the pad is not open.</summary>
		internal void Check()
		{
			if (!opened)
				throw new ePadException("the pad is not open");
		}
	}
}
