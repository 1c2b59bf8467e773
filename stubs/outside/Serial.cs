// Stand-in for the serial port library. Mono's SerialPort cannot open a pseudo-terminal, so port
// n is the device (a FIFO or pty) named "COM" + n in the working folder, read as a file in the
// background; when its writer goes away it is opened again.
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace Serial
{
	public class Serial
	{
		public int BitRate;
		StringBuilder input = new StringBuilder();
		object reading;

		public void Open(int port)
		{
			string device = Path.Combine(Environment.CurrentDirectory, "COM" + port);
			if (!File.Exists(device)) throw new IOException("The port COM" + port + " does not exist.");
			object me = reading = new object();
			Thread t = new Thread(delegate()
			{
				byte[] b = new byte[512];
				while (reading == me)
				{
					try
					{
						using (FileStream f = new FileStream(device, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
							for (int n; reading == me && (n = f.Read(b, 0, b.Length)) > 0; )
								lock (input) input.Append(Encoding.ASCII.GetString(b, 0, n));
					}
					catch (IOException) { }
					Thread.Sleep(1000);
				}
			});
			t.IsBackground = true;
			t.Start();
		}

		// What arrived since the last call.
		public string InputString
		{
			get
			{
				lock (input)
				{
					string s = input.ToString();
					input.Length = 0;
					return s;
				}
			}
		}

		public void Close() { reading = null; }
	}
}
