/*
 * Drives the program's GPS handling through reflection: the settings panel and its saved file,
 * serial input read from a FIFO and decoded from NMEA into globals and the fix list, and the
 * signal-lost check. Each test starts with gps.ini deleted. The shared "b4p" collection keeps
 * xUnit from running these classes in parallel, because they share the program folder, its files
 * and the working directory.
 */
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;
using Telnorel;
using Xunit;

[Collection("b4p")]
public class GpsTests
{
	/// <summary>
	/// Deleting gps.ini before _app_start gives the first-start state that the asserts expect.
	/// </summary>
	static b4p FirstStart()
	{
		b4p app = new b4p();
		Helpers.Delete(Path.Combine(app.Dir(), "gps.ini"));
		app.Call("_app_start");
		return app;
	}

	[Fact]
	public void SettingsAreSavedOpenThePortAndComeBackAtTheNextStart()
	{
		b4p app = FirstStart();
		// Creates the FIFO COM9 in the program folder, which is where the serial class looks for
		// it. Port index 8 is expected to read COM9 after a restart.
		string device = Helpers.Device(app, 9);
		try
		{
			app.Get<ComboBox>("_cmbgpsport").SelectedIndex = 8;
			app.Get<ComboBox>("_cmbgpsrate").SelectedIndex = 1;
			app.Get<TextBox>("_txtzt").Text = "-5";
			app.Get<TextBox>("_txtauthor").Text = "Bob";
			app.Get<MenuItem>("_mnuimperial").PerformClick();
			Assert.Empty(Helpers.Answering("OK", delegate { app.Get<Button>("_buttsetting").PerformClick(); }));
			Assert.False(app.Get<Panel>("_pansetting").Visible);
			Assert.True(app.Get<Timer>("_timer1").Enabled);
			Assert.Equal(9600, app.Get<Serial.Serial>("_serial1").BitRate);

			// A fresh instance started after the save must show the same values again.
			b4p next = new b4p();
			next.Call("_app_start");
			Assert.Equal("COM9", next.Get<ComboBox>("_cmbgpsport").Text);
			Assert.Equal("9600", next.Get<ComboBox>("_cmbgpsrate").Text);
			Assert.Equal("-5", next.Get<TextBox>("_txtzt").Text);
			Assert.Equal("Bob", next.Get<TextBox>("_txtauthor").Text);
			Assert.Equal("1", next.Get<string>("var_metric"));
			Assert.False(next.Get<Panel>("_pansetting").Visible);
		}
		finally
		{
			File.Delete(Path.Combine(app.Dir(), "gps.ini"));
			File.Delete(device);
		}
	}

	[Fact]
	public void FixesFromThePortFillTheListAndABadChecksumIsNotTaken()
	{
		b4p app = FirstStart();
		string device = Helpers.Device(app, 8);
		try
		{
			app.Get<ComboBox>("_cmbgpsport").SelectedIndex = 7;
			app.Call("_buttsetting_click");
			app.Get<MenuItem>("_mnuimperial").PerformClick();
			app.Get<Form>("_frmgpsraw").Show();
			app.Call("_mnuraw_click");
			// A valid GGA sentence, then a GGA with a 0 inserted before its checksum so the XOR no
			// longer matches and the sentence is dropped, then an RMC sentence whose date ends the
			// wait below.
			string text = Helpers.Nmea("GPGGA,101530.00,4807.0380,N,01131.0000,W,1,07,0.9,545.4,M,46.9,M,,")
				+ Helpers.Nmea("GPGGA,101531.00,1000.0000,S,01000.0000,E,1,05,0.9,10.0,M,46.9,M,,").Replace("*", "0*")
				+ Helpers.Nmea("GPRMC,101531.00,A,4807.0380,N,01131.0000,W,10.0,84.4,230394,,");
			// Opening the FIFO for writing waits until the serial reader has it open.
			using (FileStream f = new FileStream(device, FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
				f.Write(Encoding.ASCII.GetBytes(text), 0, text.Length);
			Assert.True(Helpers.Pump(() => app.Get<DecodeGPS.GPS>("_gps").UTCDate != ""));
			Assert.Equal(text, app.Get<TextBox>("_txtgpsraw").Text);
			// 48 + 7.0380/60 = 48.1173, and 11 + 31/60 = 11.516667, made negative because the
			// hemisphere is W.
			Assert.Equal(48.1173, double.Parse(app.Get<string>("var_geo_lat")), 6);
			Assert.Equal(-11.516667, double.Parse(app.Get<string>("var_geo_lon")), 6);
			Assert.Equal("545.4", app.Get<string>("var_geo_alt"));
			// These are radians: 48.1173 × π/180 = 0.839805 and -11.516667 × π/180 = -0.201004.
			Assert.Equal(0.839805, double.Parse(app.Get<string>("var_gb")), 6);
			Assert.Equal(-0.201004, double.Parse(app.Get<string>("var_new_lon")), 6);
			System.Windows.Forms.ListView list = app.Get<global::ListView.Listview>("_lv1").Control;
			// With the imperial menu on, 545.4 m × 3.281 = 1789.46, which shows as 1789 ft.
			Assert.Equal("Altitude 1789 ft|Fix GPS SPS|Satellites 7|Time 10:15:30", string.Join("|", new[] { 2, 5, 6, 8 }.Select(i => list.Items[i].Text + " " + list.Items[i].SubItems[1].Text)));
		}
		finally { File.Delete(device); }
	}

	[Fact]
	public void SignalIsLostUntilAFixComes()
	{
		b4p app = FirstStart();
		string lost = null;
		Assert.Equal(new[] { " GPS: No GPS signal. Check the GPS settings and wait for a fix." }, Helpers.Answering("OK", delegate { lost = (string)app.Call("_signallost", "1"); }));
		Assert.Equal("true", lost);
		// Quality 0 is no fix, so the signal still counts as lost. Called with "0" outside
		// Answering, it must return without opening a box.
		app.Get<DecodeGPS.GPS>("_gps").Decode(Helpers.Nmea("GPGGA,101530.00,4807.0380,N,01131.0000,E,0,00,,,M,,M,,"));
		Assert.Equal("true", app.Call("_signallost", "0"));
		app.Get<DecodeGPS.GPS>("_gps").Decode(Helpers.Nmea("GPGGA,101531.00,4807.0380,N,01131.0000,E,1,04,0.9,545.4,M,46.9,M,,"));
		Assert.Equal("false", app.Call("_signallost", "1"));
	}
}
