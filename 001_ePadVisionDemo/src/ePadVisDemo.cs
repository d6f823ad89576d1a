/*
 * Drives an ePad-vision signing session as a series of screens built from device widgets. Start
 * opens the first device and loads a background image and a PIN pad XML layout from embedded
 * resources. It then runs the opt-in screen, an optional PIN pad, a review checklist, the
 * agreement, the compliance text, signature capture and a closing message, and finally closes the
 * device and signals m_DoneEvent. The device reports widget activity through WidgetDataHandler,
 * which appends to eventQ and signals m_hWidgetFeedback. Each screen creates its widgets one at a
 * time, waits for the device to confirm each one, then reads eventQ inside WaitForMultiEvents
 * loops that also pump window messages. Most screens empty the queue before drawing, so leftover
 * events from the previous screen are not read as answers.
 */
using System;
using System.Reflection;
using System.Collections;
using System.IO;
using System.Resources;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using Interlink.ePad.ePadCore;
using Interlink.ePad.ePadVision;
using System.Threading;

namespace ePad_VisionDemo
{
	/// <summary>
	/// Summary description for ePadVisDemo.
	/// </summary>
	public class ePadVisDemo
	{
		/// <summary>
		/// Device object for the session; it is created in the constructor, opened in Start and
		/// closed in Start's finally block.
		/// </summary>
		public Interlink.ePad.ePadVision.ePadVision						vis;
		/// <summary>
		/// Signaled by WidgetDataHandler when an event is queued; it sits in slot 1 of handle, so a
		/// wake on it makes WaitForMultiEvents return 1.
		/// </summary>
		public IntPtr m_hWidgetFeedback;
		/// <summary>
		/// Slot 0 of handle; when it is signaled WaitForMultiEvents returns 0, which the screen
		/// loops treat as a request to stop and return their fail value.
		/// </summary>
		public IntPtr m_hCloseFormEvent;
		/// <summary>
		/// Set in Start's finally block after the device is closed and Status is written, so a
		/// waiter learns the session has ended.
		/// </summary>
		public IntPtr m_DoneEvent;
		/// <summary>
		/// Gates the signal in WidgetDataHandler: events that arrive while it is false are still
		/// queued but do not wake a waiter. Screens set it before each action whose reply they wait
		/// for.
		/// </summary>
		public bool m_WaitingForWidgetEvent;
		/// <summary>
		/// Result of the last Start: true only when the signature screen ended with OK. Volatile,
		/// so the write in Start is seen by reads on other threads.
		/// </summary>
		public volatile bool				Status;
		/// <summary>
		/// Widget events from WidgetDataHandler, read by the screens in arrival order; it is
		/// created on the first event, so it stays null until the device has reported something.
		/// </summary>
		private Queue eventQ;
		/// <summary>
		/// Wait list for MsgWaitForMultipleObjects; the index of each handle is the value
		/// WaitForMultiEvents returns for it.
		/// </summary>
		private IntPtr[]    handle;
		/// <summary>
		/// ID under which the background image is stored on the pad; Start uploads the image only
		/// when the pad reports a different ID.
		/// </summary>
		private System.Guid myguid;
		private const string msgCaption = "ePad-vision Compliance Text Demo";
		/// <summary>
		/// Agreement text for screen3a, which cuts it to 940 characters before display.
		/// </summary>
		private string agreeText;
		/// <summary>
		/// Compliance text shown by screen3.
		/// </summary>
		private string compliText;
		/// <summary>
		/// Affirmation text shown above the signing area by screen4.
		/// </summary>
		private string affirmText;
		/// <summary>
		/// PIN pad layout passed to DisplayPinPad; Start overwrites any value set through XmlString
		/// when it finds a resource ending in WPinPad.xml.
		/// </summary>
		private string xmlString;
		public string AgreeText
		{
			set{agreeText=value;}
			get{return agreeText;}
		}

		public string CompliText
		{
			set{compliText=value;}
			get{return compliText;}
		}

		public string AffirmText
		{
			set{affirmText=value;}
			get{return affirmText;}
		}

		public string XmlString
		{
			set{xmlString=value;}
			get{return xmlString;}
		}

		/// <summary>
		/// Builds the device object, hooks both callbacks and creates the three events; the device
		/// itself is not opened until Start runs.
		/// </summary>
		public ePadVisDemo()
		{

			vis					= new Interlink.ePad.ePadVision.ePadVision();
			/*
			 *	register callback
			 */
			// set signature event callback
			vis.SignatureDataEvent += new SignatureDataDelegate(SignatureDataHandler);
			// set widget event callback
			vis.NotificationDataEvent += new Interlink.ePad.ePadVision.EventDataDelegate(WidgetDataHandler);

			/* to receive events from the ePad, an event must be set when an event data is received from ePad */
			m_hWidgetFeedback = Win32.CreateEvent(IntPtr.Zero, false, false, null);
			m_hCloseFormEvent = Win32.CreateEvent(IntPtr.Zero, false, false, null);
			m_DoneEvent = Win32.CreateEvent(IntPtr.Zero, false, false, null);
			m_WaitingForWidgetEvent = false;

			Status = false;

			// Order matters: with bWaitAll false, MsgWaitForMultipleObjects reports the lowest
			// signaled index, so the close event at 0 takes precedence when both are signaled.
			handle = new IntPtr[2];
			handle[1] = m_hWidgetFeedback;
			handle[0] = m_hCloseFormEvent;

			myguid = new System.Guid("90EE1718-3A66-4aeb-87D4-F44885CDF7B1");

		}

		/// <summary>
		/// Pen samples are ignored; the signature screen reacts only to widget events.
		/// </summary>
		private void SignatureDataHandler(int xAxis, int yAxis, int pressure, int timeStamp)
		{
		}

		/// <summary>
		/// Runs for every widget event from the device. Only the ID, type and code are kept and the
		/// data bytes are dropped. The event is always queued, but the feedback event is set only
		/// while m_WaitingForWidgetEvent is true.
		/// </summary>
		private void WidgetDataHandler(byte widgetID, EventType widgetType, EventCode eventCode, byte[] data)
		{
			eventData fnc = new eventData(widgetID, widgetType, eventCode);

			if (eventQ == null)
				eventQ = new Queue();
			eventQ.Enqueue(fnc);
			if (m_WaitingForWidgetEvent)
			{
				Win32.SetEvent(m_hWidgetFeedback);
			}
		}

