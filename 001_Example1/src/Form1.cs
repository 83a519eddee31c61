/*
 * Drives one serial port through a CdrvLibNet object from a Windows Forms window. A toggle button
 * opens the port through the library's own dialog and later closes it. Keys typed in the read-only
 * text box go out to the port, and a timer polls for incoming bytes and shows them as text. The
 * Zmodem buttons are enabled only while the port is open; each picks a file, then runs the
 * transfer with every button and the timer off until the call returns.
 */
using System;
using System.IO;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using WCSC.Commdrv;

namespace Example1
{
	public class Form1 : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Button OpenClosePort;
		private System.Windows.Forms.TextBox CommWindow;
		private System.Windows.Forms.Timer CommWindowTimer;

		private CdrvLibNet	Port = new CdrvLibNet();
		private System.Windows.Forms.Button ZModemSend;
		private System.Windows.Forms.Button ZModemReceive;
		private System.ComponentModel.IContainer components;


		public Form1()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.OpenClosePort = new System.Windows.Forms.Button();
			this.CommWindow = new System.Windows.Forms.TextBox();
			this.CommWindowTimer = new System.Windows.Forms.Timer(this.components);
			this.ZModemSend = new System.Windows.Forms.Button();
			this.ZModemReceive = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// OpenClosePort
			// 
			this.OpenClosePort.Location = new System.Drawing.Point(32, 104);
			this.OpenClosePort.Name = "OpenClosePort";
			this.OpenClosePort.Size = new System.Drawing.Size(152, 32);
			this.OpenClosePort.TabIndex = 0;
			this.OpenClosePort.TabStop = false;
			this.OpenClosePort.Text = "&Open Port";
			this.OpenClosePort.Click += new System.EventHandler(this.OpenClose_Click);
			// 
			// CommWindow
			// 
			this.CommWindow.AcceptsReturn = true;
			this.CommWindow.AcceptsTab = true;
			this.CommWindow.Font = new System.Drawing.Font("Courier New", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.CommWindow.Location = new System.Drawing.Point(24, 144);
			this.CommWindow.Multiline = true;
			this.CommWindow.Name = "CommWindow";
			this.CommWindow.ReadOnly = true;
			this.CommWindow.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.CommWindow.Size = new System.Drawing.Size(608, 336);
			this.CommWindow.TabIndex = 3;
			this.CommWindow.Text = "";
			this.CommWindow.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.CommWindow_KeyPress);
			this.CommWindow.TextChanged += new System.EventHandler(this.CommWindow_TextChanged);
			// 
			// CommWindowTimer
			// 
			this.CommWindowTimer.Tick += new System.EventHandler(this.CommWindowTimer_Tick);
			// 
			// ZModemSend
			// 
			this.ZModemSend.Enabled = false;
			this.ZModemSend.Location = new System.Drawing.Point(256, 104);
			this.ZModemSend.Name = "ZModemSend";
			this.ZModemSend.Size = new System.Drawing.Size(152, 32);
			this.ZModemSend.TabIndex = 1;
			this.ZModemSend.TabStop = false;
			this.ZModemSend.Text = "Zmodem Send";
			this.ZModemSend.Click += new System.EventHandler(this.ZModemSend_Click);
			// 
			// ZModemReceive
			// 
			this.ZModemReceive.Enabled = false;
			this.ZModemReceive.Location = new System.Drawing.Point(480, 104);
			this.ZModemReceive.Name = "ZModemReceive";
			this.ZModemReceive.Size = new System.Drawing.Size(152, 32);
			this.ZModemReceive.TabIndex = 2;
			this.ZModemReceive.TabStop = false;
			this.ZModemReceive.Text = "Zmodem Receive";
			this.ZModemReceive.Click += new System.EventHandler(this.ZModemReceive_Click);
			// 
			// Form1
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(656, 502);
			this.Controls.Add(this.ZModemReceive);
			this.Controls.Add(this.ZModemSend);
			this.Controls.Add(this.CommWindow);
			this.Controls.Add(this.OpenClosePort);
			this.Name = "Form1";
			this.Text = "Example1Form";
			this.Load += new System.EventHandler(this.Form1_Load);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main() 
		{
			Application.Run(new Form1());
		}

