using System;
using System.Drawing;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Telnorel.EnhancedControls;

namespace Telnorel
{
	// The GPS settings, fixes and track points, the sun, the moon and the world map, and the handlers of
	// the place, file, weather and lightning controls.
	public partial class b4p
	{
		// The fixes received since the last place file was saved, summed for _meanaverage.
		double mean_lat, mean_lon, mean_alt;
		int mean_count;

		// The local zone's standard offset from UTC, in hours.
		private string _gettimezone()
		{
			var_zt = TimeZoneInfo.Local.BaseUtcOffset.TotalHours.ToString(cul);
			return "";
		}

		private string _getownername()
		{
			return Environment.UserName;
		}

		// Shows the settings panel, or takes its settings, saves them to gps.ini in the order that
		// _app_start reads them, and opens the GPS port.
		private string _buttsetting_click()
		{
			try
			{
				if (!_pansetting.Visible)
				{
					_pansetting.Visible = true;
					return "";
				}
				var_zt = _txtzt.Text;
				var_sv = _cmbsv.SelectedIndex.ToString(cul);
				var_author = _txtauthor.Text;
				using (CStreamWriter w = new CStreamWriter(Path.Combine(b4pdir, "gps.ini"), false, System.Text.Encoding.UTF8))
					foreach (object line in new object[] { _cmbgpsport.SelectedIndex, _cmbgpsrate.SelectedIndex, var_metric, var_zt, var_sv, var_author,
						var_goo, _chkampm.Checked, _cmbweather.SelectedIndex, _txtdocument.Text, _chktokyo.Checked, _txtserver.Text })
						w.WriteLine(Convert.ToString(line, cul));
				_pansetting.Visible = false;
				_serial1.Close();
				_serial1.Open(_cmbgpsport.SelectedIndex + 1);
				_timer1.Enabled = true;
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_buttsetting_click");
				return "";
			}
		}

		private string _mnumetric_click()
		{
			_mnumetric.Checked = true;
			_mnuimperial.Checked = false;
			// "0" marks metric units.
			var_metric = "0";
			return "";
		}

		// Hands what the port received to the decoder, and shows it in the raw view while that is open.
		private string _timer1_tick()
		{
			try
			{
				string var_input = _serial1.InputString;
				if (_txtgpsraw.Visible) _txtgpsraw.AppendText(var_input);
				_gps.Decode(var_input);
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_timer1_tick");
				return "";
			}
		}

		// A fix: its position in degrees and metres, and in radians for distances and the sun.
		private string _gps_gpsdecoded()
		{
			try
			{
				if (_gps.Quality > 0)
				{
					var_geo_lat = _gps.Latitude.ToString(cul);
					var_geo_lon = _gps.Longitude.ToString(cul);
					var_geo_alt = _gps.Altitude.ToString(cul);
					var_new_lat = var_gb = (_gps.Latitude / double.Parse(var_rad, cul)).ToString(cul);
					var_new_lon = var_gl = (_gps.Longitude / double.Parse(var_rad, cul)).ToString(cul);
					mean_lat += _gps.Latitude;
					mean_lon += _gps.Longitude;
					mean_alt += _gps.Altitude;
					mean_count++;
				}
				bool imperial = CompareEqual(var_metric, "1");
				_lv1.Clear();
				_lv1.AddRow("Latitude", _gps.Latitude.ToString("F5", cul) + "\u00B0");
				_lv1.AddRow("Longitude", _gps.Longitude.ToString("F5", cul) + "\u00B0");
				_lv1.AddRow("Altitude", imperial ? (_gps.Altitude * 3.281).ToString("F0", cul) + " ft" : _gps.Altitude.ToString("F0", cul) + " m");
				_lv1.AddRow("Speed", imperial ? (_gps.Speed * 1.150779).ToString("F1", cul) + " mph" : (_gps.Speed * 1.852).ToString("F1", cul) + " km/h");
				_lv1.AddRow("Course", _gps.Course.ToString("F0", cul) + "\u00B0");
				_lv1.AddRow("Fix", var_posfix[_gps.Quality]);
				_lv1.AddRow("Satellites", _gps.Satellites.ToString(cul));
				_lv1.AddRow("Date", _gps2date(_gps.UTCDate));
				_lv1.AddRow("Time", _gps2time(_gps.UTCTime));
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_gps_gpsdecoded");
				return "";
			}
		}

