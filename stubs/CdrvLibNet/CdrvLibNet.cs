// Stand-in for the serial-port library (WCSC.Commdrv.CdrvLibNet) that can't be had here: a small
// working replacement with only the members the two examples call. It works on a device file,
// such as a pseudo-terminal made by stubs/null-modem, since Mono's SerialPort can't open those.
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Threading;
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

		/// <summary>
		/// Sends the file by ZModem, handed on to lrzsz's sz.
		/// </summary>
		public CommStatus SendFiles(FileXferProt protocol, string fileName, bool unused)
		{
			return Transfer(new ProcessStartInfo("sz", "\"" + fileName + "\""));
		}

		/// <summary>
		/// Receives by ZModem with lrzsz's rz into the named folder, or the folder the named file is
		/// in (the current folder for an empty name); files keep the names the sender gives.
		/// </summary>
		public CommStatus ReceiveFiles(FileXferProt protocol, string fileName, bool unused)
		{
			string folder = fileName == "" || Directory.Exists(fileName) ? fileName : Path.GetDirectoryName(fileName);
			return Transfer(new ProcessStartInfo("rz") { WorkingDirectory = folder });
		}

		/// <summary>
		/// Runs the transfer program, pumping bytes both ways between it and the port until it exits.
		/// </summary>
		private CommStatus Transfer(ProcessStartInfo start)
		{
			if (output == null)
				return CommStatus.CsNotOpen;
			start.UseShellExecute = false;
			start.RedirectStandardInput = true;
			start.RedirectStandardOutput = true;
			Process process;
			try
			{
				process = Process.Start(start);
			}
			catch (Exception)
			{
				return CommStatus.CsXferFailed;
			}
			using (process)
			{
				Stream toProcess = process.StandardInput.BaseStream;
				Thread toPort = new Thread(() => Pump(process.StandardOutput.BaseStream, output));
				toPort.Start();
				byte[] buffer = new byte[4096];
				int count;
				try
				{
					while (!process.HasExited)
					{
						if ((count = GetPacket(buffer, buffer.Length)) == 0)
							Thread.Sleep(10);
						else
						{
							toProcess.Write(buffer, 0, count);
							toProcess.Flush();
						}
					}
				}
				catch (IOException)
				{
					// The program has gone, or the port failed; its exit code gives the result.
				}
				process.WaitForExit();
				toPort.Join();
				return process.ExitCode == 0 ? CommStatus.CsOK : CommStatus.CsXferFailed;
			}
		}

		/// <summary>
		/// Copies until the source ends, flushing each chunk; a write that fails ends it too.
		/// </summary>
		private static void Pump(Stream from, Stream to)
		{
			byte[] buffer = new byte[4096];
			int count;
			try
			{
				while ((count = from.Read(buffer, 0, buffer.Length)) > 0)
				{
					to.Write(buffer, 0, count);
					to.Flush();
				}
			}
			catch (IOException)
			{
			}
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
