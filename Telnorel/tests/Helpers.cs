using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Telnorel;

// Reaches b4p's private members as its own handlers do, and answers the message boxes it opens.
static class Helpers
{
	const BindingFlags Any = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

	public static object Call(this b4p app, string name, params object[] args)
	{
		return typeof(b4p).GetMethod(name, Any).Invoke(app, args);
	}

	public static T Get<T>(this b4p app, string name)
	{
		return (T)typeof(b4p).GetField(name, Any).GetValue(app);
	}

	public static void Set(this b4p app, string name, object value)
	{
		typeof(b4p).GetField(name, Any).SetValue(app, value);
	}

	public static string Dir(this b4p app) { return app.Get<string>("b4pdir"); }

	// Runs act; each message box it opens is answered with the button of that text (of one of
	// them, in "Yes|OK"). Returns
	// "caption: message" of each box answered (the message as Mono's box holds it).
	public static List<string> Answering(string button, Action act)
	{
		List<string> seen = new List<string>();
		Timer t = new Timer();
		t.Interval = 100;
		t.Tick += delegate
		{
			foreach (Form f in Application.OpenForms)
				if (f.GetType().Name.Contains("MessageBox"))
					foreach (Control c in f.Controls)
						if (c is Button && Array.IndexOf(button.Split('|'), c.Text) >= 0 && c.Visible)
						{
							seen.Add(f.Text + ": " + f.GetType().GetField("msgbox_text", Any).GetValue(f));
							((Button)c).PerformClick();
							return;
						}
		};
		t.Start();
		try { act(); }
		finally { t.Stop(); }
		return seen;
	}

	// Runs the message loop until done says so, for at most ten seconds.
	public static bool Pump(Func<bool> done)
	{
		for (DateTime end = DateTime.Now.AddSeconds(10); !done() && DateTime.Now < end; System.Threading.Thread.Sleep(20))
			Application.DoEvents();
		return done();
	}

	// A device COM<port> in the program's folder, as the GPS receiver stand-in makes it.
	public static string Device(b4p app, int port)
	{
		Environment.CurrentDirectory = app.Dir();
		string device = Path.Combine(app.Dir(), "COM" + port);
		Delete(device);
		System.Diagnostics.Process.Start("mkfifo", device).WaitForExit();
		return device;
	}

	// A sentence with its checksum.
	public static string Nmea(string body)
	{
		int sum = 0;
		foreach (char c in body) sum ^= c;
		return "$" + body + "*" + sum.ToString("X2") + "\r\n";
	}

	public static void Delete(string path) { if (File.Exists(path)) File.Delete(path); }
}