		// "true" when no fix has come yet or the last one has none; mode "1" tells the user.
		private string _signallost(string var_mode)
		{
			if (_gps.Quality > 0) return "false";
			if (var_mode == "1")
				MessageBox.Show("No GPS signal. Check the GPS settings and wait for a fix.", " GPS", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
			return "true";
		}

		// "ddmmyy" to "yyyy-mm-dd".
		private string _gps2date(string var_d)
		{
			if (var_d.Length < 6) return "";
			return "20" + var_d.Substring(4, 2) + "-" + var_d.Substring(2, 2) + "-" + var_d.Substring(0, 2);
		}

		// "hhmmss[.ss]" to "hh:mm:ss".
		private string _gps2time(string var_t)
		{
			if (var_t.Length < 6) return "";
			return var_t.Substring(0, 2) + ":" + var_t.Substring(2, 2) + ":" + var_t.Substring(4, 2);
		}

		// One track point: a row of the CSV and a trkpt of the track, while there is a fix.
		private string _timer2_tick()
		{
			try
			{
				if (_signallost("0") != "false") return "";
				var_ggb = var_geo_lat;
				var_ggl = var_geo_lon;
				if (_chktokyo.Checked) _tokyo2wgs84(var_ggl, var_ggb);
				string var_time = _gps2date(_gps.UTCDate) + "T" + _gps2time(_gps.UTCTime) + "Z";
				((StreamWriter)htStreams["c2"]).WriteLine(string.Join(",", new string[] { _gps2date(_gps.UTCDate), _gps2time(_gps.UTCTime), var_ggb, var_ggl, var_geo_alt,
					_angdist(var_wpt_lon, var_wpt_lat, var_new_lon, var_new_lat), (_gps.Speed * 1.852).ToString("F1", cul), _gps.Course.ToString(cul), _gps.Satellites.ToString(cul) }));
				((StreamWriter)htStreams["c4"]).WriteLine("      <trkpt lat=\"" + var_ggb + "\" lon=\"" + var_ggl + "\">\r\n        <ele>" + var_geo_alt + "</ele>\r\n        <time>" + var_time + "</time>\r\n      </trkpt>");
				var_wpt_lat = var_new_lat;
				var_wpt_lon = var_new_lon;
				var_samples = (double.Parse(var_samples, cul) + 1).ToString(cul);
				_drawcounter(var_samples);
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_timer2_tick");
				return "";
			}
		}

		// The number of track points, large, in the black box at the top of frmWaypoint.
		private string _drawcounter(string var_n)
		{
			_frmwaypoint.line(_frmwaypoint.graphics, 0, 0, 240, 100, Color.Black, true, true);
			using (Font font = new Font(FontFamily.GenericSansSerif, 48, FontStyle.Bold, GraphicsUnit.Pixel))
				_frmwaypoint.graphics.DrawString(var_n, font, Brushes.White, new RectangleF(0, 0, 240, 100), new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center });
			_frmwaypoint.Refresh();
			return "";
		}

		// A Tokyo datum position, in degrees, to WGS84 in var_ggl/var_ggb (the linear approximation).
		private string _tokyo2wgs84(string var_lon, string var_lat)
		{
			double lon = double.Parse(var_lon, cul), lat = double.Parse(var_lat, cul);
			var_ggb = (lat - 0.00010695 * lat + 0.000017464 * lon + 0.0046017).ToString(cul);
			var_ggl = (lon - 0.000046038 * lat - 0.000083043 * lon + 0.010040).ToString(cul);
			return "";
		}

		// The program stays unregistered: the registration timer runs, and place files say so.
		private string _registration()
		{
			_timerreg.Enabled = true;
			return "";
		}

