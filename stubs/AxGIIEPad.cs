// Stand-in for the pad's ActiveX control (AxGIIEPADLib): Mono hosts no ActiveX, so it is a plain
// Windows Forms control with the members that Form1 calls, working on the pad of Pad.cs.
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using Interlink.ePad.ePadCore;

namespace AxGIIEPADLib
{
	/// <summary>One pen sample: where the pen is, and whether it touches the pad.</summary>
	public class _DGIIEPadEvents_PadDataEvent
	{
		public int abs_x, abs_y, fTouch;

		public _DGIIEPadEvents_PadDataEvent(int abs_x, int abs_y, int fTouch)
		{
			this.abs_x = abs_x;
			this.abs_y = abs_y;
			this.fTouch = fTouch;
		}
	}

	public delegate void _DGIIEPadEvents_PadDataEventHandler(object sender, _DGIIEPadEvents_PadDataEvent e);

	/// <summary>
	/// Derives from Control instead of AxHost, unlike a wrapper that the Windows Forms ActiveX
	/// importer generates, so no ActiveX object is created.
	/// </summary>
	public class AxGIIEPad : Control, ISupportInitialize, IOpenPad
	{
		string provider;
		bool connected;
		SynchronizationContext context;

		public event _DGIIEPadEvents_PadDataEventHandler PadData;

		public AxGIIEPad()
		{
			Pad.Load();
		}

		/// <summary>The control keeps no state.</summary>
		public AxHost.State OcxState { get; set; }

		public void BeginInit()
		{
		}

		public void EndInit()
		{
		}

		public int GetNumProviders()
		{
			return Pad.Providers.GetLength(0);
		}

		public string GetProviderClassID(short index)
		{
			return Pad.Providers[index, 0];
		}

		public string GetProviderDescription(string classID)
		{
			for (int i = 0; i < GetNumProviders(); i++)
				if (Pad.Providers[i, 0] == classID)
					return Pad.Providers[i, 1];
			return "";
		}

		/// <summary>Opens the provider whose class ID s starts with.</summary>
		public bool OpenProvider(string s)
		{
			for (int i = 0; i < GetNumProviders(); i++)
				if (s.StartsWith(Pad.Providers[i, 0]))
				{
					provider = Pad.Providers[i, 0];
					Pad.Show("provider " + provider + " opened");
					return true;
				}
			return false;
		}

		public int GetNumDevices()
		{
			return provider == null ? 0 : Pad.Devices;
		}

		public bool OpenConnection(short index)
		{
			context = SynchronizationContext.Current as WindowsFormsSynchronizationContext;
			connected = provider != null && Pad.Open(this, index);
			return connected;
		}

		public int ConnGetDataRangeMinX()
		{
			return Pad.XMin;
		}

		public int ConnGetDataRangeMaxX()
		{
			return Pad.XMax;
		}

		public int ConnGetDataRangeMinY()
		{
			return Pad.YMin;
		}

		public int ConnGetDataRangeMaxY()
		{
			return Pad.YMax;
		}

		public double ConnGetPhysicalX()
		{
			return Pad.WidthInInch;
		}

		public double ConnGetPhysicalY()
		{
			return Pad.HeightInInch;
		}

		public int SetDebugParam(string name, string value)
		{
			Pad.Show("debug parameter " + name + " = " + value);
			return 0;
		}

		public void CloseConnection()
		{
			if (!connected)
				return;
			connected = false;
			Pad.Close(this);
		}

		public void CloseProvider()
		{
			if (provider == null)
				return;
			Pad.Show("provider " + provider + " closed");
			provider = null;
		}

		bool IOpenPad.Tap(byte id)
		{
			return false;
		}

		void IOpenPad.Pen(int x, int y, int pressure)
		{
			Pad.Show("pen " + x + " " + y + " " + pressure);
			Pad.Post(context, delegate
			{
				_DGIIEPadEvents_PadDataEventHandler handler = PadData;
				if (handler != null)
					handler(this, new _DGIIEPadEvents_PadDataEvent(x, y, pressure > 0 ? 1 : 0));
			});
		}
	}
}
