/*
 * Records a track from decoded fixes through the waypoint form, pausing and resuming it, and
 * checks the GPX track, the GPX waypoints and the CSV file written on stop. A second test checks
 * the warning shown when a chosen name already has a track file.
 */
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Timer = System.Windows.Forms.Timer;
using System.Xml.Linq;
using Telnorel;
using Xunit;

[Collection("b4p")]
public class TrackTests
{
	/// <summary>
	/// Each fix is an RMC sentence at 5.0 knots and course 90, followed by a GGA sentence with 6
	/// satellites.
	/// </summary>
	static void Fix(b4p app, string time, string lat, string lon, string alt)
	{
		app.Get<DecodeGPS.GPS>("_gps").Decode(Helpers.Nmea("GPRMC," + time + ",A," + lat + ",N," + lon + ",E,5.0,90.0,161226,,")
			+ Helpers.Nmea("GPGGA," + time + "," + lat + ",N," + lon + ",E,1,06,0.9," + alt + ",M,0.0,M,,"));
	}

	[Fact]
	public void ATrackGivesGpxAndCsvFiles()
	{
		b4p app = new b4p();
		// Removes old output so the files read below come only from this run.
		if (Directory.Exists(Path.Combine(app.Dir(), "tracks"))) Directory.Delete(Path.Combine(app.Dir(), "tracks"), true);
		app.Call("_app_start");
		app.Get<Form>("_frmwaypoint").Show();
		Fix(app, "120000.00", "0000.0000", "00000.0000", "10.0");
		app.Get<TextBox>("_txtwptname").Text = "Tom & Jerry";
		Assert.Empty(Helpers.Answering("Yes", delegate { app.Get<Button>("_buttwptactivate").PerformClick(); }));
		Assert.True(app.Get<Timer>("_timer2").Enabled);
		// Longitude 00100.0000 is 1 degree. Calling _timer2_tick directly records this sample
		// without waiting for the timer.
		Fix(app, "120030.00", "0000.0000", "00100.0000", "20.0");
		app.Call("_timer2_tick");
		app.Get<Button>("_buttwptpause").PerformClick();
		Assert.False(app.Get<Timer>("_timer2").Enabled);
		// Fixed while paused, this third point is still expected among the 3 samples once
		// recording is resumed and stopped.
		Fix(app, "120100.00", "0001.0000", "00100.0000", "30.0");
		app.Get<Button>("_buttwptpause").PerformClick();
		Assert.Equal(new[] { " Tracks and Waypoints: Stop track and waypoint recording?", " Tracks and Waypoints: Track and waypoint files saved." },
			Helpers.Answering("Yes|OK", delegate { app.Get<Button>("_buttwptstop").PerformClick(); }));
		Assert.Equal("3", app.Get<string>("var_samples"));

		string dir = app.Dir();
		XNamespace gpx = "http://www.topografix.com/GPX/1/1";
		// The file names keep the spaces and ampersand of the track name as typed.
		var points = XDocument.Load(Path.Combine(dir, "tracks/trk/track-Tom & Jerry.gpx")).Descendants(gpx + "trkpt").Select(p => p.Attribute("lon").Value + " " + p.Element(gpx + "time").Value);
		Assert.Equal(new[] { "0 2026-12-16T12:00:00Z", "1 2026-12-16T12:00:30Z", "1 2026-12-16T12:01:00Z" }, points);
		var marks = XDocument.Load(Path.Combine(dir, "tracks/wpt/waypoint-Tom & Jerry.gpx")).Descendants("wpt").Select(w => w.Element("name").Value + " " + w.Attribute("lat").Value);
		Assert.Equal(new[] { "Start 0", "Finish 0.0166666666666667" }, marks);
		string[] csv = File.ReadAllLines(Path.Combine(dir, "tracks/csv/Tom & Jerry.csv"));
		// The CSV is expected to show speed as 5 knots × 1.852 = 9.26, rounded to 9.3. Distances
		// are 111319 m for 1 degree of longitude at the equator and 1855 m for 1 minute of
		// latitude, which fits a sphere of radius 6378137 m.
		Assert.Equal(new[] { "Date,Time,Latitude,Longitude,Altitude,Distance,Speed,Course,#Sats",
			"2026-12-16,12:00:00,0,0,10,0,9.3,90,6",
			"2026-12-16,12:00:30,0,1,20,111319,9.3,90,6",
			"2026-12-16,12:01:00,0.0166666666666667,1,30,1855,9.3,90,6" }, csv);
	}

	[Fact]
	public void ChoosingTheNameOfATrackThatExistsWarns()
	{
		b4p app = new b4p();
		app.Call("_app_start");
		// An empty file is enough for the name to count as existing.
		File.WriteAllText(Path.Combine(app.Dir(), "tracks/trk/track-bike.gpx"), "");
		Assert.Equal(new[] { " Tracking: A GPX tracking file with this name already exists. It will be overwritten if you chose this file name." },
			Helpers.Answering("OK", delegate { app.Get<ComboBox>("_cmbwptname").SelectedIndex = 1; }));
		Assert.Equal("bike", app.Get<TextBox>("_txtwptname").Text);
		Assert.Empty(Helpers.Answering("OK", delegate { app.Get<ComboBox>("_cmbwptname").SelectedIndex = 0; }));
	}
}
