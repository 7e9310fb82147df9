/*
 * Checks Form1 over real loopback UDP. Each test opens the form on its own STA thread through
 * Open, aims it at a local peer socket, trades datagrams with it through Send and Receive, and
 * closes the form in finally. The tests cover four cases: a received name answered with "OK"
 * followed by a saved and shown picture, an "OK" from the peer that brings back the chosen file's
 * bytes, a 70000-byte file that never reaches the peer, and closing that ends the listener thread
 * and frees the port. The helpers share no state.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Xunit;

namespace PassImage.Tests
{
    public class Form1Tests
    {
        [Fact]
        public void ReceivedNameIsAnsweredAndThePictureIsSavedAndShown()
        {
            using (var peer = Peer())
            {
                int port;
                var form = Open(peer, out port);
                // The name carries the listening port, so each run writes its own file in the
                // working directory, and finally deletes it.
                var name = "received" + port + ".bmp";
                try
                {
                    Assert.EndsWith(" " + form.MyIP(), form.Text);
                    Assert.False(form.Button1.Enabled);
                    // The first datagram is the name; the form must answer "OK" and show the name
                    // in Label5 before the picture follows as the second datagram.
                    Send(peer, port, Encoding.Default.GetBytes(name));
                    Assert.Equal("OK", Encoding.Default.GetString(Receive(peer)));
                    Assert.Equal(name, form.Label5.Text);

                    var picture = Picture();
                    Send(peer, port, picture);
                    // The picture is handled asynchronously, so the test polls until PictureBox1
                    // has an image before comparing the saved bytes and the 40×30 size made by
                    // Picture.
                    WaitFor(() => form.PictureBox1.Image != null);
                    Assert.Equal(picture, File.ReadAllBytes(name));
                    Assert.Equal(new Size(40, 30), form.PictureBox1.Image.Size);
                }
                finally
                {
                    Close(form);
                    File.Delete(name);
                }
            }
        }

        [Fact]
        public void OkFromThePeerBringsTheChosenFile()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".bmp");
            File.WriteAllBytes(file, Picture());
            using (var peer = Peer())
            {
                int port;
                var form = Open(peer, out port);
                try
                {
                    // Controls belong to the UI thread, so TextBox4 is set through Invoke.
                    form.Invoke((MethodInvoker)(() => form.TextBox4.Text = file));
                    Send(peer, port, Encoding.Default.GetBytes("OK"));
                    Assert.Equal(File.ReadAllBytes(file), Receive(peer));
                }
                finally
                {
                    Close(form);
                    File.Delete(file);
                }
            }
        }

        [Fact]
        public void APictureTooBigForOneDatagramIsRefused()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".bmp");
            // 70000 bytes is more than one IPv4 UDP datagram can carry, which is at most 65,507
            // bytes of payload.
            File.WriteAllBytes(file, new byte[70000]);
            using (var peer = Peer())
            {
                int port;
                var form = Open(peer, out port);
                try
                {
                    form.Invoke((MethodInvoker)(() => form.OpenFileDialog1.FileName = file));
                    // BeginInvoke rather than Invoke, because the click opens modal windows and
                    // Invoke would block this thread until they closed, so the Accept calls below
                    // could never run.
                    form.BeginInvoke((MethodInvoker)form.Button2.PerformClick);
                    Accept(form);
                    Accept(form);
                    Assert.Equal("", form.TextBox4.Text);
                    // With a 1-second timeout, the expected absence of any datagram ends quickly
                    // as a SocketException.
                    peer.Client.ReceiveTimeout = 1000;
                    Assert.Throws<SocketException>(() => Receive(peer));
                }
                finally
                {
                    Close(form);
                    File.Delete(file);
                }
            }
        }

        [Fact]
        public void ClosingEndsTheListenerAndFreesItsPort()
        {
            using (var peer = Peer())
            {
                int port;
                var form = Open(peer, out port);
                // The thread is read by reflection before Close, so the test can join it
                // afterwards.
                var listener = (Thread)Field(form, "Th");
                Close(form);
                Assert.True(listener.Join(5000));
                // Binding a new socket to the same port throws if the port is still held, so this
                // line passing shows it was freed.
                new UdpClient(port).Close();
            }
        }

        // Shows Form1 on a thread of its own, as the program runs it, aimed at the peer, and starts receiving.
        private static Form1 Open(UdpClient peer, out int port)
        {
            // Port 0 makes the system pick a free port; the socket is closed at once so the form
            // can bind that number.
            var free = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            port = ((IPEndPoint)free.Client.LocalEndPoint).Port;
            free.Close();
            Form1 form = null;
            var shown = new ManualResetEventSlim();
            // WinForms needs an STA thread with its own message loop; the test thread reaches the
            // form only through Invoke.
            var ui = new Thread(() =>
            {
                form = new Form1();
                form.Shown += (s, e) => shown.Set();
                Application.Run(form);
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            // Invoke needs the form's window handle, which exists once Shown has fired; the wait
            // gives up after 10 seconds.
            Assert.True(shown.Wait(10000));
            var listen = port.ToString();
            form.Invoke((MethodInvoker)(() =>
            {
                form.TextBox1.Text = listen;
                form.TextBox2.Text = "127.0.0.1";
                form.TextBox3.Text = ((IPEndPoint)peer.Client.LocalEndPoint).Port.ToString();
                form.Button1.PerformClick();
            }));
            // Open returns only once the private field U is set after the Button1 click.
            WaitFor(() => Field(form, "U") != null);
            return form;
        }

        private static void Close(Form1 form)
        {
            // Closing the main form on its own thread ends Application.Run, so the UI thread
            // exits.
            form.Invoke((MethodInvoker)form.Close);
        }

        // Presses the default button of the dialog or message box that Form1 shows, a moment after it shows, as a user would.
        private static void Accept(Form1 form)
        {
            Form shown = null;
            // OpenForms is read on the UI thread, polling for any visible form other than Form1
            // that has an AcceptButton.
            WaitFor(() => (shown = (Form)form.Invoke(new Func<Form>(() =>
                Application.OpenForms.Cast<Form>().FirstOrDefault(f => f != form && f.Visible && f.AcceptButton != null)))) != null);
            Thread.Sleep(1000);
            form.Invoke((MethodInvoker)shown.AcceptButton.PerformClick);
        }

        private static object Field(Form1 form, string name)
        {
            // An unknown field name makes GetField return null, so GetValue throws a
            // NullReferenceException.
            return typeof(Form1).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        private static UdpClient Peer()
        {
            var peer = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0));
            // The 5-second timeout turns a missing reply into a SocketException instead of a hang.
            peer.Client.ReceiveTimeout = 5000;
            return peer;
        }

        private static void Send(UdpClient peer, int port, byte[] bytes)
        {
            peer.Send(bytes, bytes.Length, new IPEndPoint(IPAddress.Loopback, port));
        }

        private static byte[] Receive(UdpClient peer)
        {
            var from = new IPEndPoint(IPAddress.Any, 0);
            // Receive overwrites from with the sender's endpoint, which the tests ignore.
            return peer.Receive(ref from);
        }

        private static byte[] Picture()
        {
            using (var bitmap = new Bitmap(40, 30))
            using (var stream = new MemoryStream())
            {
                // One red pixel at (3, 4) keeps the image from being a single blank field; the BMP
                // bytes serve as the expected content.
                bitmap.SetPixel(3, 4, Color.Red);
                bitmap.Save(stream, ImageFormat.Bmp);
                return stream.ToArray();
            }
        }

        private static void WaitFor(Func<bool> done)
        {
            // Polls at most 100 times, 50 ms apart, about 5 seconds in all, then asserts once more
            // so a timeout fails the test.
            for (int i = 0; i < 100 && !done(); i++)
                Thread.Sleep(50);
            Assert.True(done());
        }
    }
}
