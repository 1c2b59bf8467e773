/*
 * Fetches weather pages through the HTTP proxy named in http_proxy, served here by a local Python
 * script, and checks how HTML becomes report text. It also checks the offline error, the reuse of
 * the last report by a later instance, the editing of weather.csv, and the lightning timer.
 * Temporary server processes and file changes are undone in finally blocks.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Telnorel;
using Telnorel.EnhancedControls;
using Xunit;
using Timer = System.Windows.Forms.Timer;

[Collection("b4p")]
public class WeatherTests
{
	/// <summary>
	/// Enters a location, confirms it, then asks for an update, in the order the form's buttons
	/// expect.
	/// </summary>
	static void Update(b4p app, string location)
	{
		app.Get<TextBox>("_txtwealocation").Text = location;
		app.Get<Button>("_buttwealoc").PerformClick();
		app.Get<Button>("_buttweaupdate").PerformClick();
	}

	[Fact]
	public void ReportsComeThroughTheProxyAndComeBackFromLastWeather()
	{
		b4p app = new b4p();
		// Pages go under a temporary folder, at the paths the station and city requests are
		// expected to reach.
		string pages = Path.Combine(Path.GetTempPath(), "weather-pages");
		Directory.CreateDirectory(Path.Combine(pages, "global/stations"));
		Directory.CreateDirectory(Path.Combine(pages, "US"));
		File.WriteAllText(Path.Combine(pages, "global/stations/10384.html"), "<html><body><b>Berlin</b><br>\nTemp&nbsp;3 &deg;C</p><p>Wind</p>\n\n\n\n<table><tr><td>NW</td><td>10 &amp; gusts</td></tr></table></body></html>");
		File.WriteAllText(Path.Combine(pages, "US/New_York.html"), "<p>New York</p>Clear");
		// Without an earlier lastweather.txt, the report box is expected to open empty.
		Helpers.Delete(Path.Combine(app.Dir(), "lastweather.txt"));
		// The script listens on the proxy port, because the HTTP class goes through System.Net,
		// which honours that setting.
		int port = new Uri(Environment.GetEnvironmentVariable("http_proxy")).Port;
		Process server = Process.Start("python3", Path.Combine(app.Dir(), "../../../../../stubs/weather-server.py") + " " + port + " " + pages);
		try
		{
			// Polls for a TCP connection for up to ten seconds before the first request.
			Assert.True(Helpers.Pump(delegate { try { new TcpClient("127.0.0.1", port).Close(); return true; } catch (SocketException) { return false; } }));
			app.Call("_app_start");
			Assert.Empty(Helpers.Answering("OK", delegate { app.Get<Button>("_buttweather").PerformClick(); }));
			Assert.True(app.Get<Form>("_frmweather").Visible);
			Assert.Equal("", app.Get<TextBox>("_txtweadata").Text);
			Assert.Empty(Helpers.Answering("OK", delegate { Update(app, "10384"); }));
			// Tags are expected to become line breaks, &nbsp; to U+00A0, &deg; to °, and &amp; to
			// &. Table cells join with a space, and the run of blank lines collapses to one.
			string berlin = "Berlin\r\nTemp\u00a03 \u00b0C\r\nWind\r\n\r\nNW 10 & gusts";
			Assert.Equal(berlin, app.Get<TextBox>("_txtweadata").Text);
			Assert.False(app.Get<Panel>("_panwealoc").Visible);
			Assert.Empty(Helpers.Answering("OK", delegate { Update(app, "New York"); }));
			Assert.Equal("New York\r\nClear", app.Get<TextBox>("_txtweadata").Text);

			server.Kill();
			server.WaitForExit();
			// With the server gone, the update reports a connection error and keeps the last
			// report shown.
			Assert.Equal(new[] { " Weather: Connection error or device is offline." }, Helpers.Answering("OK", delegate { Update(app, "10384"); }));
			Assert.Equal("New York\r\nClear", app.Get<TextBox>("_txtweadata").Text);

			// A new instance is expected to show the last report fetched before the server
			// stopped.
			b4p next = new b4p();
			next.Call("_app_start");
			next.Get<Button>("_buttweather").PerformClick();
			Assert.Equal("New York\r\nClear", next.Get<TextBox>("_txtweadata").Text);
			Assert.True(next.Get<CImageButton>("_imgbuttlastweather").Visible);
		}
		finally
		{
			if (!server.HasExited) server.Kill();
		}
	}

	[Fact]
	public void AnAddedStationIsSaved()
	{
		b4p app = new b4p();
		// weather.csv is read first so the finally block can restore it.
		string csv = Path.Combine(app.Dir(), "weather.csv"), saved = File.ReadAllText(csv);
		try
		{
			app.Call("_app_start");
			app.Get<Form>("_frmweather").Show();
			app.Get<TextBox>("_txtwealocation").Text = "Boston";
			// A second Add of the same name leaves one Boston in the combo and one line appended
			// to the csv.
			app.Get<Button>("_buttweaadd").PerformClick();
			app.Get<Button>("_buttweaadd").PerformClick();
			Assert.Equal("10384,47662,Boston,London,New York,San Francisco", string.Join(",", app.Get<ComboBox>("_cmbweather").Items.Cast<string>()));
			Assert.Equal("Boston", app.Get<TextBox>("_txtwealocation").Text);
			Assert.Equal(new[] { "New York", "10384", "London", "San Francisco", "47662", "Boston" }, File.ReadAllLines(csv));
			// With the table empty, reloading the combo is expected to write an empty csv.
			app.Get<CTable>("_tblwea").dataTable.Rows.Clear();
			Assert.Empty(Helpers.Answering("OK", delegate { app.Call("_reloadweathercombo"); }));
			Assert.Empty(File.ReadAllLines(csv));
		}
		finally { File.WriteAllText(csv, saved); }
	}

	[Fact]
	public void TheLightningTimerGivesTheDistance()
	{
		b4p app = new b4p();
		app.Call("_app_start");
		app.Get<Form>("_frmweather").Show();
		Stopwatch watch = Stopwatch.StartNew();
		app.Get<Button>("_buttlightstart").PerformClick();
		Assert.True(app.Get<Timer>("_timerlightning").Enabled && app.Get<Button>("_buttlightstop").Enabled && !app.Get<Button>("_buttlightstart").Enabled);
		Helpers.Pump(delegate { return watch.ElapsedMilliseconds >= 1550; });
		double passed = watch.Elapsed.TotalSeconds;
		Assert.Empty(Helpers.Answering("OK", delegate { app.Get<Button>("_buttlightstop").PerformClick(); }));
		double seconds = double.Parse(app.Get<CImageButton>("_imgbutttime").Text.Replace(" sec", ""), CultureInfo.InvariantCulture);
		Assert.InRange(seconds, passed - 0.1, passed + 0.1);
		int metres = int.Parse(Regex.Match(app.Get<CImageButton>("_imgbuttres").Text, @"^Distance: (\d+) meters, ").Groups[1].Value);
		// Distance is expected at 343 m per second, within 35 m. For example, 1.55 s gives about
		// 532 m, shown as 532 × 3.281 ≈ 1745 feet.
		Assert.InRange(metres, 343 * seconds - 35, 343 * seconds + 35);
		Assert.EndsWith(", " + System.Math.Round(metres * 3.281) + " feet", app.Get<CImageButton>("_imgbuttres").Text);
		Assert.False(app.Get<Timer>("_timerlightning").Enabled);
	}
}
