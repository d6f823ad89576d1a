using System;
using System.Windows.Forms;

namespace ePad_VisionDemo
{
	/// <summary>
	/// The start: runs ePadVisDemo with the agreement, compliance and affirmation texts of the
	/// command line in a host window, and prints Status.
	/// </summary>
	public class Program
	{
		[STAThread]
		public static void Main(string[] args)
		{
			ePadVisDemo demo = new ePadVisDemo();
			demo.AgreeText = args[0];
			demo.CompliText = args[1];
			demo.AffirmText = args[2];
			Run(demo);
			Console.WriteLine("Status: " + demo.Status);
		}

		/// <summary>
		/// Shows the host window, whose closing sets m_hCloseFormEvent, runs Start, which pumps the
		/// window's messages while it waits, and closes the window when Start returns.
		/// </summary>
		public static void Run(ePadVisDemo demo)
		{
			Form host = new Form();
			host.Text = "ePad-vision Compliance Text Demo";
			host.FormClosed += delegate { Win32.SetEvent(demo.m_hCloseFormEvent); };
			host.Show();
			demo.Start();
			host.Close();
		}
	}
}