		/// <summary>
		/// Blocks until the close event or the feedback event is signaled and returns its index, 0
		/// or 1. A result of 2 or more means window input arrived instead; Application.DoEvents
		/// processes it and the wait starts again, which keeps the window responsive. Example: a
		/// mouse move gives 2 and DoEvents runs, then a widget event gives 1 and the loop ends with
		/// 1.
		/// </summary>
		private int WaitForMultiEvents()
		{
			int result = -1;

			while(true)
			{
				// 0x4FF: all input (QS_ALLINPUT)
				result = Win32.MsgWaitForMultipleObjects(2,handle,false, Win32.INFINITE, 0x4FF );
				if (result >= 2)
					Application.DoEvents();
				else
					break;
			}
			return result;
		}
		/// <summary>
		/// Runs the whole session on the calling thread. With no device attached it shows a message
		/// box and leaves Status false. Exceptions thrown by the screens pass out of Start after
		/// the finally block has closed the device.
		/// </summary>
		public void Start()
		{
			bool bRet = false;
			bool readxml=false;

			if (vis.DeviceCount > 0)
			{
				try
				{
					// Only device 0 is opened, even when several are attached.
					vis.Open(0);
				}

				catch (ePadException)
				{
					MessageBox.Show("ePad-vision device open failed.", msgCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand);
					return;
				}

				vis.ScreenSaver.Stop();

				vis.SignaturePad.EnableBackgroundImage = false;
				//
				// Read the background image and the PIN pad XML from the resources
				//
				if( vis.SignaturePad.CustomizedBackgroundImageID != myguid )
				{
					/* Get Image from "resource" and store into ePad */
					Assembly assem = this.GetType().Assembly;
					string[] names = assem.GetManifestResourceNames();

					foreach(string name in names) 
					{
						// Every resource ending in .sign.bmp is sent, and each one is stored under
						// the same myguid.
						if (name.EndsWith(".sign.bmp"))
						{
							Stream img = assem.GetManifestResourceStream(name);
							if (img != null)
							{
								BinaryReader read = new BinaryReader(img);
								byte[] bimg;
								bimg = read.ReadBytes((int) img.Length);
								read.Close();
								/* 
									*  send ePad a command to load a background image, identify it with myguid for future reference.
									*  set BG image size to 480x150 pixels and position at X=0, Y=60 of LCD area.
									*/
								/* all images should be defined and loaded once as soon as this program starts */
				
								LCDPixelRange imgrange;
								// This rectangle matches the ink region that screen4 enables, so
								// the image sits under the signing area.
								imgrange.X = 0;
								imgrange.Y = 60;
								imgrange.Width = 480;
								imgrange.Height = 150;
								vis.SignaturePad.SetCustomizedBackgroundImage(myguid, imgrange, bimg);

								/* ePad has copy of image, no need to keep it for now */
								img.Close();
							}

						}
						//Is this the XML file?
						if ( name.EndsWith("WPinPad.xml"))
						{
							Stream txt = assem.GetManifestResourceStream(name);
							if (txt != null)
							{
								StreamReader sr = new StreamReader( txt );
								xmlString = sr.ReadToEnd();
								sr.Close();
								readxml = true;
							}
						}
					}
				}

				//
				// Read the XML file from the resources if it was not read above
				//
				if( readxml == false)
				{
					Assembly assem = this.GetType().Assembly;
					string[] names = assem.GetManifestResourceNames();

					foreach(string name in names) 
					{

						//Is this the XML file?
						if ( name.EndsWith("WPinPad.xml"))
						{
							Stream txt = assem.GetManifestResourceStream(name);
							if (txt != null)
							{
								StreamReader sr = new StreamReader( txt );
								xmlString = sr.ReadToEnd();
								sr.Close();
								readxml = true;
								break;
							}
						}
					}
				
				}


				try
				{
					// screen1 returns the ID of the chosen radio button: 2 to sign electronically
					// (also the default), 3 to opt out, 4 for the PIN pad, or 0 when the close
					// event fires.
					int response=screen1();
					bool boolResp=true;

					if ( response == 2 || response == 4)
					{ //User did not opt out
						bool UsePinPad = false;

						// PIN path: on failure the error screen is shown and the session ends
						// there, because a false boolResp skips both screen2 and the final else
						// branch; on success the entered PIN is shown for confirmation.
						if ( response == 4 )
						{
							string pin;
							boolResp = PinPadScreen( out pin );
							if ( !boolResp )
							{  //PinPad problem with operation or timeout
								screen5(2, null);
								boolResp = false;
							}
							else
								screen5( 3, pin );

							// Tells screen2 that screen5 has already removed the widgets and
							// drained the queue.
							UsePinPad = true;

						}

						// The steps run in order and each must succeed: review checklist,
						// agreement, compliance text, then signature. A refusal at any step shows
						// the cancelled message through screen5(0).
						if ( boolResp && screen2( UsePinPad ) )
						{
							if( screen3a() )
							{
								int ret = screen3();
								// screen3 returns 1 for Accept and 0 for Decline or a close
								// request.
								if (ret > 0)
								{
									if (screen4())
									{	// we've done, take the appropriate action
										screen5(1, null);
										bRet = true;
									}
									else
										screen5(0, null);
								}
								else if (ret == 0)
									// declined
									screen5(0, null);
							}
							else
								screen5(0, null);
						}
						else if ( boolResp )
							screen5(0, null);
					}

					else
						screen5(0, null);
				}
				finally
				{
					// Runs whether the screens finish or throw, so the device is closed and
					// m_DoneEvent is released in both cases.
					vis.Close();
					Status = bRet;

					// Signals waiters that the device session is over, also when a screen throws; only
					// reached when a device was opened.
					Win32.SetEvent(m_DoneEvent);
				}
			}
			//no ePad-vision Device found
			else
				MessageBox.Show("No ePad-vision Device found, please plug-in ePad-vision device and try again", msgCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand);

			// Also covers the no-device path, where no finally block runs.
			Status = bRet;
		}

		/// <summary>
		/// Queued record of one widget event: widget ID, event type and event code.
		/// </summary>
		public struct eventData
		{
			public byte m_wid;
			public EventType m_wtype;
			public EventCode m_ecode;

			public eventData(byte wid, EventType wtype, EventCode wcode)
			{
				m_wid = wid;
				m_wtype = wtype;
				m_ecode = wcode;
			}
		}