		// The place of a place file: the mean of the fixes since the last save, at least the current one.
		private string _meanaverage()
		{
			if (mean_count == 0)
			{
				mean_lat = double.Parse(var_geo_lat, cul);
				mean_lon = double.Parse(var_geo_lon, cul);
				mean_alt = double.Parse(var_geo_alt, cul);
				mean_count = 1;
			}
			var_ggb = (mean_lat / mean_count).ToString(cul);
			var_ggl = (mean_lon / mean_count).ToString(cul);
			var_ggh = (mean_alt / mean_count).ToString(cul);
			mean_lat = mean_lon = mean_alt = mean_count = 0;
			if (_chktokyo.Checked) _tokyo2wgs84(var_ggl, var_ggb);
			return "";
		}

		// The file manager's folders: each one under documents, then the combined and track folders.
		private string _openfiles()
		{
			try
			{
				_aldirs.Clear();
				foreach (string var_dir in Directory.GetDirectories(Path.Combine(b4pdir, "documents")))
					_aldirs.Add("documents\\" + Path.GetFileName(var_dir));
				_aldirs.Sort(Other.GetComparer(1));
				_aldirs.AddRange(new string[] { "combined", "tracks\\trk", "tracks\\wpt", "tracks\\csv" });
				_lstdirs.Items.Clear();
				_lstdirs.Items.AddRange(_aldirs.ToArray());
				_lstdirs.SelectedIndex = 0;
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_openfiles");
				return "";
			}
		}

		// The chosen file's name and text.
		private string _fileopenshow()
		{
			try
			{
				_txtfileshow.Text = var_curfile + "\r\n\r\n" + File.ReadAllText(Path.Combine(b4pdir, var_curfile));
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_fileopenshow");
				return "";
			}
		}
		// A weather page as plain text, kept in lastweather.txt for the next start.
		private string _setdata(string var_html)
		{
			string var_text = Regex.Replace(var_html, @"</t[dh]\b[^>]*>", " ", RegexOptions.IgnoreCase);
			var_text = Regex.Replace(var_text, @"<(br|/p|/tr)\b[^>]*>(\r?\n)?", "\n", RegexOptions.IgnoreCase);
			var_text = WebUtility.HtmlDecode(Regex.Replace(var_text, "<[^>]*>", ""));
			var_text = string.Join("\r\n", Array.ConvertAll(var_text.Split('\n'), l => l.Trim()));
			var_text = Regex.Replace(var_text, @"(\r\n){3,}", "\r\n\r\n").Trim();
			using (CStreamWriter w = new CStreamWriter(Path.Combine(b4pdir, "lastweather.txt"), false, System.Text.Encoding.UTF8))
				w.Write(var_text);
			return var_text;
		}

		// Adds the typed location to the station list, unless it is there already, and saves it.
		private string _buttweaadd_click()
		{
			string var_loc = _txtwealocation.Text.Trim();
			if (var_loc == "" || _cmbweather.Items.Contains(var_loc)) return "";
			_tblwea.dataTable.Rows.Add(var_loc);
			_reloadweathercombo();
			_cmbweather.SelectedIndex = _cmbweather.Items.IndexOf(var_loc);
			return "";
		}

		// Lightning: from the flash, the sound covers 0.343 m a millisecond.
		DateTime lightningFlash;
		private string _buttlightstart_click()
		{
			var_df = "0";
			var_sos = "0.343";
			_buttlightstart.Enabled = false;
			_buttlightstop.Enabled = true;
			lightningFlash = DateTime.Now;
			_timerlightning.Interval = 50;
			_timerlightning.Enabled = true;
			return "";
		}

		private string _timerlightning_tick()
		{
			var_df = System.Math.Round(double.Parse(var_sos, cul) * (DateTime.Now - lightningFlash).TotalMilliseconds).ToString(cul);
			return "";
		}
		// The compass: the sun now, drawn as a line from the centre in its direction, with its altitude.
		private string _timer5_tick()
		{
			try
			{
				_sunfor(_jdnow());
				double az = double.Parse(var_s_az, cul), cx = 120, cy = 120;
				_frmcompass.line(_frmcompass.graphics, 0, 0, 240, 270, SystemColors.Control, true, true);
				_frmcompass.graphics.DrawEllipse(Pens.Black, 20, 20, 200, 200);
				foreach (string var_dir in new string[] { "N", "E", "S", "W" })
				{
					double a = "NESW".IndexOf(var_dir) * System.Math.PI / 2;
					_frmcompass.graphics.DrawString(var_dir, SystemFonts.DefaultFont, Brushes.Black, (float)(cx - 5 + 110 * System.Math.Sin(a)), (float)(cy - 7 - 110 * System.Math.Cos(a)));
				}
				_frmcompass.line(_frmcompass.graphics, (int)cx, (int)cy, (int)(cx + 95 * System.Math.Sin(az)), (int)(cy - 95 * System.Math.Cos(az)), Color.OrangeRed, false, false);
				_frmcompass.graphics.DrawString("Sun altitude: " + (double.Parse(var_s_ho, cul) * double.Parse(var_rad, cul)).ToString("F1", cul) + "\u00B0", SystemFonts.DefaultFont, Brushes.Black, 4, 246);
				_frmcompass.Refresh();
				return "";
			}
			catch (Exception e)
			{
				_timer5.Enabled = false;
				ShowError(e, "_timer5_tick");
				return "";
			}
		}

