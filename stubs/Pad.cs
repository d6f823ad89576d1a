// Stand-in for the signature pad itself, not its driver: its fixed facts, its display (one line on
// standard error for each thing it shows) and its user, played from the script that EPAD_SCRIPT
// names. The driver library and the ActiveX control of this folder work on it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;

namespace Interlink.ePad.ePadCore
{
	/// <summary>A pad connection that is open, so the script's user can touch it.</summary>
	internal interface IOpenPad
	{
		/// <summary>Touches widget id; false while it is not on the screen.</summary>
		bool Tap(byte id);
		void Pen(int x, int y, int pressure);
	}

	internal static class Pad
	{
		public const string ProviderDescription = "Signature pad stand-in library provider";
		public const int XMin = 0, XMax = 2000, YMin = 0, YMax = 1200;
		public const double WidthInInch = 5.2, HeightInInch = 3.1;
		/// <summary>The ActiveX providers: class ID and description each.</summary>
		public static readonly string[,] Providers =
		{
			{ "{5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E01}", "Signature pad stand-in serial provider" },
			{ "{5B2E61D0-7C3A-4F1B-9E2D-3A6C0B1D2E02}", "Signature pad stand-in USB provider" },
		};
		/// <summary>How long the screen must go without a call before the user touches it.</summary>
		const int Settle = 300;

		static readonly object gate = new object();
		static readonly Queue<Action> own = new Queue<Action>();
		static Thread thread;
		static string script = "";
		static readonly List<string[]> actions = new List<string[]>();
		static int next, devices = 1, lastCall;
		static bool busy;
		static IOpenPad open;

		/// <summary>The guid of the background image that the pad holds.</summary>
		public static Guid ImageID;

		public static int Devices { get { return devices; } }

		/// <summary>Shows one thing on the pad's display.</summary>
		public static void Show(string line)
		{
			lastCall = Environment.TickCount;
			Console.Error.WriteLine("pad: " + line.Replace("\n", "\\n").Replace("\t", "\\t"));
		}

		/// <summary>Reads the script that EPAD_SCRIPT names, unless it is the one being played.</summary>
		public static void Load()
		{
			string path = Environment.GetEnvironmentVariable("EPAD_SCRIPT");
			lock (gate)
			{
				if (thread == null)
				{
					thread = new Thread(Play);
					thread.IsBackground = true;
					thread.Start();
				}
				if (path == script)
					return;
				script = path;
				actions.Clear();
				next = 0;
				devices = 1;
				busy = false;
				open = null;
				ImageID = Guid.Empty;
				foreach (string line in string.IsNullOrEmpty(path) ? new string[0] : File.ReadAllLines(path))
				{
					string[] words = line.Split('#')[0].Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
					if (words.Length == 0)
						continue;
					if (words[0] == "devices")
						devices = int.Parse(words[1]);
					else if (words[0] == "busy")
						busy = true;
					else
						actions.Add(words);
				}
			}
		}

		/// <summary>Opens pad index for a connection; false when no pad is there or it is busy.</summary>
		public static bool Open(IOpenPad pad, int index)
		{
			string failure = index < 0 || index >= devices ? "no pad attached" : busy ? "the pad is busy" : null;
			Show("open " + index + (failure == null ? "" : " failed: " + failure));
			if (failure == null)
				lock (gate)
					open = pad;
			return failure == null;
		}

		public static void Close(IOpenPad pad)
		{
			lock (gate)
				if (open == pad)
					open = null;
			Show("closed");
		}

		/// <summary>The PIN that the user enters on a PIN pad, or null when the script has none for it.</summary>
		public static string TakePin()
		{
			lock (gate)
				return next < actions.Count && actions[next][0] == "pin" ? actions[next++][1] : null;
		}

		/// <summary>
		/// Hands a report to the caller: on the thread that opened the pad when it runs a window
		/// message loop, else on the stand-in's own thread; one at a time, in order.
		/// </summary>
		public static void Post(SynchronizationContext context, Action report)
		{
			if (context != null)
				context.Post(delegate { report(); }, null);
			else
				lock (own)
					own.Enqueue(report);
		}

		/// <summary>The stand-in's own thread: delivers reports and plays the user's actions.</summary>
		static void Play()
		{
			while (true)
			{
				Action report = null;
				lock (own)
					if (own.Count > 0)
						report = own.Dequeue();
				if (report != null)
				{
					report();
					continue;
				}
				lock (gate)
				{
					string[] action = next < actions.Count && open != null ? actions[next] : new string[] { "" };
					if (action[0] == "tap" && Environment.TickCount - lastCall >= Settle && open.Tap(byte.Parse(action[1])))
						next++;
					else if (action[0] == "pen")
					{
						next++;
						open.Pen(int.Parse(action[1]), int.Parse(action[2]), int.Parse(action[3]));
					}
				}
				Thread.Sleep(20);
			}
		}
	}
}