		private void OpenClose_Click(object sender, System.EventArgs e)
		{
			CdrvLibNet.CommStatus eCode;

			// The caption is the only record of whether the port is open, so changing this text
			// without changing the literal here breaks the toggle.
			if (OpenClosePort.Text == "&Open Port")
			{
				if ((eCode = Port.OpenComPortDialog ( 1024, 1024)) != CdrvLibNet.CommStatus.CsOK)
				{
					MessageBox.Show("OpenComPortDialog Error == " + eCode);
				}
				else
				{
					OpenClosePort.Text	= "&Close Port";
					CommWindowTimer.Enabled = true;
					ZModemSend.Enabled = true; 
					ZModemReceive.Enabled = true;
				}
			}
			else
			{
				// The timer and transfer buttons go off before the close call, so no tick polls
				// the port while it is shutting down.
				CommWindowTimer.Enabled = false;
				ZModemSend.Enabled = false; 
				ZModemReceive.Enabled = false;

				if ((eCode = Port.CloseComPort()) != CdrvLibNet.CommStatus.CsOK)
				{
					MessageBox.Show("CloseComPortDialog Error == " + eCode);
				}
				else
				{
					OpenClosePort.Text	= "&Open Port";
				}
			}
		}

		private void Form1_Load(object sender, System.EventArgs e)
		{
		}

		private void CommWindow_TextChanged(object sender, System.EventArgs e)
		{
		}

		private void CommWindow_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
		{
			// The box is read-only, so typed characters are not shown locally; only what comes
			// back from the port appears.
			Port.PutByte(e.KeyChar);
		}

		private void CommWindowTimer_Tick(object sender, System.EventArgs e)
		{
			// Each tick reads at most 81 bytes; anything beyond that waits for later ticks.
			byte[]	aBuf = new byte[81];
			int 	nCount;
			if ((nCount = Port.GetPacket ( aBuf, aBuf.Length)) > 0)
			{
				string text = "";
				for(int i=0;i<nCount;i++)
				{
					// Printable ASCII is kept, CR becomes CRLF for the text box, LF is dropped so
					// line breaks are not doubled, and anything else shows as a dot: bytes 'A',
					// 0x0D, 0x0A, 0x07 give "A\r\n.".
					if((aBuf[i] >= 0x20) && (aBuf[i] <= 0x7e))
						text += (char)aBuf[i];
					else if (aBuf[i] == 0x0d)
						text += "\r\n";
					else if (aBuf[i] != 0x0a)
						text += '.';
				}
				CommWindow.SelectionStart = CommWindow.Text.Length;
				CommWindow.SelectionLength = 0;
				CommWindow.AppendText(text);
			}
		}

		private void ZModemSend_Click(object sender, System.EventArgs e)
		{
			OpenFileDialog cFileDlg	= new OpenFileDialog();
			cFileDlg.ShowDialog();
			// An empty name means the dialog was cancelled.
			if (cFileDlg.FileName == "")
				return;
			ZModemSend.Enabled = false;
			ZModemReceive.Enabled = false;
			OpenClosePort.Enabled = false;
			CommWindowTimer.Enabled = false;
			
			CdrvLibNet.CommStatus	eStatus;
			if ((eStatus = Port.SendFiles ( CdrvLibNet.FileXferProt.WCP_FILEXFER_ZMODEM, cFileDlg.FileName, true)) != CdrvLibNet.CommStatus.CsOK)
			{
				MessageBox.Show ("Send File Transfer Error =>" + eStatus);
			}

			// Controls and polling come back whether the transfer succeeded or failed.
			ZModemSend.Enabled = true;
			ZModemReceive.Enabled = true;
			OpenClosePort.Enabled = true;
			CommWindowTimer.Enabled = true;
			
		}

		private void ZModemReceive_Click(object sender, System.EventArgs e)
		{
			SaveFileDialog cFileDlg	= new SaveFileDialog();
			cFileDlg.ValidateNames = false;
			cFileDlg.ShowDialog();
			// An empty name means the dialog was cancelled, so nothing is locked or received.
			if (cFileDlg.FileName == "")
				return;
			ZModemSend.Enabled = false;
			ZModemReceive.Enabled = false;
			OpenClosePort.Enabled = false;
			CommWindowTimer.Enabled = false;

			
			CdrvLibNet.CommStatus	eStatus;
			if ((eStatus = Port.ReceiveFiles ( CdrvLibNet.FileXferProt.WCP_FILEXFER_ZMODEM, cFileDlg.FileName, true)) != CdrvLibNet.CommStatus.CsOK)
			{
				MessageBox.Show ("Receive File Transfer Error =>" + eStatus);
			}

			ZModemSend.Enabled = true;
			ZModemReceive.Enabled = true;
			OpenClosePort.Enabled = true;
			CommWindowTimer.Enabled = true;
		}


	}
}
