/*
 * Runs ePadVisDemo end to end through Program against the scripted pad, and checks what happened.
 * Run writes a user script to a new temp file and names it in EPAD_SCRIPT. It captures the pad's
 * display lines from standard error and Program's output from standard out. A Windows Forms timer
 * closes message boxes and the host window while Start pumps messages. Each test then checks the
 * display with Shown, which finds lines in order, and reads Status, the captured message or the
 * title. Console redirection and the environment variable are process-wide, so tests run one at a
 * time.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using ePad_VisionDemo;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Runs ePadVisDemo as Program joins it, with a script as the pad's user, and reads what the pad
/// showed (its lines on standard error), the message boxes and Status.
/// </summary>
public class DemoTests
{
	/// <summary>
	/// Only the tail of the cancellation text, so it matches after any thank-you prefix.
	/// </summary>
	const string Cancelled = "The transaction has been cancelled.";
	/// <summary>
	/// Set only when Run builds the demo itself; the Main path leaves it as it was.
	/// </summary>
	ePadVisDemo demo;
	/// <summary>
	/// Every display line of the last Run, kept even when the run throws.
	/// </summary>
	string pad;
	/// <summary>
	/// Text of the last message box that the watcher closed.
	/// </summary>
	string message;
	/// <summary>
	/// Caption of the last ordinary form the watcher saw.
	/// </summary>
	string title;

	/// <summary>
	/// Runs the flow (through Main when args are given). A window watcher closes each message box,
	/// keeping its text, closes the host window on its next look once the pad shows closeAt, and
	/// fails a run that hangs.
	/// </summary>
	string Run(string script, string agree = "Agreement.", string closeAt = null, string[] args = null, Action<string> look = null)
	{
		// A new path each call makes the pad reload and reset its script, even within one test.
		string path = Path.GetTempFileName();
		File.WriteAllText(path, script);
		Environment.SetEnvironmentVariable("EPAD_SCRIPT", path);
		StringWriter lines = new StringWriter(), output = new StringWriter();
		TextWriter error = Console.Error, stdout = Console.Out;
		// Synchronized because the pad writes from its own background thread as well as the UI
		// thread.
		Console.SetError(TextWriter.Synchronized(lines));
		Console.SetOut(output);
		int started = Environment.TickCount;
		bool seen = false;
		// A Forms timer ticks on the UI thread, so it runs inside the message pumping of Start and
		// may close forms there.
		Timer watcher = new Timer { Interval = 400 };
		watcher.Tick += delegate
		{
			// Throws with the display so far as its message.
			if (Environment.TickCount - started > 60000)
				throw new TimeoutException(lines.ToString());
			if (look != null)
				look(lines.ToString());
			foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
			{
				// A form with a private msgbox_text instance field is taken to be a message box.
				FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
				if (text != null)
				{
					message = (string)text.GetValue(form);
					form.Close();
					continue;
				}
				title = form.Text;
				// seen comes from the previous tick, so the host closes one tick, about 400 ms,
				// after closeAt shows.
				if (seen)
					form.Close();
				seen = closeAt != null && lines.ToString().Contains(closeAt);
			}
		};
		watcher.Start();
		try
		{
			if (args != null)
				Program.Main(args);
			else
			{
				demo = new ePadVisDemo { AgreeText = agree, CompliText = "Compliance.", AffirmText = "Affirmation." };
				Program.Run(demo);
			}
		}
		finally
		{
			watcher.Dispose();
			Console.SetError(error);
			Console.SetOut(stdout);
			// Taken in finally so Shown still works after a run that throws.
			pad = lines.ToString();
		}
		// Empty unless Main ran, since only Main prints Status.
		return output.ToString();
	}

	/// <summary>Asserts that the pad showed these lines in this order.</summary>
	void Shown(params string[] expected)
	{
		int at = 0;
		foreach (string line in expected)
		{
			// Searching from the end of the previous match enforces order: after "tap 3" is found
			// at 100, "tap 5" is sought from 105.
			int found = pad.IndexOf(line, at);
			Assert.True(found >= 0, "pad did not show \"" + line + "\" after position " + at + ":\n" + pad);
			at = found + line.Length;
		}
	}

	[Fact]
	public void StartSetsUpThePadAndOptingOutCancels()
	{
		string output = Run("tap 3\ntap 5\ntap 2\n", args: new[] { "Agreement.", "Compliance.", "Affirmation." });

		Assert.Equal("ePad-vision Compliance Text Demo", title);
		Shown("pad: open 0", "screen saver stopped",
			"custom background image 90ee1718-3a66-4aeb-87d4-f44885cdf7b1 of 9062 bytes at 0,60 480x150",
			"widget 2 RadioButton", "widget 3 RadioButton \"Opt-out\"", "widget 4 RadioButton", "widget 5 Button \"OK\"",
			"tap 3", "tap 5", "widget 1 Text \"Thank you for your patronage. " + Cancelled, "tap 2", "pad: closed");
		// Main prints the Status line, False after opting out.
		Assert.Equal("Status: False", output.Trim());
	}

	[Fact]
	public void AcceptedSigningCutsTheAgreementClearsInkAndCompletes()
	{
		// Remove(940) keeps the first 940 characters, the text the screen must show; the check
		// below proves the 941-character prefix never appears whole.
		string agreement = new string('a', 1000);
		// The two pen samples with pressure 1 are inked and the one with pressure 0 is not, so the
		// first Clear reports 0 samples and the second reports 2.
		Run("tap 5\ntap 13\ntap 15\ntap 4\ntap 2\ntap 45\npen 100 100 1\npen 300 200 1\npen 300 200 0\ntap 45\ntap 47\ntap 2\n", agreement);

		Shown("tap 5", "widget 13 CheckButton", "widget 14 CheckButton", "widget 15 Button \"Proceed\"", "tap 13", "tap 15",
			"widget 1 Text \"" + agreement.Remove(940) + "\"", "widget 3 Button \"Disagree\"", "widget 4 Button \"Agree\"", "tap 4",
			"widget 1 Text \"Compliance.\"", "widget 2 Button \"Accept\"", "widget 3 Button \"Decline\"", "tap 2",
			"widget 41 Text \"Affirmation.\"", "widget 45 Button \"Clear\"", "widget 46 Button \"Cancel\"", "widget 47 Button \"OK\"",
			"custom background image on", "ink on at 0,60 480x150", "tap 45", "ink cleared (0 samples)",
			"pen 300 200 1 inked", "tap 45", "ink cleared (2 samples)", "tap 47",
			"widget 1 Text \"Thank you for your business. Your transaction is complete.\"", "tap 2", "pad: closed");
		Assert.DoesNotContain("\"" + agreement.Remove(941) + "\"", pad);
		Assert.True(demo.Status);
	}

	[Fact]
	public void PinIsVerifiedThenTheChecklistFollowsAndNoPinFails()
	{
		// The pin line is consumed when the PIN pad is displayed and supplies the entered PIN.
		Run("tap 4\ntap 5\npin 1234\ntap 2\ntap 13\ntap 15\ntap 3\ntap 2\n");

		Assert.Contains("<PinPad", demo.XmlString);
		Shown("tap 4", "tap 5", "PIN pad \"Please enter your PIN\" keys 1 2 3 4 5 6 7 8 9 Clear 0 Enter, timeout 40", "PIN 1234",
			"widget 1 Text \"Please verify the pin number you entered, pressed OK to continue\\n\\n\\n\\t1234\"", "tap 2",
			"all widgets removed (2)", "widget 11 Text", "tap 13", "tap 15", "widget 1 Text \"Agreement.\"");
		Assert.False(demo.Status);

		// Without a pin line there is no PIN to take, so the pad reports a timeout.
		Run("tap 4\ntap 5\ntap 2\n");

		Shown("PIN pad timed out, no PIN entered",
			"widget 1 Text \"Pinpad operation cancelled or timeout.", "tap 2", "pad: closed");
		Assert.DoesNotContain("widget 11", pad);
		Assert.False(demo.Status);
	}

	[Fact]
	public void ProceedBeforeTheReviewBoxShowsTheReminderUntilItIsTicked()
	{
		Run("tap 5\ntap 15\ntap 13\ntap 15\ntap 3\ntap 2\n");

		Shown("tap 15", "widget 16 Text \"Please review the agreement and check the appropriate box when ready.\"",
			"tap 13", "widget 16 deleted", "tap 15", "widget 1 Text \"Agreement.\"", "tap 3", Cancelled);
	}

	[Theory]
	[InlineData("tap 3\n", "tap 3")]
	[InlineData("tap 4\ntap 3\n", "widget 3 Button \"Decline\"")]
	[InlineData("tap 4\ntap 2\ntap 46\n", "tap 46")]
	public void EachDeclineLeadsToTheCancelledText(string decline, string declinedAt)
	{
		Run("tap 5\ntap 13\ntap 15\n" + decline + "tap 2\n");

		Shown("widget 1 Text \"Agreement.\"", declinedAt, Cancelled, "tap 2", "pad: closed");
		Assert.False(demo.Status);
	}

	[Fact]
	public void ClosingTheHostWindowCancelsTheFlow()
	{
		// The watcher closes the host window one tick after the Agree button appears.
		Run("tap 5\ntap 13\ntap 15\ntap 2\n", closeAt: "widget 4 Button \"Agree\"");

		Shown("widget 4 Button \"Agree\"", Cancelled, "tap 2", "pad: closed");
		Assert.False(demo.Status);

		Run("tap 5\ntap 2\n", closeAt: "widget 15 Button \"Proceed\"");

		Shown("widget 15 Button \"Proceed\"", Cancelled, "tap 2", "pad: closed");
		Assert.False(demo.Status);

		// On the first screen the cancelled text's OK (2) is also a radio there, so the pad's user
		// cannot be scripted past it: a second close event ends its wait.
		Run("", closeAt: "widget 5 Button \"OK\"", look: lines =>
		{
			// The look callback runs on every tick; once the cancelled text shows, the close event
			// is set a second time.
			if (lines.Contains(Cancelled))
				Win32.SetEvent(demo.m_hCloseFormEvent);
		});

		Shown("widget 5 Button \"OK\"", Cancelled, "pad: closed");
		Assert.DoesNotContain("widget 11", pad);
		Assert.False(demo.Status);
	}

	[Fact]
	public void AScreenThatThrowsStillClosesThePadAndSignalsDone()
	{
		Assert.Throws<NullReferenceException>(() => Run("tap 5\ntap 13\ntap 15\n", agree: null));
		// Start threw before host.Close ran, so the host window is still open.
		foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
			form.Close();

		Shown("tap 15", "pad: closed");
		// The wait returns index 0 when the done event is set; otherwise it returns 1, the count,
		// after a 20 ms slice.
		Assert.Equal(0, Win32.MsgWaitForMultipleObjects(1, new[] { demo.m_DoneEvent }, false, Win32.INFINITE, 0x4FF));
	}

	[Theory]
	[InlineData("devices 0\n", "No ePad-vision Device found, please plug-in ePad-vision device and try again")]
	[InlineData("busy\n", "ePad-vision device open failed.")]
	public void NoPadOrABusyPadShowsTheMessageAndEnds(string script, string expected)
	{
		Run(script);

		Assert.Equal(expected, message);
		// No widget is created when the pad cannot be opened.
		Assert.DoesNotContain("widget", pad);
		Assert.False(demo.Status);
	}
}
