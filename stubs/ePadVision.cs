// Stand-in for the pad's driver library, its part for the pad with a screen (namespace
// Interlink.ePad.ePadVision): the types and members that the two programs call, working on the pad
// of Pad.cs.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Interlink.ePad.ePadCore;

namespace Interlink.ePad.ePadVision
{
	public delegate void EventDataDelegate(byte widgetID, EventType widgetType, EventCode eventCode, byte[] data);

	/// <summary>The kind of widget that reports, numbered as WidgetType.</summary>
	public enum EventType : byte
	{
	}

	public enum EventCode : byte
	{
		EVENT_TEXT_ACCEPTED = 1,
		EVENT_WIDGET_ERROR = 2,
		EVENT_BUTTON_DELETED = 3,
		EVENT_WIDGET_NOT_FOUND = 4,
		EVENT_BUTTON_ACCEPTED = 5,
		EVENT_RADIO_ACCEPTED = 6,
	}

	public enum WidgetType : byte
	{
		Text,
		Button,
		RadioButton,
		CheckButton,
	}

	public enum WidgetEffect : byte
	{
		Solid,
		Link,
	}

	public struct LCDColor
	{
		public byte Red, Green, Blue, Alpha;
	}

	public struct LCDPixelRange
	{
		public int X, Y, Width, Height;
	}

	public struct InkRegion
	{
		public bool Enabled, Transform, ShowInkTrails;
		public int Left, Top, Width, Height, PenWidth, InkTrailsTimeout;
		public LCDColor PenColor;
	}

	public struct WidgetInfo
	{
		public byte WidgetID, GroupID, FontID;
		public WidgetType WidgetType;
		public WidgetEffect Effect;
		public string Text;
		public LCDColor BgColor, FgColor;
		public int Left, Top, Width, Height;
	}

	public struct AxisRange
	{
		public int Min, Max;
	}

	public struct SignatureRange
	{
		public AxisRange XRange, YRange;
	}

	public struct PadSize
	{
		public double SignAreaWidthInInch, SignAreaHeightInInch;
	}

	/// <summary>The pad with a screen: widgets, a signature area and a screen saver.</summary>
	public class ePadVision : Interlink.ePad.ePadCore.ePadCore, IOpenPad
	{
		public event SignatureDataDelegate SignatureDataEvent;
		public event EventDataDelegate NotificationDataEvent;

		public ePadVision()
		{
			Widgets = new Widgets(this);
			SignaturePad = new SignaturePad(this);
			ScreenSaver = new ScreenSaver(this);
		}

		public Widgets Widgets { get; private set; }
		public SignaturePad SignaturePad { get; private set; }
		public ScreenSaver ScreenSaver { get; private set; }

		public string ProviderDescription
		{
			get { return Pad.ProviderDescription; }
		}

		public SignatureRange SignatureDataRange
		{
			get
			{
				SignatureRange range;
				range.XRange.Min = Pad.XMin;
				range.XRange.Max = Pad.XMax;
				range.YRange.Min = Pad.YMin;
				range.YRange.Max = Pad.YMax;
				return range;
			}
		}

		public PadSize PadInfo
		{
			get
			{
				PadSize size;
				size.SignAreaWidthInInch = Pad.WidthInInch;
				size.SignAreaHeightInInch = Pad.HeightInInch;
				return size;
			}
		}

		internal void Notify(byte id, WidgetType type, EventCode code)
		{
			Pad.Post(context, delegate
			{
				EventDataDelegate handler = NotificationDataEvent;
				if (handler != null)
					handler(id, (EventType)type, code, new byte[0]);
			});
		}

		bool IOpenPad.Tap(byte id)
		{
			WidgetInfo widget;
			lock (Widgets.screen)
				if (!Widgets.screen.TryGetValue(id, out widget))
					return false;
			Pad.Show("tap " + id);
			bool choice = widget.WidgetType == WidgetType.RadioButton || widget.WidgetType == WidgetType.CheckButton;
			Notify(id, widget.WidgetType, choice ? EventCode.EVENT_RADIO_ACCEPTED : EventCode.EVENT_BUTTON_ACCEPTED);
			return true;
		}

		void IOpenPad.Pen(int x, int y, int pressure)
		{
			bool ink = SignaturePad.ink.Enabled && pressure > 0;
			Pad.Show("pen " + x + " " + y + " " + pressure + (ink ? " inked" : ""));
			if (ink)
				SignaturePad.inked++;
			int time = Environment.TickCount - openedAt;
			Pad.Post(context, delegate
			{
				SignatureDataDelegate handler = SignatureDataEvent;
				if (handler != null)
					handler(x, y, pressure, time);
			});
		}
	}