		private string _jdnow()
		{
			return (DateTime.UtcNow.ToOADate() + 2415018.5).ToString(cul);
		}

		// The Julian date of local noon (var_zt, plus an hour with var_sv 1) on the local day of var_jd.
		private double _localnoon(string var_jd)
		{
			double tz = double.Parse(var_zt, cul) + (var_sv == "1" ? 1 : 0);
			return System.Math.Floor(double.Parse(var_jd, cul) + tz / 24 - 0.5) + 1 - tz / 24;
		}

		// The sun at the Julian date var_jd, at var_gb/var_gl: var_s_az, var_s_ho, var_s_dez and var_r_sun,
		// and today's rise, transit and set in local hours.
		private string _sunfor(string var_jd)
		{
			double ra = double.Parse(_sun(_localnoon(var_jd).ToString(cul)), cul), dec = double.Parse(var_s_dez, cul), lat = double.Parse(var_gb, cul);
			double tran = 12 + 12 / System.Math.PI * System.Math.IEEERemainder(ra - double.Parse(var_sl, cul), 2 * System.Math.PI) / 1.0027379;
			double cosh = (System.Math.Sin(-0.833 * System.Math.PI / 180) - System.Math.Sin(lat) * System.Math.Sin(dec)) / (System.Math.Cos(lat) * System.Math.Cos(dec));
			double h = System.Math.Acos(cosh) * 12 / System.Math.PI / 1.0027379;
			var_s_tran = _hrs(tran.ToString(cul));
			var_s_rise = System.Math.Abs(cosh) > 1 ? "" : _hrs((tran - h).ToString(cul));
			var_s_set = System.Math.Abs(cosh) > 1 ? "" : _hrs((tran + h).ToString(cul));
			_azimuth(_sun(var_jd), var_s_dez);
			var_s_az = var_az;
			var_s_ho = var_ho;
			return "";
		}

		// A standard low-precision sun: declination var_s_dez, distance var_r_sun in AU and the local
		// sidereal time var_sl at var_gl; returns the right ascension, all angles in radians.
		private string _sun(string var_jd)
		{
			double n = double.Parse(var_jd, cul) - 2451545.0, rad = System.Math.PI / 180;
			double g = (357.528 + 0.9856003 * n) * rad;
			double lambda = (280.460 + 0.9856474 * n + 1.915 * System.Math.Sin(g) + 0.020 * System.Math.Sin(2 * g)) * rad;
			double eps = (23.439 - 0.0000004 * n) * rad;
			var_s_dez = System.Math.Asin(System.Math.Sin(eps) * System.Math.Sin(lambda)).ToString(cul);
			var_r_sun = (1.00014 - 0.01671 * System.Math.Cos(g) - 0.00014 * System.Math.Cos(2 * g)).ToString(cul);
			double sl = (18.697374558 + 24.06570982441908 * n) * 15 * rad + double.Parse(var_gl, cul);
			var_sl = (sl - 2 * System.Math.PI * System.Math.Floor(sl / (2 * System.Math.PI))).ToString(cul);
			return _atnq((System.Math.Cos(eps) * System.Math.Sin(lambda)).ToString(cul), System.Math.Cos(lambda).ToString(cul));
		}

