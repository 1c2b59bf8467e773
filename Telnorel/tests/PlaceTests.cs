/*
 * Saves KML placemarks from decoded GPS fixes through the places form. It then lists, shows and
 * deletes them in the file manager, and opens one in Google Earth. Fixes go straight to the GPS
 * object's Decode, so no serial port is involved, and message boxes are answered through
 * Helpers.Answering.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml.Linq;
using Telnorel;
using Xunit;

[Collection("b4p")]
public class PlaceTests
{
	/// <summary>
	/// Builds a GGA sentence with quality 1 and 6 satellites at the given north and east position.
	/// </summary>
	static void Fix(b4p app, string lat, string lon)
	{
		app.Get<DecodeGPS.GPS>("_gps").Decode(Helpers.Nmea("GPGGA,101530.00," + lat + ",N," + lon + ",E,1,06,0.9,12.0,M,0.0,M,,"));
	}

	static void Save(b4p app, string name)
	{
		app.Get<TextBox>("_txtgooname").Text = name;
		Assert.Equal(new[] { " Placemark File: KML for Google Earth saved." }, Helpers.Answering("OK", delegate { app.Get<Button>("_buttgoosave").PerformClick(); }));
	}

	[Fact]
	public void PlaceFilesAreSavedListedShownDeletedAndOpenedInGoogleEarth()
	{
		b4p app = new b4p();
		string dir = app.Dir();
		// Removing documents ensures the later listing holds only the two files saved here.
		if (Directory.Exists(Path.Combine(dir, "documents"))) Directory.Delete(Path.Combine(dir, "documents"), true);
		// A leftover launched.txt would end the wait for this run's launch record early.
		Helpers.Delete(Path.Combine(dir, "launched.txt"));
		// The listing and launch record are checked as relative paths such as documents\places.
		Environment.CurrentDirectory = dir;
		app.Call("_app_start");
		app.Get<Form>("_frmgoo").Show();
		app.Get<TextBox>("_txtdescription").Text = "line one\r\nline two";
		app.Get<TextBox>("_txttitle").Text = "Fox & Hounds <inn>";
		// Fixes at 35.000/139.000 and then at 35 + 0.12/60 = 35.002 / 139 + 0.24/60 = 139.004. The
		// tower save expects the midpoint 139.002,35.001, while the later bridge save expects the
		// last fix.
		Fix(app, "3500.0000", "13900.0000");
		Fix(app, "3500.1200", "13900.2400");
		Save(app, "tower");
		string kml = File.ReadAllText(Path.Combine(dir, "documents/places/tower.kml"));
		Assert.Contains("<coordinates>139.002,35.001,0</coordinates>", kml);
		Assert.Contains("line one<br />line two", kml);
		Assert.Contains("UNREGISTERED", kml);
		// The ampersand and angle bracket must be escaped in the KML so that parsing gives the
		// title back unchanged.
		Assert.Equal("Fox & Hounds <inn>", XDocument.Parse(kml).Descendants("{http://earth.google.com/kml/2.2}Placemark").Single().Element("{http://earth.google.com/kml/2.2}name").Value);
		Save(app, "bridge");
		Assert.Contains("<coordinates>139.004,35.002,0</coordinates>", File.ReadAllText(Path.Combine(dir, "documents/places/bridge.kml")));

		app.Get<Form>("_frmfiles").Show();
		app.Call("_openfiles");
		ListBox files = app.Get<ListBox>("_lstfiles");
		Assert.Equal("documents\\places", app.Get<ListBox>("_lstdirs").Text);
		Assert.Equal(new object[] { "bridge.kml", "tower.kml" }, files.Items.Cast<object>());
		Assert.StartsWith("documents\\places\\bridge.kml\r\n\r\n<?xml", app.Get<TextBox>("_txtfileshow").Text);
		Assert.Equal(new[] { " File Manager: Delete bridge.kml?" }, Helpers.Answering("Yes", delegate { app.Get<Button>("_buttfiledelete").PerformClick(); }));
		Assert.Equal(new object[] { "tower.kml" }, files.Items.Cast<object>());
		Assert.False(File.Exists(Path.Combine(dir, "documents/places/bridge.kml")));
		Assert.Empty(Helpers.Answering("OK", delegate { app.Get<Button>("_buttviewge").PerformClick(); }));
		Assert.True(Helpers.Pump(() => File.Exists(Path.Combine(dir, "launched.txt"))));
		Assert.Equal("googleearth.exe (1 arguments) documents\\places\\tower.kml", File.ReadAllText(Path.Combine(dir, "launched.txt")).Trim());
	}
}
