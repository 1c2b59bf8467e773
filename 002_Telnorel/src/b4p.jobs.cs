using System;
using System.Drawing;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Telnorel.EnhancedControls;

namespace Telnorel
{
	// The b4p methods that the first commit's lines call and do not hold, and the handlers that its
	// controls need.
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
				_aldirs.Sort(Other.GetComparar(1));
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
			string var_text = Regex.Replace(var_html, @"<(br|/p|/tr)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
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
		private string _buttlightstart_click()
		{
			var_df = "0";
			var_sos = "0.343";
			_buttlightstart.Enabled = false;
			_buttlightstop.Enabled = true;
			_timerlightning.Interval = 1000;
			_timerlightning.Enabled = true;
			return "";
		}

		private string _timerlightning_tick()
		{
			var_df = (double.Parse(var_df, cul) + System.Math.Round(double.Parse(var_sos, cul) * _timerlightning.Interval)).ToString(cul);
			return "";
		}
		private string _timer5_tick() { return ""; } // gap: issue 7
		private string _atnq(string var_x, string var_y) { return ""; } // gap: issue 7
		private string _degreetime(string var_x) { return ""; } // gap: issue 7
		private string _hours2hhmm(string var_x) { return ""; } // gap: issue 7
		private string _readimages() { return ""; } // gap: issue 7
		private string _openmoon() { return ""; } // gap: issue 7
		private string _mnuworldupdate_click() { return ""; } // gap: issue 7
	}
}
