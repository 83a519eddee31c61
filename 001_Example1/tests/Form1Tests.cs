/*
 * Runs Form1 against a null-modem program that links two device files: the form opens one, and the
 * tests use the other as the far end of the cable. Clicking a form button opens a modal dialog
 * that blocks until a WinForms timer answers it from a queue, so each test queues its answer
 * before the click. The timer also records every message box's text, and most tests then check
 * that none appeared. For file transfers, rz or sz runs on the far end and the test compares the
 * bytes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace Example1
{
	// Drives the real Form1 on one end of a stubs/null-modem cable and uses the other end itself.
	public class Form1Tests : IDisposable
	{
		/// <summary>
		/// This is the link the form is given to open; otherLink is the end the tests keep.
		/// </summary>
		private readonly string portLink = Path.GetTempPath() + "example1-tests-port";
		private readonly string otherLink = Path.GetTempPath() + "example1-tests-other";
		private readonly Process nullModem;
		private readonly FileStream other;
		private readonly Form1 form = new Form1();
		private readonly System.Windows.Forms.Timer answerer = new System.Windows.Forms.Timer();
		private readonly Queue<string> answers = new Queue<string>();
		private readonly List<string> messages = new List<string>();

		public Form1Tests()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			// Climbs one folder at a time from the build output until it finds the folder holding
			// stubs/null-modem.
			while (!File.Exists(dir + "/stubs/null-modem"))
				dir = Path.GetDirectoryName(dir.TrimEnd('/'));
			// Removes a link left over from an earlier run, so that WaitFor cannot see it before
			// null-modem has made a new one.
			File.Delete(otherLink);
			nullModem = Process.Start(dir + "/stubs/null-modem", portLink + " " + otherLink);
			WaitFor(() => File.Exists(otherLink));
			// Reads at the other end give up after 2 s, so a byte that never comes fails the test.
			Process.Start("stty", "-F " + otherLink + " min 0 time 20").WaitForExit();
			// A buffer size of 1 makes each read and write go straight to the device instead of
			// waiting in the stream.
			other = new FileStream(otherLink, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);

			// Answers each dialog in turn: a queued text is typed and accepted, null (or nothing
			// queued) presses Escape. What a message box said is kept.
			answerer.Interval = 200;
			answerer.Tick += delegate
			{
				// The newest open form is taken to be the dialog; if it is the main form, no
				// dialog is up and the tick does nothing.
				Form dialog = Application.OpenForms[Application.OpenForms.Count - 1];
				if (dialog == form)
					return;
				// Only a form type that has the non-public msgbox_text field counts as a message
				// box.
				FieldInfo message = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
				if (message != null)
					messages.Add((string)message.GetValue(dialog));
				string text = answers.Count > 0 ? answers.Dequeue() : null;
				if (text != null)
					dialog.ActiveControl.Text = text;
				((IButtonControl)(text == null && dialog.CancelButton != null ? dialog.CancelButton : dialog.AcceptButton)).PerformClick();
			};
			answerer.Start();
			form.Show();
		}

		public void Dispose()
		{
			answerer.Dispose();
			form.Dispose();
			other.Dispose();
			nullModem.Kill();
		}

		private static void WaitFor(Func<bool> done)
		{
			// Gives up after 50 tries of 100 ms, about 5 s, without failing, so the caller's own
			// assert reports the timeout.
			for (int i = 0; i < 50 && !done(); i++)
			{
				Application.DoEvents();
				Thread.Sleep(100);
			}
		}

		private void Click(string name)
		{
			((Button)form.Controls[name]).PerformClick();
		}

		private void AssertOpen(bool open)
		{
			Assert.Equal(open ? "&Close Port" : "&Open Port", form.Controls["OpenClosePort"].Text);
			Assert.Equal(open, form.Controls["ZModemSend"].Enabled);
			Assert.Equal(open, form.Controls["ZModemReceive"].Enabled);
		}

		private void OpenPort()
		{
			answers.Enqueue(portLink);
			Click("OpenClosePort");
			AssertOpen(true);
		}

		// Runs a ZModem program on the other end of the cable, in the given folder.
		private Process OtherEnd(string command, string folder)
		{
			// exec makes the transfer program replace sh, so the returned Process exits when the
			// transfer does; both its input and its output are the far-end link.
			return Process.Start(new ProcessStartInfo("sh", "-c \"exec " + command + " <" + otherLink + " >" + otherLink + "\"") { WorkingDirectory = folder, UseShellExecute = false });
		}

		// A new temporary folder and, when asked, a file in it of a few kilobytes of every byte value.
		private static string NewFolder(string fileName = null)
		{
			string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
			byte[] data = new byte[5000];
			for (int i = 0; i < data.Length; i++)
				data[i] = (byte)(i * 7);
			if (fileName != null)
				File.WriteAllBytes(Path.Combine(folder, fileName), data);
			return folder;
		}

		[Fact]
		public void StartsClosedThenOpensAndClosesThePort()
		{
			AssertOpen(false);
			Assert.Equal("", form.Controls["CommWindow"].Text);
			OpenPort();
			Click("OpenClosePort");
			AssertOpen(false);
			Assert.Empty(messages);
		}

		[Fact]
		public void CancelledPortDialogShowsTheErrorAndLeavesThePortClosed()
		{
			answers.Enqueue(null);
			Click("OpenClosePort");
			Assert.Equal(new[] { "OpenComPortDialog Error == CsCancelled" }, messages);
			AssertOpen(false);
		}

		[Fact]
		public void KeyPressGoesOutAsOneByte()
		{
			OpenPort();
			typeof(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance)
				.Invoke(form.Controls["CommWindow"], new object[] { new KeyPressEventArgs('k') });
			byte[] received = new byte[2];
			// Asking for two bytes lets an extra byte sent with the key show up as a count of 2.
			Assert.Equal(1, other.Read(received, 0, 2));
			Assert.Equal((byte)'k', received[0]);
		}

		[Fact]
		public void ReceivedBytesShowAsTextAfterATick()
		{
			OpenPort();
			// Sends A, CR LF and a bell; the form is expected to show the bell as a dot on a new
			// line.
			other.Write(new byte[] { 0x41, 0x0d, 0x0a, 0x07 }, 0, 4);
			other.Flush();
			WaitFor(() => form.Controls["CommWindow"].Text != "");
			Assert.Equal(new[] { "A", "." }, ((TextBox)form.Controls["CommWindow"]).Lines);
		}

		[Fact]
		public void ZmodemSendPutsTheChosenFileAtTheOtherEnd()
		{
			string sent = NewFolder("sent.bin");
			string received = NewFolder();
			OpenPort();
			Process rz = OtherEnd("rz", received);
			answers.Enqueue(Path.Combine(sent, "sent.bin"));
			Click("ZModemSend");
			rz.WaitForExit();
			Assert.Empty(messages);
			Assert.Equal(File.ReadAllBytes(Path.Combine(sent, "sent.bin")), File.ReadAllBytes(Path.Combine(received, "sent.bin")));
			AssertOpen(true);
		}

		[Fact]
		public void ZmodemReceiveSavesTheOtherEndsFileInTheChosenFolder()
		{
			string sent = NewFolder("sent.bin");
			string received = NewFolder();
			OpenPort();
			Process sz = OtherEnd("sz sent.bin", sent);
			answers.Enqueue(received);
			Click("ZModemReceive");
			sz.WaitForExit();
			Assert.Empty(messages);
			Assert.Equal(File.ReadAllBytes(Path.Combine(sent, "sent.bin")), File.ReadAllBytes(Path.Combine(received, "sent.bin")));
		}

		[Fact]
		public void CancelledFileDialogsTransferNothing()
		{
			OpenPort();
			answers.Enqueue(null);
			Click("ZModemSend");
			answers.Enqueue(null);
			Click("ZModemReceive");
			// With nothing sent, the read returns 0 after the 2 s time-out set in the constructor.
			Assert.Equal(0, other.Read(new byte[1], 0, 1));
			Assert.Empty(messages);
			AssertOpen(true);
		}
	}
}
