// Stand-in for the serial-port library (WCSC.Commdrv.CdrvLibNet) that can't be had here: a small
// working replacement with only the members the two examples call. It works on a device file,
// such as a pseudo-terminal made by stubs/null-modem, since Mono's SerialPort can't open those.
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Windows.Forms;

namespace WCSC.Commdrv
{
	public class CdrvLibNet
	{
		public enum CommStatus { CsOK = 0, CsCancelled, CsOpenFailed, CsNotOpen, CsXferFailed }

		public enum FileXferProt { WCP_FILEXFER_ZMODEM }

		private FileStream input;
		private FileStream output;

		/// <summary>
		/// Asks for a device and a baud rate, then opens the device raw with reads that never wait.
		/// </summary>
		public CommStatus OpenComPortDialog(int readBufferSize, int writeBufferSize)
		{
			ComboBox device = new ComboBox();
			ComboBox baud = new ComboBox();
			Button ok = new Button();
			Button cancel = new Button();
			device.Items.AddRange(SerialPort.GetPortNames());
			device.SetBounds(12, 12, 180, 21);
			baud.Items.AddRange(new object[] { "1200", "2400", "4800", "9600", "19200", "38400", "57600", "115200" });
			baud.Text = "9600";
			baud.SetBounds(200, 12, 80, 21);
			ok.Text = "OK";
			ok.DialogResult = DialogResult.OK;
			ok.Location = new Point(124, 48);
			cancel.Text = "Cancel";
			cancel.DialogResult = DialogResult.Cancel;
			cancel.Location = new Point(205, 48);

			using (Form dialog = new Form())
			{
				dialog.Text = "Open Port";
				dialog.FormBorderStyle = FormBorderStyle.FixedDialog;
				dialog.ClientSize = new Size(292, 84);
				dialog.Controls.AddRange(new Control[] { device, baud, ok, cancel });
				dialog.AcceptButton = ok;
				dialog.CancelButton = cancel;
				dialog.ActiveControl = device;
				if (dialog.ShowDialog() != DialogResult.OK)
					return CommStatus.CsCancelled;
				try
				{
					input = new FileStream(device.Text, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, readBufferSize);
					output = new FileStream(device.Text, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, writeBufferSize);
					Process stty = Process.Start(new ProcessStartInfo("stty", "-F \"" + device.Text + "\" raw -echo min 0 time 0 " + baud.Text) { UseShellExecute = false });
					stty.WaitForExit();
					if (stty.ExitCode == 0)
						return CommStatus.CsOK;
				}
				catch (Exception)
				{
				}
			}
			CloseComPort();
			return CommStatus.CsOpenFailed;
		}

		public CommStatus CloseComPort()
		{
			if (input != null)
				input.Close();
			if (output != null)
				output.Close();
			input = null;
			output = null;
			return CommStatus.CsOK;
		}

		public CommStatus PutByte(int value)
		{
			return Write(new byte[] { (byte)value });
		}

		public CommStatus PutString(string text)
		{
			return Write(Encoding.Default.GetBytes(text));
		}

		/// <summary>
		/// Returns up to length bytes that have arrived, 0 when none; never waits.
		/// </summary>
		public int GetPacket(byte[] buffer, int length)
		{
			return input == null ? 0 : input.Read(buffer, 0, length);
		}

		// Not written yet: file transfer is handed on to lrzsz in a later change.
		public CommStatus SendFiles(FileXferProt protocol, string fileName, bool unused)
		{
			return CommStatus.CsXferFailed;
		}

		public CommStatus ReceiveFiles(FileXferProt protocol, string fileName, bool unused)
		{
			return CommStatus.CsXferFailed;
		}

		private CommStatus Write(byte[] bytes)
		{
			if (output == null)
				return CommStatus.CsNotOpen;
			output.Write(bytes, 0, bytes.Length);
			output.Flush();
			return CommStatus.CsOK;
		}
	}
}