		// The angle in [0, 2 pi) whose sine goes with x and cosine with y.
		private string _atnq(string var_x, string var_y)
		{
			double a = System.Math.Atan2(double.Parse(var_x, cul), double.Parse(var_y, cul));
			return (a < 0 ? a + 2 * System.Math.PI : a).ToString(cul);
		}

		// "hh:mm:ss" for var_x / 2 pi of a day.
		private string _degreetime(string var_x)
		{
			return TimeSpan.FromSeconds(System.Math.Round(double.Parse(var_x, cul) / (2 * System.Math.PI) * 86400)).ToString();
		}

		// "hh:mm" for var_x hours; "" for none.
		private string _hours2hhmm(string var_x)
		{
			if (var_x == "") return "";
			int m = (int)System.Math.Round(double.Parse(var_x, cul) * 60) % 1440;
			return (m / 60).ToString("D2", cul) + ":" + (m % 60).ToString("D2", cul);
		}

		// The moon phase images, in order.
		private string _readimages()
		{
			_ilphase.Clear();
			Other.FileSearch("_ilphase", "images\\moon", "*.gif");
			_ilphase.Sort(Other.GetComparer(1));
			return "";
		}

		// The moon's age in days at the Julian date var_jd, from the mean lunation.
		private string _moonage(string var_jd)
		{
			double age = (double.Parse(var_jd, cul) - 2451550.1) % 29.530588853;
			return (age < 0 ? age + 29.530588853 : age).ToString(cul);
		}

		// The moon table: the next 30 days from today at local noon, and today's image.
		private string _openmoon()
		{
			try
			{
				double noon = _localnoon(_jdnow());
				_lv3.Clear();
				for (int i = 0; i < 30; i++)
				{
					string var_jd = (noon + i).ToString(cul);
					double age = double.Parse(_moonage(var_jd), cul), ip = age / 29.530588853 * 2 * System.Math.PI;
					double dp = 2 * System.Math.PI * ((noon + i - 2451562.2) / 27.55454988 % 1);
					double dist = 60.4 - 3.3 * System.Math.Cos(dp) - 0.6 * System.Math.Cos(2 * ip - dp) - 0.5 * System.Math.Cos(2 * ip);
					_lv3.AddRow(_jddatetime(var_jd, "2"), age.ToString("F1", cul), (age / 29.530588853 * 360).ToString("F0", cul),
						(2 * System.Math.Atan(1737.4 / (dist * 6378.137)) * 180 / System.Math.PI * 60).ToString("F1", cul));
				}
				_showmoonphaseimage((double.Parse(_moonage(noon.ToString(cul)), cul) / 29.530588853 * _ilphase.Count).ToString(cul));
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_openmoon");
				return "";
			}
		}

		private string _lv3_selectionchanged()
		{
			if (_lv3.SelectedIndex >= 0)
				_showmoonphaseimage((double.Parse(_lv3.GetCell(_lv3.SelectedIndex, 1), cul) / 29.530588853 * _ilphase.Count).ToString(cul));
			return "";
		}

		// The world map, with the current position (red) and the point where the sun stands overhead (yellow).
		private string _mnuworldupdate_click()
		{
			try
			{
				_frmworldmap.drawImage(_frmworldmap.graphics, Other.GetBitmapFromString("images\\world.jpg"), 0, 0, 240, 120);
				double ra = double.Parse(_sun(_jdnow()), cul), gl = double.Parse(var_gl, cul);
				double sunlon = System.Math.IEEERemainder(ra - double.Parse(var_sl, cul) + gl, 2 * System.Math.PI);
				_mark(double.Parse(var_gb, cul), gl, Color.Red);
				_mark(double.Parse(var_s_dez, cul), sunlon, Color.Yellow);
				_frmworldmap.Refresh();
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_mnuworldupdate_click");
				return "";
			}
		}

		// A mark at latitude and longitude (radians) on the equirectangular world map.
		void _mark(double lat, double lon, Color colour)
		{
			int x = (int)((lon + System.Math.PI) / (2 * System.Math.PI) * 240), y = (int)((System.Math.PI / 2 - lat) / System.Math.PI * 120);
			_frmworldmap.line(_frmworldmap.graphics, x - 3, y - 3, x + 3, y + 3, colour, true, true);
		}
	}
}
