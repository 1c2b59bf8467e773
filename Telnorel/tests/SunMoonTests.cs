/*
 * Calls the program's astronomy routines directly, passing and reading numbers as strings. Checks
 * cover date and time formatting, hour wrapping, the quadrant arctangent, sun position and rise
 * and set times against almanac values, moon age, and the thirty-day moon table.
 */
using System;
using System.Linq;
using Telnorel;
using Xunit;

[Collection("b4p")]
public class SunMoonTests
{
	[Fact]
	public void DatesHoursAndQuadrants()
	{
		b4p app = new b4p();
		// Julian day 2451545.0 is noon on the first day of 2000, and modes 0 to 3 select the four
		// formats.
		Assert.Equal(new[] { "2000/01/01", "2000/01/01 - 12:00", "01/01", "12:00" }, new[] { "0", "1", "2", "3" }.Select(m => app.Call("_jddatetime", "2451545.0", m)));
		// Hours wrap into 0 to 24: -3 becomes 21 and 27 becomes 3.
		Assert.Equal(new[] { "21", "3" }, new[] { "-3", "27" }.Select(h => app.Call("_hrs", h)));
		// Each pair of signs lands in its own quadrant, giving π/4, 3π/4, 5π/4 and 7π/4, so
		// results run from 0 to 2π rather than -π to π.
		Assert.Equal(new[] { 1, 3, 5, 7 }, new[] { "1 1", "1 -1", "-1 -1", "-1 1" }.Select(xy => (int)Math.Round(double.Parse((string)app.Call("_atnq", xy.Split(' '))) / (Math.PI / 4))));
	}

	// Latitude and longitude in degrees, zone, DST; expected azimuth, altitude, rise and set.
	[Theory]
	[InlineData(2451545.0, 51.4769, -0.0005, "0", "0", 179.2, 15.49, "08:06", "16:02")]
	[InlineData(2460482.208333, 40.7128, -74.006, "-5", "1", 181.7, 72.72, "05:25", "20:31")]
	public void TheSunAgreesWithTheAlmanac(double jd, double lat, double lon, string zone, string dst, double az, double alt, string rise, string set)
	{
		b4p app = new b4p();
		// Position goes in as radians written with "R", so the string round-trips exactly.
		app.Set("var_gb", (lat * Math.PI / 180).ToString("R"));
		app.Set("var_gl", (lon * Math.PI / 180).ToString("R"));
		app.Set("var_zt", zone);
		app.Set("var_sv", dst);
		app.Call("_sunfor", jd.ToString("R"));
		// With precision 0, azimuth and altitude must agree to the whole degree after conversion
		// back from radians.
		Assert.Equal(az, double.Parse(app.Get<string>("var_s_az")) * 180 / Math.PI, 0);
		Assert.Equal(alt, double.Parse(app.Get<string>("var_s_ho")) * 180 / Math.PI, 0);
		Func<string, double> minutes = t => TimeSpan.Parse(t).TotalMinutes;
		// Rise and set times pass through _hours2hhmm and may differ from the almanac by up to
		// three minutes.
		Assert.InRange(minutes((string)app.Call("_hours2hhmm", app.Get<string>("var_s_rise"))) - minutes(rise), -3, 3);
		Assert.InRange(minutes((string)app.Call("_hours2hhmm", app.Get<string>("var_s_set"))) - minutes(set), -3, 3);
	}

	[Fact]
	public void TheMoonIsNewAtAKnownNewMoonAndTheTableCoversThirtyDays()
	{
		b4p app = new b4p();
		double age = double.Parse((string)app.Call("_moonage", "2460320.998"));
		// Age wraps at the end of a lunar month, so a new moon may read just above 0 or just below
		// 29.5.
		Assert.True(age < 0.6 || age > 28.9, age.ToString());
		app.Call("_app_start");
		Assert.Equal(Enumerable.Range(0, 8).Select(i => "images\\moon\\moon" + i + ".gif"), app.Get<System.Collections.ArrayList>("_ilphase").Cast<string>());
		Assert.Empty(Helpers.Answering("OK", delegate { app.Call("_openmoon"); }));
		var rows = app.Get<ListView.Listview>("_lv3").Control.Items;
		Assert.Equal(30, rows.Count);
		Assert.Equal(DateTime.Now.ToString("MM/dd"), rows[0].Text);
		Assert.InRange(double.Parse(rows[0].SubItems[3].Text), 29.3, 33.6);
	}
}
