/*
 * Sends one image file between two copies of this form over UDP with a two-step handshake, and
 * shows the image that arrives. The sender picks a file and sends its name to the target IP and
 * port given in TextBox2 and TextBox3. The receiver's listener thread shows that name in Label5
 * and answers "OK". When the sender's own listener gets "OK", it reads the path kept in TextBox4
 * and sends the whole file as one datagram, which the receiver saves under the name held in Label5
 * and then displays. Both sides therefore need their listener running, each target must be the
 * other side's listening port, and the name must arrive before the data.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using PassImage.My;

namespace PassImage
{
    [DesignerGenerated]
    public class Form1 : Form
    {
        private IContainer components;

        [AccessedThroughProperty("Label3")]
        private Label _Label3;

        [AccessedThroughProperty("TextBox4")]
        private TextBox _TextBox4;

        [AccessedThroughProperty("Button2")]
        private Button _Button2;

        [AccessedThroughProperty("Label2")]
        private Label _Label2;

        [AccessedThroughProperty("Label1")]
        private Label _Label1;

        [AccessedThroughProperty("TextBox3")]
        private TextBox _TextBox3;

        [AccessedThroughProperty("TextBox2")]
        private TextBox _TextBox2;

        [AccessedThroughProperty("Button1")]
        private Button _Button1;

        [AccessedThroughProperty("Label4")]
        private Label _Label4;

        [AccessedThroughProperty("TextBox1")]
        private TextBox _TextBox1;

        [AccessedThroughProperty("OpenFileDialog1")]
        private OpenFileDialog _OpenFileDialog1;

        [AccessedThroughProperty("PictureBox1")]
        private PictureBox _PictureBox1;

        [AccessedThroughProperty("Label5")]
        private Label _Label5;

        /// <summary>
        /// Listening socket, created by Listen on the worker thread and closed when the form
        /// closes; it stays null until receiving is started.
        /// </summary>
        private UdpClient U;
        /// <summary>
        /// Worker thread running Listen; it stays null until Button1 is clicked.
        /// </summary>
        private Thread Th;

        [DebuggerNonUserCode]
        public Form1()
        {
            // Load only appends this machine's IPv4 address to the title, which shows the peer
            // what to type as its target IP.
            base.FormClosing += new FormClosingEventHandler(this.Form1_FormClosing);
            base.Load += new EventHandler(this.Form1_Load);
            InitializeComponent();
        }

        [DebuggerNonUserCode]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && (components != null))
                    components.Dispose();
            }
            finally { base.Dispose(disposing); }
        }

        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            Label3 = new Label();
            TextBox4 = new TextBox();
            Button2 = new Button();
            Label2 = new Label();
            Label1 = new Label();
            TextBox3 = new TextBox();
            TextBox2 = new TextBox();
            Button1 = new Button();
            Label4 = new Label();
            TextBox1 = new TextBox();
            OpenFileDialog1 = new OpenFileDialog();
            PictureBox1 = new PictureBox();
            Label5 = new Label();
            ((ISupportInitialize)(PictureBox1)).BeginInit();
            SuspendLayout();
            //
            // Label3
            //
            Label3.AutoSize = true;
            Label3.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            Label3.Location = new Point(28, 91);
            Label3.Name = "Label3";
            Label3.Size = new Size(59, 13);
            Label3.TabIndex = 34;
            Label3.Text = "傳送影像";
            Label3.TextAlign = ContentAlignment.MiddleRight;
            //
            // TextBox4
            //
            TextBox4.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            TextBox4.Location = new Point(92, 86);
            TextBox4.Name = "TextBox4";
            TextBox4.Size = new Size(352, 23);
            TextBox4.TabIndex = 30;
            //
            // Button2
            //
            Button2.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            Button2.Location = new Point(459, 85);
            Button2.Name = "Button2";
            Button2.Size = new Size(82, 24);
            Button2.TabIndex = 31;
            Button2.Text = "選檔傳送";
            //
            // Label2
            //
            Label2.AutoSize = true;
            Label2.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            Label2.Location = new Point(278, 50);
            Label2.Name = "Label2";
            Label2.Size = new Size(53, 13);
            Label2.TabIndex = 33;
            Label2.Text = "目標Port";
            Label2.TextAlign = ContentAlignment.MiddleRight;
            //
            // Label1
            //
            Label1.AutoSize = true;
            Label1.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            Label1.Location = new Point(33, 50);
            Label1.Name = "Label1";
            Label1.Size = new Size(44, 13);
            Label1.TabIndex = 32;
            Label1.Text = "目標IP";
            Label1.TextAlign = ContentAlignment.MiddleRight;
            //
            // TextBox3
            //
            TextBox3.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            TextBox3.Location = new Point(337, 45);
            TextBox3.Name = "TextBox3";
            TextBox3.Size = new Size(88, 23);
            TextBox3.TabIndex = 29;
            //
            // TextBox2
            //
            TextBox2.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            TextBox2.Location = new Point(92, 45);
            TextBox2.Name = "TextBox2";
            TextBox2.Size = new Size(152, 23);
            TextBox2.TabIndex = 28;
            //
            // Button1
            //
            Button1.Location = new Point(197, 9);
            Button1.Name = "Button1";
            Button1.Size = new Size(75, 23);
            Button1.TabIndex = 42;
            Button1.Text = "啟動接收";
            Button1.UseVisualStyleBackColor = true;
            //
            // Label4
            //
            Label4.AutoSize = true;
            Label4.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            Label4.Location = new Point(33, 16);
            Label4.Name = "Label4";
            Label4.Size = new Size(53, 13);
            Label4.TabIndex = 44;
            Label4.Text = "接聽Port";
            Label4.TextAlign = ContentAlignment.MiddleRight;
            //
            // TextBox1
            //
            TextBox1.Font = new Font("新細明體", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 136);
            TextBox1.Location = new Point(92, 11);
            TextBox1.Name = "TextBox1";
            TextBox1.Size = new Size(88, 23);
            TextBox1.TabIndex = 43;
            TextBox1.Text = "2012";
            //
            // OpenFileDialog1
            //
            OpenFileDialog1.FileName = "OpenFileDialog1";
            //
            // PictureBox1
            //
            PictureBox1.Location = new Point(31, 143);
            PictureBox1.Name = "PictureBox1";
            PictureBox1.Size = new Size(100, 50);
            PictureBox1.SizeMode = PictureBoxSizeMode.AutoSize;
            PictureBox1.TabIndex = 45;
            PictureBox1.TabStop = false;
            //
            // Label5
            //
            Label5.AutoSize = true;
            Label5.Location = new Point(34, 128);
            Label5.Name = "Label5";
            Label5.Size = new Size(37, 12);
            Label5.TabIndex = 46;
            Label5.Text = "Label5";
            //
            // Form1
            //
            AutoScaleDimensions = new SizeF(6f, 12f);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(579, 451);
            Controls.Add(this.Label5);
            Controls.Add(this.PictureBox1);
            Controls.Add(this.Label4);
            Controls.Add(this.TextBox1);
            Controls.Add(this.Button1);
            Controls.Add(this.Label3);
            Controls.Add(this.TextBox4);
            Controls.Add(this.Button2);
            Controls.Add(this.Label2);
            Controls.Add(this.Label1);
            Controls.Add(this.TextBox3);
            Controls.Add(this.TextBox2);
            Name = "Form1";
            Text = "UDP 傳影像程式";
            ((ISupportInitialize)(PictureBox1)).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        internal virtual Label Label3
        {
            [DebuggerNonUserCode]
            get => _Label3;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _Label3 = value;
        }

        internal virtual TextBox TextBox4
        {
            [DebuggerNonUserCode]
            get => _TextBox4;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _TextBox4 = value;
        }

        internal virtual Button Button2
        {
            [DebuggerNonUserCode]
            get => _Button2;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                // Unhooking from the old control and hooking to the new one keeps the Click
                // handler with whichever button is assigned, so the assignment in
                // InitializeComponent is what wires the click. Removal works because delegates
                // with the same target and method compare equal.
                var handler = new EventHandler(this.Button2_Click);
                if (_Button2 != null) _Button2.Click -= handler;
                _Button2 = value;
                if (_Button2 != null) _Button2.Click += handler;
            }
        }

        internal virtual Label Label2
        {
            [DebuggerNonUserCode]
            get => _Label2;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _Label2 = value;
        }

        internal virtual Label Label1
        {
            [DebuggerNonUserCode]
            get => _Label1;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _Label1 = value;
        }

        internal virtual TextBox TextBox3
        {
            [DebuggerNonUserCode]
            get => _TextBox3;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _TextBox3 = value;
        }

        internal virtual TextBox TextBox2
        {
            [DebuggerNonUserCode]
            get => _TextBox2;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _TextBox2 = value;
        }

        internal virtual Button Button1
        {
            [DebuggerNonUserCode]
            get => _Button1;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                var handler = new EventHandler(this.Button1_Click);
                if (_Button1 != null) _Button1.Click -= handler;
                _Button1 = value;
                if (_Button1 != null) _Button1.Click += handler;
            }
        }

        internal virtual Label Label4
        {
            [DebuggerNonUserCode]
            get => _Label4;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _Label4 = value;
        }

        internal virtual TextBox TextBox1
        {
            [DebuggerNonUserCode]
            get => _TextBox1;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _TextBox1 = value;
        }

        internal virtual OpenFileDialog OpenFileDialog1
        {
            [DebuggerNonUserCode]
            get => _OpenFileDialog1;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _OpenFileDialog1 = value;
        }

        internal virtual PictureBox PictureBox1
        {
            [DebuggerNonUserCode]
            get => _PictureBox1;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _PictureBox1 = value;
        }

        internal virtual Label Label5
        {
            [DebuggerNonUserCode]
            get => _Label5;
            [DebuggerNonUserCode, MethodImpl(MethodImplOptions.Synchronized)]
            set => _Label5 = value;
        }

        private void Button1_Click(object sender, EventArgs e)
        {
            // This turns off WinForms cross-thread checks, so Listen can read TextBox1, TextBox4
            // and Label5 from its own thread.
            CheckForIllegalCrossThreadCalls = false;
            Th = new Thread(new ThreadStart(this.Listen));
            Th.Start();
            // Disabling the button allows only one listener thread and one socket bound to the
            // port.
            Button1.Enabled = false;
        }

        private void Listen()
        {
            int port = Conversions.ToInteger(TextBox1.Text);
            U = new UdpClient(port);
            // Receive overwrites this endpoint with each sender's address, so the initial value
            // does not filter anything. Replies still go to the target set in the text boxes. If
            // MyIP finds no IPv4 address it returns "", and Parse throws on that.
            IPEndPoint remote = new IPEndPoint(IPAddress.Parse(MyIP()), port);
            while (true)
            {
                byte[] bytes = U.Receive(ref remote);
                // Length alone separates the two kinds of datagram: under 255 bytes is text (a
                // file name or "OK"), and 255 bytes or more is image data.
                if (bytes.Length < 255)
                {
                    var message = Encoding.Default.GetString(bytes);
                    if (message == "OK")
                    {
                        // "OK" answers an earlier name announcement, so TextBox4 must still hold
                        // the path that Button2 stored.
                        bytes = MyProject.Computer.FileSystem.ReadAllBytes(TextBox4.Text);
                        Send(bytes);
                    }
                    else
                    {
                        // Invoke runs on the UI thread and waits, so Label5 already holds the name
                        // before the "OK" reply goes out and the image data can come back.
                        Invoke((MethodInvoker)(() => Label5.Text = message));
                        Send(Encoding.Default.GetBytes("OK"));
                    }
                }
                else
                {
                    // GetFileName strips any directory part from the announced name, so the file
                    // is written into the current directory, overwriting any file of that name.
                    var fileName = Path.GetFileName(Label5.Text);
                    MyProject.Computer.FileSystem.WriteAllBytes(fileName, bytes, false);
                    // The Bitmap keeps reading from its MemoryStream, so the stream is not
                    // disposed here.
                    Invoke((MethodInvoker)(() => PictureBox1.Image = new Bitmap(new MemoryStream(bytes))));
                }
            }
        }

        private void Button2_Click(object sender, EventArgs e)
        {
            if (OpenFileDialog1.ShowDialog() == DialogResult.OK)
            {
                // 65507 is the largest UDP payload over IPv4 (65535 minus the 20-byte IP header
                // and 8-byte UDP header), so the file must fit in one datagram.
                if (new FileInfo(OpenFileDialog1.FileName).Length > 65507)
                {
                    MessageBox.Show("影像須小於64KB，才能以一個UDP封包傳送");
                    return;
                }
                TextBox4.Text = OpenFileDialog1.FileName;
                // Only the bare file name is announced, and it uses the system ANSI code page, so
                // both machines need matching code pages for non-ASCII names.
                byte[] bytes = Encoding.Default.GetBytes(OpenFileDialog1.SafeFileName);
                Send(bytes);
            }
        }

        private void Send(byte[] B)
        {
            var address = TextBox2.Text;
            // Val parses the leading numeric text, so "2012.6" gives 2012.6 and rounds to 2013.
            // The checked cast throws OverflowException on values outside the int range.
            int port = checked((int)Math.Round(Conversion.Val(TextBox3.Text)));
            // Each call opens a new socket and closes it in finally, so nothing is held between
            // sends.
            var udp = new UdpClient(address, port);
            try
            {
                udp.Send(B, B.Length);
            }
            finally
            {
                udp.Close();
            }
        }

        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                // Closing the socket ends the blocking Receive. The empty catch also absorbs the
                // NullReferenceException raised when receiving was never started.
                U.Close();
                Th.Abort();
            }
            catch (Exception)
            {
            }
        }

        public string MyIP()
        {
            // The result is the first IPv4 entry in the host's DNS address list. IPv6 entries are
            // skipped.
            IPAddress[] addresses = Dns.GetHostEntry(Dns.GetHostName()).AddressList;
            foreach (IPAddress addr in addresses)
            {
                if (addr.AddressFamily == AddressFamily.InterNetwork)
                    return addr.ToString();
            }
            return "";
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            Text = Text + " " + MyIP();
        }
    }
}