		/// <summary>
		/// Waits until the queue holds an event for widget wid with code expectCode1 (returns 1) or
		/// expectCode2 (returns 2). Queued events for other widgets or other codes are dequeued and
		/// discarded, and events after the match stay in the queue. A close signal, result 0, does
		/// not end this wait.
		/// </summary>
		public int WaitForWidgetEvent(byte wid, EventCode expectCode1,   EventCode expectCode2)
		{
			int rv = 0;
			do
			{
				if (WaitForMultiEvents() == 1)
				{
					// Drains everything queued since the last wake, because a single signal can
					// cover several events.
					while(eventQ.Count > 0)
					{
						eventData fnc;
						fnc = (eventData) eventQ.Dequeue();
						if (fnc.m_wid == wid)
						{
							if (fnc.m_ecode == expectCode1)
							{
								rv = 1;
								break;
							}
							else if (fnc.m_ecode == expectCode2)
							{
								rv = 2;
								break;
							}
						}
					}
				}
				// Clears a signal raised during draining, so the next wait blocks until a new
				// event arrives.
				if (rv > 0)
					Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (rv == 0);
			return rv;

		}

		/// <summary>
		/// Single-code form: it returns true once widget wid reports expectCode. There is no second
		/// code to stop on, so it keeps waiting until that code arrives.
		/// </summary>
		public bool WaitForWidgetEvent(byte wid, EventCode expectCode)
		{
			bool rv = false;
			do
			{
				if (WaitForMultiEvents() == 1)
				{
					while(eventQ.Count > 0)
					{
						eventData fnc;
						fnc = (eventData) eventQ.Dequeue();
						if (fnc.m_wid == wid)
						{
							if (fnc.m_ecode == expectCode)
							{
								rv = true;
								break;
							}
						}
					}
				}
				if (rv)
					Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (!rv);
			return rv;

		}

		/// <summary>
		/// Agreement screen: shows agreeText with Disagree and Agree buttons and returns true only
		/// when Agree is pressed. It returns false when the close event fires and throws
		/// ePadException when the device reports an error while a widget is being created.
		/// </summary>
		private bool screen3a()
		{

            bool				rv = false;

			m_WaitingForWidgetEvent = true;
			//Remove all widgets, just in case we did not enter in program start
			vis.Widgets.RemoveAllWidgets();
			/* 
			 * the platform sends a widget event back if an object is defined 
			 * */
			if (WaitForMultiEvents() == 0)
				return false;
			// The replies to the removal are thrown away so they are not read as button presses
			// below.
			while(eventQ.Count > 0)
				eventQ.Dequeue();
			Win32.ResetEvent(m_hWidgetFeedback);

	
			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			vis.SignaturePad.InkRegion = inkRegion;

			LCDColor color;
			color.Red   = 0;
			color.Green = 0;
			color.Blue  = 255;
			color.Alpha = 255;
			vis.SignaturePad.BackgroundColor = color;

			vis.SignaturePad.EnableBackgroundImage = false;

			/* Create Accept / Decline Screen */
			WidgetInfo epadWidget  = new WidgetInfo();

			epadWidget.BgColor.Red   = 184;
			epadWidget.BgColor.Green = 181;
			epadWidget.BgColor.Blue  = 187;
			epadWidget.BgColor.Alpha = 255;
			
			// Long text is cut to 940 characters; for example, a 1000-character agreement keeps
			// characters 0 to 939. This changes agreeText itself, so later reads of AgreeText
			// return the shortened text.
			if ( agreeText.Length > 940 )
				agreeText = agreeText.Remove( 940 );

			epadWidget.Text = agreeText;

			epadWidget.WidgetID = 1;
			epadWidget.WidgetType = WidgetType.Text;
			epadWidget.FontID = 5;
			epadWidget.FgColor.Red   = 0;
			epadWidget.FgColor.Green = 0;
			epadWidget.FgColor.Blue  = 0;
			epadWidget.FgColor.Alpha = 255;
			epadWidget.Effect = WidgetEffect.Solid;
			epadWidget.Left = 1; 
			epadWidget.Top = 1; 
			epadWidget.Width = 479;
			epadWidget.Height = 208;
			
			m_WaitingForWidgetEvent = true;

			/* Create the widget */
			vis.Widgets.CreateWidget(epadWidget);

			// Each widget is created and confirmed before the next one; an error reply ends the
			// screen with an exception.
			if ( WaitForWidgetEvent(epadWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo epadWidget1  = new WidgetInfo();
			WidgetInfo epadWidget2  = new WidgetInfo();

			epadWidget1.BgColor.Red   = 0;
			epadWidget1.BgColor.Green = 255;
			epadWidget1.BgColor.Blue  = 0;
			epadWidget1.BgColor.Alpha = 255;
			
			epadWidget1.Text = "Disagree";
			epadWidget1.WidgetID = 3;
			epadWidget1.WidgetType = WidgetType.Button;
			epadWidget1.FontID = 5;
			epadWidget1.FgColor.Red   = 0;
			epadWidget1.FgColor.Green = 0;
			epadWidget1.FgColor.Blue  = 0;
			epadWidget1.FgColor.Alpha = 255;
			epadWidget1.Effect = WidgetEffect.Solid;
			epadWidget1.Left = 120;
			epadWidget1.Top = 210;
			epadWidget1.Width = 90;
			epadWidget1.Height = 60;
			epadWidget1.GroupID = 2;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(epadWidget1);

			if ( WaitForWidgetEvent(epadWidget1.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));

			// Agree takes the Disagree widget's settings and changes only the text, the left edge
			// and the ID.
			epadWidget2 = epadWidget1;

			epadWidget2.Text = "Agree";
			epadWidget2.Left = 280;
			epadWidget2.WidgetID = 4;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(epadWidget2);

			if ( WaitForWidgetEvent(epadWidget2.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));


			// Events other than a button-accepted event from one of the two buttons are dropped;
			// only those two end the loop.
			bool done = false;


			do
			{
				 m_WaitingForWidgetEvent = true;
				 
				// A result of 0 is the close event, so the screen gives up and returns false.
				if (WaitForMultiEvents() != 0)
				{
					while(eventQ.Count > 0)
					{
						eventData fnc;

						fnc = (eventData) eventQ.Dequeue();
						if (fnc.m_wid == epadWidget1.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
						{
							done = true;
							rv = false;
							break;
						}
						else if (fnc.m_wid == epadWidget2.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
						{
							done = true;
							rv = true;
							break;
						}
					}
				}
				else
					return false;
				Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (!done);

			return rv;
			
		}

		/// <summary>
		/// Use a Pin Pad
		/// </summary>
		/// <param name="PinString"></param>
		/// <returns></returns>
		private bool PinPadScreen( out string PinString )
		{
			// PinString is set first because an out parameter must be assigned on every return
			// path, including the early return below.
			bool rv = false;
			PinString = null;
			m_WaitingForWidgetEvent = true;
			//Remove all widgets, just in case we did not enter in program start
			vis.Widgets.RemoveAllWidgets();

			/* 
				* the platform sends a widget event back if an object is defined 
				* */
			if (WaitForMultiEvents() == 0)
				return rv;
			while(eventQ.Count > 0)
				eventQ.Dequeue();
			Win32.ResetEvent(m_hWidgetFeedback);

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			vis.SignaturePad.InkRegion = inkRegion;

			LCDColor color;
			color.Red   = 0;
			color.Green = 0;
			color.Blue  = 0;
			color.Alpha = 255;
			vis.SignaturePad.BackgroundColor = color;
			vis.SignaturePad.EnableBackgroundImage = false;

			try
			{
				string pin;
				// The PIN is kept only when this call returns without throwing; a null PIN still
				// leaves rv false, and any exception leads to a false return through the empty
				// catch.
				vis.Widgets.DisplayPinPad( xmlString, 40, out pin);
				PinString = pin;
				if ( pin != null )
					rv=true;

			}
			catch( Exception )
			{
			}
			return rv;
		}
		
		/// <summary>
		/// Opt-in screen: intro text, three radio buttons in one group and an OK button. Each radio
		/// event stores its widget ID, so the last radio touched before OK decides. Example:
		/// tapping PIN (4), then Opt-out (3), then OK returns 3, while OK with no tap returns 2.
		/// </summary>
		private int screen1()
		{
			string introtxt = "In this transaction, you have the option to capture your signature electronically or opt-out. Please make your selection below.";
			string pintxt = "Entering pin number";
			string optintxt= "Continue with signing process electronically";
			string optouttxt= "Opt-out";
			int selection;

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			vis.SignaturePad.InkRegion = inkRegion;

			LCDColor bgColor;
			bgColor.Red   = 0;
			bgColor.Green = 0;
			bgColor.Blue  = 255;
			bgColor.Alpha = 255;
			vis.SignaturePad.BackgroundColor = bgColor;
			

			// choose the appropriate option
			vis.SignaturePad.EnableBackgroundImage = false;

			// text screen, opt-out selection display
			WidgetInfo textWidget = new WidgetInfo();
			textWidget.BgColor = bgColor;
			textWidget.Text = introtxt;
			textWidget.WidgetID = 1;
			textWidget.WidgetType = WidgetType.Text;
			textWidget.FontID = 7;
			textWidget.FgColor.Red   = 255;
			textWidget.FgColor.Green = 255;
			textWidget.FgColor.Blue  = 0;
			textWidget.FgColor.Alpha = 255;
			textWidget.Effect = WidgetEffect.Link;
			textWidget.Left = 10;
			textWidget.Top = 20;
			textWidget.Width = 478;
			textWidget.Height = 80;

			/* create a text widget */
			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget);

			/* wait for the widget to be created */
			if ( WaitForWidgetEvent(textWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));


			WidgetInfo textWidget1 = new WidgetInfo();

			textWidget1.BgColor		= bgColor;
			textWidget1.Text		= optintxt;
			textWidget1.WidgetID	= 2;
			textWidget1.WidgetType	= WidgetType.RadioButton;
			textWidget1.FontID		= 18;
			textWidget1.FgColor.Red		= 255;
			textWidget1.FgColor.Green	= 255;
			textWidget1.FgColor.Blue	= 0;
			textWidget1.FgColor.Alpha	= 255;
			textWidget1.Effect			= WidgetEffect.Link;
			textWidget1.Left			= 50;
			textWidget1.Top				= 120;
			textWidget1.Width			= 380;
			textWidget1.Height			= 25;
			textWidget1.GroupID			= 1;	// For Radio buttons

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget1);
		
			if ( WaitForWidgetEvent(textWidget1.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo textWidget3 = new WidgetInfo();

			textWidget3.BgColor = bgColor;
			textWidget3.Text = optouttxt;
			textWidget3.WidgetID = 3;
			textWidget3.WidgetType = WidgetType.RadioButton;
			textWidget3.FontID = 18;
			textWidget3.FgColor.Red   = 255;
			textWidget3.FgColor.Green = 255;
			textWidget3.FgColor.Blue  = 0;
			textWidget3.FgColor.Alpha = 255;
			textWidget3.Effect = WidgetEffect.Link;
			textWidget3.Left = 50;
			textWidget3.Top = 190;
			textWidget3.Width = 90;
			textWidget3.Height = 25;
			textWidget3.GroupID = 1;	// For Radio buttons

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget3);
			if ( WaitForWidgetEvent(textWidget3.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)					
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo textWidget2 = new WidgetInfo();

			textWidget2.BgColor = bgColor;
			textWidget2.Text = pintxt;
			textWidget2.WidgetID = 4;
			textWidget2.WidgetType = WidgetType.RadioButton;
			textWidget2.FontID = 18;
			textWidget2.FgColor.Red   = 255;
			textWidget2.FgColor.Green = 255;
			textWidget2.FgColor.Blue  = 0;
			textWidget2.FgColor.Alpha = 255;
			textWidget2.Effect = WidgetEffect.Link;
			textWidget2.Left = 50;
			textWidget2.Top = 155;
			textWidget2.Width = 200;
			textWidget2.Height = 25;
			textWidget2.GroupID = 1;	// For Radio buttons

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget2);
			if ( WaitForWidgetEvent(textWidget2.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)					
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo okWidget = new WidgetInfo();

			okWidget.BgColor.Red	= 0;
			okWidget.BgColor.Green	= 255;
			okWidget.BgColor.Blue	= 0;
			okWidget.BgColor.Alpha	= 255;
			okWidget.Text			= "OK";
			okWidget.WidgetID		= 5;
			okWidget.WidgetType		= WidgetType.Button;
			okWidget.FontID			= 5;
			okWidget.FgColor.Red	= 0;
			okWidget.FgColor.Green	= 0;
			okWidget.FgColor.Blue	= 0;
			okWidget.FgColor.Alpha	= 255;
			okWidget.Effect			= WidgetEffect.Solid;
			okWidget.Left			= 200;
			okWidget.Top			= 210;
			okWidget.Width			= 80;
			okWidget.Height			= 60;
			okWidget.GroupID		= 2;
			
			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(okWidget);

			if ( WaitForWidgetEvent(okWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));

			vis.SignaturePad.Refresh();
			bool done = false;

			selection = 2;  //Assume signing electronically was selected
			do
			{
				m_WaitingForWidgetEvent = true;
				if (WaitForMultiEvents() != 0)
				{
					while(eventQ.Count > 0)
					{
						eventData fnc;

						fnc = (eventData) eventQ.Dequeue();
						if (fnc.m_wid == okWidget.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
						{
							done = true; 
							break;
						}
						else if (fnc.m_ecode == EventCode.EVENT_RADIO_ACCEPTED)
						{
							selection = fnc.m_wid;
						}
	
					}
				}
				else
					return 0;
				Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (!done);

			return selection;
		}

		/// <summary>
		/// Review checklist: two check boxes and a Proceed button. It returns true when Proceed is
		/// pressed and the last event from the review box (ID 13) carried EVENT_RADIO_ACCEPTED;
		/// otherwise it shows a reminder (ID 16) and waits for Proceed again. It returns false only
		/// on the close event, and the printed-copy box (ID 14) does not affect the result.
		/// </summary>
		private bool screen2( bool bPinPad )
		{
			string prompt1= "   Please check all steps completed  ";
			string prompt2= "Please review the agreement and check the appropriate box when ready.";
			string chkbox2txt= "I have reviewed the agreement in its entirety.";
			string chkbox1txt="I requested an optional printed copy of the agreement.";

			// When the PIN pad was used, screen5 has already cleared the pad and the queue, so
			// this clearing is skipped.
			if ( !bPinPad )
			{
				m_WaitingForWidgetEvent = true;
				//Remove all widgets, just in case we did not enter in program start
				vis.Widgets.RemoveAllWidgets();
				/* 
				 * the platform sends a widget event back if an object is defined 
				 * */
				if (WaitForMultiEvents() == 0)
					return false;
				while(eventQ.Count > 0)
					eventQ.Dequeue();
				Win32.ResetEvent(m_hWidgetFeedback);
			}

			WidgetInfo reminderWidget = new WidgetInfo();
			// A WidgetID of 0 marks that no reminder is on screen; it becomes 16 once the reminder
			// is created.
			reminderWidget.WidgetID = 0;

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			byte reviewCode = 0;
			vis.SignaturePad.InkRegion = inkRegion;

			// choose the appropriate option
			vis.SignaturePad.EnableBackgroundImage = false;

			LCDColor bgColor;
			bgColor.Red   = 0;
			bgColor.Green = 0;
			bgColor.Blue  = 255;
			bgColor.Alpha = 255;
			vis.SignaturePad.BackgroundColor = bgColor;


			WidgetInfo promptWidget  = new WidgetInfo();

			promptWidget.BgColor =  bgColor;
			promptWidget.Text = prompt1;
			promptWidget.WidgetID = 11;
			promptWidget.WidgetType = WidgetType.Text ;
			promptWidget.FontID =  7;
			promptWidget.FgColor.Red   = 255;
			promptWidget.FgColor.Green = 255;
			promptWidget.FgColor.Blue  = 0;
			promptWidget.FgColor.Alpha = 255;
			promptWidget.Effect = WidgetEffect.Link;
			promptWidget.Left = 10;
			promptWidget.Top = 10;
			promptWidget.Width = 478;
			promptWidget.Height = 40;

			m_WaitingForWidgetEvent = true;
			
			vis.Widgets.CreateWidget(promptWidget);
			
			if ( WaitForWidgetEvent(promptWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)						
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo epadWidget2  = new WidgetInfo();

			epadWidget2.BgColor		= bgColor;
			epadWidget2.Text		= chkbox2txt;
			epadWidget2.WidgetID	= 13;
			epadWidget2.WidgetType	= WidgetType.CheckButton;
			epadWidget2.FontID		= 18;
			epadWidget2.FgColor.Red	= 255;
			epadWidget2.FgColor.Green= 255;
			epadWidget2.FgColor.Blue	= 0;
			epadWidget2.FgColor.Alpha	= 255;
			epadWidget2.Effect			= WidgetEffect.Link;
			epadWidget2.Left			= 20;
			epadWidget2.Top				= 60;
			epadWidget2.Width			= 400;
			epadWidget2.Height			= 20;
			epadWidget2.GroupID			= 1;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(epadWidget2);

			if ( WaitForWidgetEvent(epadWidget2.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));

			WidgetInfo ckBox1  = new WidgetInfo();

			ckBox1.BgColor		= bgColor;
			ckBox1.Text			= chkbox1txt;
			ckBox1.WidgetID		= 14;
			ckBox1.WidgetType	= WidgetType.CheckButton;
			ckBox1.FontID		= 18;
			ckBox1.FgColor.Red	= 255;
			ckBox1.FgColor.Green= 255;
			ckBox1.FgColor.Blue	= 0;
			ckBox1.FgColor.Alpha= 255;
			ckBox1.Effect		= WidgetEffect.Link;
			ckBox1.Left			= 20;
			ckBox1.Top			= 100;
			ckBox1.Width		= 455;
			ckBox1.Height		= 20;
			ckBox1.GroupID		= 1;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(ckBox1);

			if ( WaitForWidgetEvent(ckBox1.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));


			WidgetInfo okWidget = new WidgetInfo();

			okWidget.BgColor.Red	= 0;
			okWidget.BgColor.Green	= 255;
			okWidget.BgColor.Blue	= 0;
			okWidget.BgColor.Alpha	= 255;
			okWidget.Text			= "Proceed";
			okWidget.WidgetID		= 15;
			okWidget.WidgetType		= WidgetType.Button;
			okWidget.FontID			= 4;
			okWidget.FgColor.Red	= 0;
			okWidget.FgColor.Green	= 0;
			okWidget.FgColor.Blue	= 0;
			okWidget.FgColor.Alpha	= 255;
			okWidget.Effect			= WidgetEffect.Solid;
			okWidget.Left			= 200;
			okWidget.Top			= 210;
			okWidget.Width			= 80;
			okWidget.Height			= 60;
			okWidget.GroupID		= 2;
			
			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(okWidget);

			if ( WaitForWidgetEvent(okWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_ERROR) == 2)
				throw new ePadException(unchecked((HERROR)0x80000400));


			while (true)
			{
				bool done = false;
				do
				{
					m_WaitingForWidgetEvent = true;
				 
					if (WaitForMultiEvents() != 0)
					{
						while(eventQ.Count > 0)
						{
							eventData fnc;

							fnc = (eventData) eventQ.Dequeue();
							if (fnc.m_wid == okWidget.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
							{
								done = true; 
								break;
							}
							else if (fnc.m_wid == epadWidget2.WidgetID)
							{
								if ( reminderWidget.WidgetID > 0 )
								{
									m_WaitingForWidgetEvent = true;
									vis.Widgets.DeleteWidget(16);
									if ( !WaitForWidgetEvent( 16, EventCode.EVENT_BUTTON_DELETED))						
										throw new ePadException(unchecked((HERROR)0x80000400));

									reminderWidget.WidgetID = 0;
								}
								reviewCode = (byte)fnc.m_ecode;
							}
						}
					}
					else
						return false;
					Win32.ResetEvent(m_hWidgetFeedback);
				}
				while (!done);

				// If the last recorded code is anything else, including 0 when the box was never
				// touched, the reminder is drawn and the outer loop waits for Proceed again.
				if (reviewCode == (byte)EventCode.EVENT_RADIO_ACCEPTED)
				{
					break;
				}

				reminderWidget.BgColor = bgColor;
				reminderWidget.Text = prompt2;
				reminderWidget.WidgetID = 16;
				reminderWidget.WidgetType = WidgetType.Text;
				reminderWidget.FontID = 13;
				reminderWidget.FgColor.Red   = 255;
				reminderWidget.FgColor.Green = 255;
				reminderWidget.FgColor.Blue  = 255;
				reminderWidget.FgColor.Alpha = 255;
				reminderWidget.Effect = WidgetEffect.Link;
				reminderWidget.Left = 50; 
				reminderWidget.Top = 130; 
				reminderWidget.Width = 400; 
				reminderWidget.Height = 70;

				m_WaitingForWidgetEvent = true;
				vis.Widgets.CreateWidget(reminderWidget);
				// The reply is awaited but its result is not checked, unlike the other widgets on
				// this screen.
				WaitForWidgetEvent(reminderWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED, EventCode.EVENT_WIDGET_NOT_FOUND);
			} // While Loop

			return true;
		}
		
		
		
		/// <summary>
		/// Compliance screen: shows CompliText with Accept (ID 2) and Decline (ID 3). The first
		/// event from either button ends the wait. It returns 1 only when Accept's code is
		/// EVENT_BUTTON_ACCEPTED and 0 otherwise, including when the close event fires.
		/// </summary>
		private int screen3()
		{
			

			int rv = 0;
			m_WaitingForWidgetEvent = true;
			//Remove all widgets, just in case we did not enter in program start
			vis.Widgets.RemoveAllWidgets();
			/* 
			 * the platform sends a widget event back if an object is defined 
			 * */

			int ret;
			// ret is 0 here, so the close case returns the same value as Decline.
			if ((ret = WaitForMultiEvents()) == 0)
				return ret;
			while(eventQ.Count > 0)
				eventQ.Dequeue();
			Win32.ResetEvent(m_hWidgetFeedback);

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			byte acceptCode;
			byte declineCode = 0;
			
			vis.SignaturePad.InkRegion = inkRegion;

			vis.SignaturePad.EnableBackgroundImage = false;

			LCDColor bgColor;
			bgColor.Red   = 0;
			bgColor.Green = 0;
			bgColor.Blue  = 255;
			bgColor.Alpha = 255;
			LCDColor txtColor;
			txtColor.Red   = 184;
			txtColor.Green = 181;
			txtColor.Blue  = 187;
			txtColor.Alpha = 255;
			// background and text colors
			vis.SignaturePad.BackgroundColor = bgColor;

			// text screen, COMPLIANCETEXT display
			WidgetInfo compliWidget = new WidgetInfo();
			compliWidget.BgColor = txtColor;
			compliWidget.Text = CompliText;
			compliWidget.WidgetID = 1;
			compliWidget.WidgetType = WidgetType.Text;
			compliWidget.FontID = 21;
			compliWidget.FgColor.Red   = 0;
			compliWidget.FgColor.Green = 0;
			compliWidget.FgColor.Blue  = 0;
			compliWidget.FgColor.Alpha = 255;
			compliWidget.Effect = WidgetEffect.Solid;
			compliWidget.Left = 10; 
			compliWidget.Top = 10; 
			compliWidget.Width = 460;
			compliWidget.Height = 180;

			m_WaitingForWidgetEvent = true;

			/* Create the widget */
			vis.Widgets.CreateWidget(compliWidget);

			/* wait for the widget to be created */
			WaitForWidgetEvent(compliWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

 			// make buttons					

			// create screen buttons
			WidgetInfo acceptWidget = new WidgetInfo();
			WidgetInfo declineWidget = new WidgetInfo();

			acceptWidget.BgColor.Red	= 0;
			acceptWidget.BgColor.Green	= 255;
			acceptWidget.BgColor.Blue	= 0;
			acceptWidget.BgColor.Alpha	= 255;
			acceptWidget.Text			= "Accept";
			acceptWidget.WidgetID		= 2;
			acceptWidget.WidgetType		= WidgetType.Button;
			acceptWidget.FontID			= 5;
			acceptWidget.FgColor.Red	= 0;
			acceptWidget.FgColor.Green	= 0;
			acceptWidget.FgColor.Blue	= 0;
			acceptWidget.FgColor.Alpha	= 255;
			acceptWidget.Effect			= WidgetEffect.Solid;
			acceptWidget.Left			= 320;
			acceptWidget.Top			= 210;
			acceptWidget.Width			= 80;
			acceptWidget.Height			= 60;
			acceptWidget.GroupID		= 2;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(acceptWidget);
			WaitForWidgetEvent(acceptWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			declineWidget.BgColor.Red	= 0;
			declineWidget.BgColor.Green	= 255;
			declineWidget.BgColor.Blue	= 0;
			declineWidget.BgColor.Alpha	= 255;
			declineWidget.Text			= "Decline";
			declineWidget.WidgetID		= 3;
			declineWidget.WidgetType	= WidgetType.Button;
			declineWidget.FontID		= 5;
			declineWidget.FgColor.Red	= 0;
			declineWidget.FgColor.Green	= 0;
			declineWidget.FgColor.Blue	= 0;
			declineWidget.FgColor.Alpha	= 255;
			declineWidget.Effect		= WidgetEffect.Solid;
			declineWidget.Left			= 80;
			declineWidget.Top			= 210;
			declineWidget.Width			= 80;
			declineWidget.Height		= 60;
			declineWidget.GroupID		= 3;
			
			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(declineWidget);
			WaitForWidgetEvent(declineWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			declineCode = 0;
			acceptCode = 0;
			do
			{
				m_WaitingForWidgetEvent = true;
				if ((ret = WaitForMultiEvents()) != 0)
				{
					while(eventQ.Count > 0)
					{
						eventData fnc;

						fnc = (eventData) eventQ.Dequeue();
						// Only the first event from a button is needed: its code stops the loop as
						// soon as it is nonzero, whatever the code is.
						if (fnc.m_wid == acceptWidget.WidgetID)
						{
							acceptCode = (byte) fnc.m_ecode;
							break;
						}
						else if (fnc.m_wid == declineWidget.WidgetID)
						{
							declineCode = (byte) fnc.m_ecode;
							break;
						}
					
					}
				}
				else
					return ret;
				Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (declineCode == 0 && acceptCode == 0);

			// we've accepted
			if (acceptCode == (byte)EventCode.EVENT_BUTTON_ACCEPTED)
			{ 
				rv = 1;
			}
			return rv;
		}

		// screen4 - signature display
		// return true if user accepts image,
		// else false if cancelled or app times out
		private bool screen4()
		{
			// Stays true unless Cancel reports EVENT_BUTTON_ACCEPTED; the close event returns
			// false before this value is read.
			bool accept = true;


			m_WaitingForWidgetEvent = true;
			vis.Widgets.RemoveAllWidgets();
			/* 
			 * the platform sends a widget event back if an object is defined 
			 * */
			if (WaitForMultiEvents() == 0)
				return false;
			while(eventQ.Count > 0)
				eventQ.Dequeue();
			Win32.ResetEvent(m_hWidgetFeedback);

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			byte okCode;
			byte cancel;
			vis.SignaturePad.InkRegion = inkRegion;

			// delay
			Thread.Sleep(500);

			LCDColor inktxtColor;
			inktxtColor.Red = 184;
			inktxtColor.Green = 181;
			inktxtColor.Blue = 187;
			inktxtColor.Alpha = 255;

			LCDColor bgColor;
			bgColor.Red   = 0;
			bgColor.Green = 0;
			bgColor.Blue  = 255;
			bgColor.Alpha = 255;
			// background and text colors
			vis.SignaturePad.BackgroundColor = bgColor;


			// text screen, affirm display
			WidgetInfo textWidget = new WidgetInfo();
			textWidget.BgColor = inktxtColor;
			textWidget.Text = AffirmText; 
			textWidget.WidgetID = 41;
			textWidget.WidgetType = WidgetType.Text;
			textWidget.FontID = 7;
			textWidget.FgColor.Red   = 0;
			textWidget.FgColor.Green = 0;
			textWidget.FgColor.Blue  = 0;
			textWidget.FgColor.Alpha = 255;
			textWidget.Effect = WidgetEffect.Solid;
			textWidget.Left = 10; 
			textWidget.Top =10; 
			textWidget.Width = 460;
			textWidget.Height = 50;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget);
			WaitForWidgetEvent(textWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			// make buttons

			// create clear button
			WidgetInfo clearWidget  = new WidgetInfo();
			WidgetInfo okWidget  = new WidgetInfo();
			WidgetInfo cancelWidget  = new WidgetInfo();

			clearWidget.BgColor.Red   = 0;
			clearWidget.BgColor.Green = 255;
			clearWidget.BgColor.Blue  = 0;
			clearWidget.BgColor.Alpha = 255;
			clearWidget.Text = "Clear";
			clearWidget.WidgetID = 45;
			clearWidget.WidgetType = WidgetType.Button;
			clearWidget.FontID = 5;
			clearWidget.FgColor.Red   = 0;
			clearWidget.FgColor.Green = 0;
			clearWidget.FgColor.Blue  = 0;
			clearWidget.FgColor.Alpha = 255;
			clearWidget.Effect = WidgetEffect.Solid;
			clearWidget.Left = 50;
			clearWidget.Top = 210;
			clearWidget.Width = 80;
			clearWidget.Height = 60;
			clearWidget.GroupID = 2;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(clearWidget);
			WaitForWidgetEvent(clearWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);


			// cancel button
			cancelWidget.BgColor.Red   = 0;
			cancelWidget.BgColor.Green = 255;
			cancelWidget.BgColor.Blue  = 0;
			cancelWidget.BgColor.Alpha = 255;
			cancelWidget.Text = "Cancel";
			cancelWidget.WidgetID = 46;
			cancelWidget.WidgetType = WidgetType.Button;
			cancelWidget.FontID = 5;
			cancelWidget.FgColor.Red   = 0;
			cancelWidget.FgColor.Green = 0;
			cancelWidget.FgColor.Blue  = 0;
			cancelWidget.FgColor.Alpha = 255;
			cancelWidget.Effect = WidgetEffect.Solid;
			cancelWidget.Left = 210;
			cancelWidget.Top = 210;
			cancelWidget.Width = 80;
			cancelWidget.Height = 60;
			cancelWidget.GroupID = 3;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(cancelWidget);
			WaitForWidgetEvent(cancelWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			// create ok button
			okWidget.BgColor.Red   = 0;
			okWidget.BgColor.Green = 255;
			okWidget.BgColor.Blue  = 0;
			okWidget.BgColor.Alpha = 255;
			okWidget.Text = "OK";
			okWidget.WidgetID = 47;
			okWidget.WidgetType = WidgetType.Button;
			okWidget.FontID = 5;
			okWidget.FgColor.Red   = 0;
			okWidget.FgColor.Green = 0;
			okWidget.FgColor.Blue  = 0;
			okWidget.FgColor.Alpha = 255;
			okWidget.Effect = WidgetEffect.Solid;
			okWidget.Left = 370;
			okWidget.Top = 210;
			okWidget.Width = 80;
			okWidget.Height = 60;
			okWidget.GroupID = 4;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(okWidget);
			WaitForWidgetEvent(okWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			okCode = 0;
			cancel = 0;

			// show inking region
			vis.SignaturePad.EnableCustomizedBackgroundImage = true;

			// Same rectangle as the background image uploaded in Start: x 0, y 60, 480 by 150. It
			// fits between the affirm text, which ends at y 60 (top 10 plus height 50), and the
			// buttons, which start at y 210.
			inkRegion.Left = 0;
			inkRegion.Top = 60;
			inkRegion.Width = 480;
			inkRegion.Height = 150;
			inkRegion.Enabled = true;
			inkRegion.PenColor.Red = 0;
			inkRegion.PenColor.Alpha = 255;
			inkRegion.PenColor.Blue = 0;
			inkRegion.PenColor.Green = 0;
			inkRegion.PenWidth = 3;
			inkRegion.Transform = false;
			inkRegion.ShowInkTrails = true;
			inkRegion.InkTrailsTimeout = 0;

			vis.SignaturePad.InkRegion = inkRegion;

			do
			{
				m_WaitingForWidgetEvent = true;
				// get signature events, signature data, button click
				if (WaitForMultiEvents() != 0)
				{
					
					while(eventQ.Count > 0)
					{
						eventData fnc;

						fnc = (eventData) eventQ.Dequeue();

						// Only an EVENT_BUTTON_ACCEPTED on OK ends the loop as accepted.
						if (fnc.m_wid == okWidget.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
						{
							okCode = (byte) fnc.m_ecode;
							break;
						}
						else if (fnc.m_wid == clearWidget.WidgetID)
						{
							vis.SignaturePad.Refresh();
						}
						else if (fnc.m_wid == cancelWidget.WidgetID)
						{
							cancel = (byte) fnc.m_ecode;
							break;
						}
						
					}						
				}
				else
					return false;
				Win32.ResetEvent(m_hWidgetFeedback);

			}
			while (okCode == 0 && cancel == 0);

			// Only EVENT_BUTTON_ACCEPTED from Cancel rejects; any other cancel code still returns true.
			if (cancel == (byte)EventCode.EVENT_BUTTON_ACCEPTED)
				accept = false;
			// The stored background image is hidden again before returning.
			vis.SignaturePad.EnableCustomizedBackgroundImage = false;
			return accept;
		}


		/// <summary>
		/// Closing message with a single OK button. useText picks the text: 0 for cancelled, 2 for
		/// the PIN error, 3 for the PIN check with extratext appended, and any other value for the
		/// thank-you text. After OK it removes all widgets and drains the queue, so the next screen
		/// starts from an empty pad.
		/// </summary>
		void screen5(int useText, string extratext)
		{
			//clear the screen
			
			string tytxt = "Thank you for your business. Your transaction is complete.";
			string noaggtxt = "Thank you for your patronage. The transaction has been cancelled. Please see a customer service representative for further assistance.";
			
			string errortxt = "Pinpad operation cancelled or timeout. Please see a customer service representative for further assistance.";
			string genmssg = "Please verify the pin number you entered, pressed OK to continue";
			

			// For the PIN error case the removal and queue drain are skipped; the feedback signal
			// is still cleared below.
			if ( useText != 2 )
			{
				m_WaitingForWidgetEvent = true;
				vis.Widgets.RemoveAllWidgets();
				while(eventQ.Count > 0)
					eventQ.Dequeue();
			}

			Win32.ResetEvent(m_hWidgetFeedback);

			// disable ink trails
			InkRegion inkRegion = vis.SignaturePad.InkRegion;
			inkRegion.Enabled = false;
			vis.SignaturePad.InkRegion = inkRegion;

			// delay
			Thread.Sleep(500);

			vis.SignaturePad.EnableBackgroundImage = false;

			LCDColor bgColor;
			bgColor.Red   = 0;
			bgColor.Green = 0;
			bgColor.Blue  = 255;
			bgColor.Alpha = 255;
			// background and text colors
			vis.SignaturePad.BackgroundColor = bgColor;


			// text screen, all done display
			WidgetInfo textWidget = new WidgetInfo();
			textWidget.BgColor = bgColor;
			if ( useText == 0 )
				textWidget.Text = noaggtxt;
			else if ( useText == 2 )
				textWidget.Text = errortxt;
			else if ( useText == 3 )
				textWidget.Text = genmssg + "\n\n\n\t" + extratext;
			else
				textWidget.Text = tytxt;

			textWidget.WidgetID = 1;
			textWidget.WidgetType = WidgetType.Text;
			textWidget.FontID = 7;
			textWidget.FgColor.Red   = 255;
			textWidget.FgColor.Green = 255;
			textWidget.FgColor.Blue  = 0;
			textWidget.FgColor.Alpha = 255;
			textWidget.Effect = WidgetEffect.Link;
			textWidget.Left = 10; 
			textWidget.Top = 10; 
			textWidget.Width = 478;
			textWidget.Height = 200;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(textWidget);
			WaitForWidgetEvent(textWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			// create screen buttons
			WidgetInfo okWidget = new WidgetInfo();

			okWidget.BgColor.Red = 0;
			okWidget.BgColor.Green = 255;
			okWidget.BgColor.Blue = 0;
			okWidget.BgColor.Alpha = 255;
			okWidget.Text = "OK";
			okWidget.WidgetID = 2;
			okWidget.WidgetType = WidgetType.Button;
			okWidget.FontID = 5;
			okWidget.FgColor.Red = 0;
			okWidget.FgColor.Green = 0;
			okWidget.FgColor.Blue = 0;
			okWidget.FgColor.Alpha = 255;
			okWidget.Effect = WidgetEffect.Solid;
			okWidget.Left = 200;
			okWidget.Top = 210;
			okWidget.Width = 80;
			okWidget.Height = 60;
			okWidget.GroupID = 2;

			m_WaitingForWidgetEvent = true;
			vis.Widgets.CreateWidget(okWidget);
			WaitForWidgetEvent(okWidget.WidgetID, EventCode.EVENT_TEXT_ACCEPTED);

			bool done = false;

			do
			{
				m_WaitingForWidgetEvent = true;
				// get button click
				if (WaitForMultiEvents() != 0)
				{
					
					while(eventQ.Count > 0)
					{
						eventData fnc;

						fnc = (eventData) eventQ.Dequeue();

						if (fnc.m_wid == okWidget.WidgetID && fnc.m_ecode == EventCode.EVENT_BUTTON_ACCEPTED)
						{
							done = true;
							break;
						}
						
					}						
				}
				else
					return;
				Win32.ResetEvent(m_hWidgetFeedback);
			}
			while (!done);
		
			// This clearing is what lets screen2 skip its own clearing when a PIN was used.
			m_WaitingForWidgetEvent = true;
			//Remove all widgets
			vis.Widgets.RemoveAllWidgets();
			/* 
			 * the platform sends a widget event back if an object is defined 
			 * */
			if (WaitForMultiEvents() == 0)
				return;
			while(eventQ.Count > 0)
				eventQ.Dequeue();
			Win32.ResetEvent(m_hWidgetFeedback);

		}
	}
}