	/// <summary>The widgets on the pad's screen, by ID, and its PIN pad.</summary>
	public class Widgets
	{
		readonly ePadVision pad;
		internal readonly Dictionary<byte, WidgetInfo> screen = new Dictionary<byte, WidgetInfo>();

		internal Widgets(ePadVision pad)
		{
			this.pad = pad;
		}

		public void CreateWidget(WidgetInfo widget)
		{
			pad.Check();
			lock (screen)
				screen[widget.WidgetID] = widget;
			Pad.Show("widget " + widget.WidgetID + " " + widget.WidgetType + " \"" + widget.Text + "\"");
			pad.Notify(widget.WidgetID, widget.WidgetType, EventCode.EVENT_TEXT_ACCEPTED);
		}

		public void DeleteWidget(byte id)
		{
			pad.Check();
			WidgetInfo widget;
			bool found;
			lock (screen)
				found = screen.TryGetValue(id, out widget) && screen.Remove(id);
			Pad.Show("widget " + id + (found ? " deleted" : " not found"));
			pad.Notify(id, widget.WidgetType, found ? EventCode.EVENT_BUTTON_DELETED : EventCode.EVENT_WIDGET_NOT_FOUND);
		}

		public void RemoveAllWidgets()
		{
			pad.Check();
			WidgetInfo[] widgets;
			lock (screen)
			{
				widgets = screen.Values.ToArray();
				screen.Clear();
			}
			Pad.Show("all widgets removed (" + widgets.Length + ")");
			foreach (WidgetInfo widget in widgets)
				pad.Notify(widget.WidgetID, widget.WidgetType, EventCode.EVENT_BUTTON_DELETED);
		}

		/// <summary>
		/// Shows the PIN pad that the XML lays out and hands back the PIN that the user enters, or
		/// null when none is entered before the timeout.
		/// </summary>
		public void DisplayPinPad(string xml, int timeout, out string pin)
		{
			pad.Check();
			XmlDocument layout = new XmlDocument();
			try
			{
				layout.LoadXml(xml);
			}
			catch (Exception e)
			{
				throw new ePadException("PIN pad layout: " + e.Message);
			}
			XmlElement root = layout.DocumentElement;
			Pad.Show("PIN pad \"" + root.GetAttribute("prompt") + "\" keys " +
				string.Join(" ", root.ChildNodes.OfType<XmlElement>().Select(key => key.InnerText)) + ", timeout " + timeout);
			pin = Pad.TakePin();
			Pad.Show(pin == null ? "PIN pad timed out, no PIN entered" : "PIN " + pin);
		}
	}

	/// <summary>The pad's signature area: background, ink region and custom background image.</summary>
	public class SignaturePad
	{
		readonly ePadVision pad;
		internal InkRegion ink;
		internal int inked;

		internal SignaturePad(ePadVision pad)
		{
			this.pad = pad;
		}

		public LCDColor BackgroundColor
		{
			set { pad.Check(); Pad.Show("background colour " + value.Red + "," + value.Green + "," + value.Blue); }
		}

		public bool EnableBackgroundImage
		{
			set { pad.Check(); Pad.Show("background image " + (value ? "on" : "off")); }
		}

		public bool EnableCustomizedBackgroundImage
		{
			set { pad.Check(); Pad.Show("custom background image " + (value ? "on" : "off")); }
		}

		public InkRegion InkRegion
		{
			get { pad.Check(); return ink; }
			set
			{
				pad.Check();
				ink = value;
				Pad.Show(value.Enabled ? "ink on at " + value.Left + "," + value.Top + " " + value.Width + "x" + value.Height : "ink off");
			}
		}

		public Guid CustomizedBackgroundImageID
		{
			get { pad.Check(); return Pad.ImageID; }
		}

		public void SetCustomizedBackgroundImage(Guid id, LCDPixelRange range, byte[] bitmap)
		{
			pad.Check();
			Pad.ImageID = id;
			Pad.Show("custom background image " + id + " of " + bitmap.Length + " bytes at " +
				range.X + "," + range.Y + " " + range.Width + "x" + range.Height);
		}

		/// <summary>Clears the ink drawn.</summary>
		public void Refresh()
		{
			pad.Check();
			Pad.Show("ink cleared (" + inked + " samples)");
			inked = 0;
		}
	}

	public class ScreenSaver
	{
		readonly ePadVision pad;

		internal ScreenSaver(ePadVision pad)
		{
			this.pad = pad;
		}

		public void Stop()
		{
			pad.Check();
			Pad.Show("screen saver stopped");
		}
	}
}
