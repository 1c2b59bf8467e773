using System;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Timers;
using NotifyIconDesktop;
using Serial;
using DecodeGPS;
using LibDesktop;
using dzHWdesktop;
using HTTP;
using Telnorel.Common;
using Telnorel.EnhancedControls;

namespace Telnorel {
	// The handlers of the weather, track, lightning, place, file and settings controls, and the date and
	// distance calculations.
	public partial class b4p {
		/// <summary>
		/// Fetches a weather page for the text in _txtwealocation and shows the result of _setdata
		/// in _txtweadata. A failure after the URL is built does not retry the download. The catch
		/// block saves the locals into localVars, sets err_buttweaupdate_click to 1 and calls this
		/// method again. That second call restores the locals, resets the flag to 0, shows the
		/// offline message, restores the cursor and returns.
		/// </summary>
		private string _buttweaupdate_click() {
			string	var_locdir="", var_loctext="", var_htmltext="", var_url=""; int __retry = 0;
			try {
				if(err_buttweaupdate_click > 0) { 
					var_url = localVars[3]; 
					var_htmltext = localVars[2]; 
					var_loctext = localVars[1]; 
					var_locdir = localVars[0]; 
					// Only the value 1 is handled; the catch block only ever stores __retry, which
					// is 1 at that point.
					if(err_buttweaupdate_click == 1) { 
						err_buttweaupdate_click = 0; 
						MessageBox.Show("Connection error or device is offline.", " Weather", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1).ToString(cul);
						System.Windows.Forms.Cursor.Current = bool.Parse("false".ToLower(cul)) ? System.Windows.Forms.Cursors.WaitCursor : System.Windows.Forms.Cursors.Default;
						return "";
					} 
				}
				// Wait cursor stays until a return path sets it back to the default.
				System.Windows.Forms.Cursor.Current = bool.Parse("true".ToLower(cul)) ? System.Windows.Forms.Cursors.WaitCursor : System.Windows.Forms.Cursors.Default;
				_panwealoc.Visible = bool.Parse("false".ToLower(cul));
				var_loctext = _txtwealocation.Text;
				// Text that Other.IsNumber accepts is used as a station number. Other text has its
				// spaces replaced and goes under "/US/", so "New York" gives
				// ".../US/New_York.html".
				if(Other.IsNumber(var_loctext) == "true") {
					var_locdir = "/global/stations/";
				}
				else {
					var_loctext = var_loctext.Replace(" ", "_");
					var_locdir = "/US/";
				}

				// __retry is set only after the URL is built. An exception before this point skips the
				// retry path and goes to ShowError.
				var_url = "http://mobile.wunderground.com" + var_locdir + var_loctext + ".html"; __retry=1;
				// Each old entry is removed before Add, so Add does not meet an existing key when
				// the button is pressed again.
				htControls.Remove("_response");
				_response = new HTTP.WebResponse();
				htControls.Add("_response", _response);
				// The object is registered by name only if it is not already present.
				if(!CEnhancedObject.htShemotAzamim.Contains(_response)) CEnhancedObject.htShemotAzamim.Add(_response, "_response");
				htControls.Remove("_request");
				_request = new HTTP.WebRequest(var_url);
				htControls.Add("_request", _request);
				if(!CEnhancedObject.htShemotAzamim.Contains(_request)) CEnhancedObject.htShemotAzamim.Add(_request, "_request");
				_response.Value = _request.GetResponse();
				// The finally block closes the response even when reading the body throws. The
				// exception still reaches the outer catch with __retry set.
				try {
					var_htmltext = _response.GetString();
				}
				finally {
					_response.Close();
				}
				_txtweadata.Text = _setdata(var_htmltext);
				_imgbuttlastweather.Visible = bool.Parse("false".ToLower(cul));
				System.Windows.Forms.Cursor.Current = bool.Parse("false".ToLower(cul)) ? System.Windows.Forms.Cursors.WaitCursor : System.Windows.Forms.Cursors.Default;
				return "";
			}
			catch(Exception __ex) {
				if(__retry > 0) {
					lastError = __ex;
					err_buttweaupdate_click = __retry;
					localVars = new string[]{var_locdir,var_loctext,var_htmltext,var_url};
					return _buttweaupdate_click();
				}
				ShowError(__ex, "_buttweaupdate_click");
			}
			return "";
		}
		/// <summary>
		/// Starts a tracking session after checking the signal and the file name. It writes header
		/// content to a track GPX, a waypoint GPX and a CSV file. It then reopens all three for
		/// appending and keeps them in htStreams under "c4", "c3" and "c2". Finally it starts
		/// _timer2 and runs one tick at once.
		/// </summary>
		private string _buttwptactivate_click() {
			string	var_b=""; 
			try {
				// Nothing is created while _signallost reports a lost signal.
				if(_signallost("1").ToLower(cul) == "true") {
					return "";
				}
				
				if(_txtwptname.Text == "") {
					MessageBox.Show("No file name specified.", " Tracking", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1).ToString(cul);
					return "";
				}
				if(File.Exists(Path.Combine(b4pdir, b4pdir + "\\tracks\\trk\\track-" + _txtwptname.Text + ".gpx")).ToString(cul).ToLower(cul) == "true") {
					// Answering No clears the name and aborts.
					if(MessageBox.Show("A GPX tracking file with this name already exists. Overwrite?", " Tracking", MessageBoxButtons.YesNo, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1) == DialogResult.No) {
						_txtwptname.Text = "";
						return "";
					}
				}

				// The current position is copied into var_ggb, var_ggl and var_ggh, which the
				// start waypoint below is built from. When the Tokyo box is checked, _tokyo2wgs84
				// is called with longitude first, then latitude.
				var_ggb = var_geo_lat;
				var_ggl = var_geo_lon;
				var_ggh = var_geo_alt;
				if(_chktokyo.Checked.ToString(cul).ToLower(cul) == "true") {
					_tokyo2wgs84(var_ggl, var_ggb);
				}
				_drawcounter("0");
				_labmark.Left = _buttwptactivate.Left;
				_frmwaypoint.Refresh();
				// The waypoint counter restarts at "0" for the new session.
				var_wpt = "0";
				// The track header stops inside an open gpx, trk and trkseg. The file is not
				// complete XML until points and closing tags are appended through the stream
				// reopened below.
				var_b = var_b + "<?xml version=" + '"'.ToString(cul) + "1.0" + '"'.ToString(cul) + " encoding=" + '"'.ToString(cul) + "UTF-8" + '"'.ToString(cul) + " standalone=" + '"'.ToString(cul) + "no" + '"'.ToString(cul) + " ?>" + "\r\n";
				var_b = var_b + "<gpx xmlns=" + '"'.ToString(cul) + "http://www.topografix.com/GPX/1/1" + '"'.ToString(cul) + " creator=" + '"'.ToString(cul) + "Chikyu5" + '"'.ToString(cul) + " version=" + '"'.ToString(cul) + "1.00" + '"'.ToString(cul) + " xmlns:xsi=" + '"'.ToString(cul) + "http://www.w3.org/2001/XMLSchema-instance" + '"'.ToString(cul) + " xsi:schemaLocation=" + '"'.ToString(cul) + "http://www.topografix.com/GPX/1/1 http://www.topografix.com/GPX/1/1/gpx.xsd" + '"'.ToString(cul) + ">" + "\r\n";
				var_b = var_b + "<metadata>" + "\r\n";
				var_b = var_b + "  <time>" + _gps2date(_gps.UTCDate) + "T" + _gps2time(_gps.UTCTime) + "Z</time>" + "\r\n";
				var_b = var_b + "</metadata>" + "\r\n";
				var_b = var_b + "<trk>" + "\r\n";
				// The track name is XML-escaped inside the document, but the raw text is used in
				// the file paths.
				var_b = var_b + "  <name>" + System.Security.SecurityElement.Escape(_txtwptname.Text) + "</name>" + "\r\n";
				var_b = var_b + "    <trkseg>";
				// Opened with false to write the header. Each key is closed and removed right
				// after, so the same key can be added again when the files are reopened for
				// appending.
				htStreams.Add("c4", new CStreamWriter(Path.Combine(b4pdir, "tracks\\trk\\track-" + _txtwptname.Text + ".gpx"), false, System.Text.Encoding.UTF8));
				((StreamWriter)htStreams["c4"]).WriteLine(var_b);
				if(htStreams.Contains("c4")) {
					((IStream)htStreams["c4"]).Close();
					htStreams.Remove("c4");
					System.GC.Collect();
				}

				// The waypoint file gets its own header and a "Start" waypoint at the captured
				// position, with gpx left open.
				var_b = "<?xml version=" + '"'.ToString(cul) + "1.0" + '"'.ToString(cul) + "?>" + "\r\n";
				var_b = var_b + "<gpx version=" + '"'.ToString(cul) + "1.1" + '"'.ToString(cul) + "";
				var_b = var_b + " creator=" + '"'.ToString(cul) + "Chikyu5" + '"'.ToString(cul) + ">" + "\r\n";
				var_b = var_b + "  <time>" + _gps2date(_gps.UTCDate) + "T" + _gps2time(_gps.UTCTime) + "Z</time>" + "\r\n";
				var_b = var_b + "  <wpt lat=" + '"'.ToString(cul) + var_ggb + '"'.ToString(cul) + " lon=" + '"'.ToString(cul) + var_ggl + '"'.ToString(cul) + ">" + "\r\n";
				var_b = var_b + "    <ele>" + var_ggh + "</ele>" + "\r\n";
				var_b = var_b + "    <time>" + _gps2date(_gps.UTCDate) + "T" + _gps2time(_gps.UTCTime) + "Z</time>" + "\r\n";
				var_b = var_b + "    <name>Start</name>" + "\r\n";
				var_b = var_b + "    <sym>http://www.icons.example/gooicons/start.png</sym>" + "\r\n";
				var_b = var_b + "  </wpt>";
				htStreams.Add("c3", new CStreamWriter(Path.Combine(b4pdir, "tracks\\wpt\\waypoint-" + _txtwptname.Text + ".gpx"), false, System.Text.Encoding.UTF8));
				((StreamWriter)htStreams["c3"]).WriteLine(var_b);
				if(htStreams.Contains("c3")) {
					((IStream)htStreams["c3"]).Close();
					htStreams.Remove("c3");
					System.GC.Collect();
				}

				// The CSV header names the column order that any later rows are expected to
				// follow.
				htStreams.Add("c2", new CStreamWriter(Path.Combine(b4pdir, "tracks\\csv\\" + _txtwptname.Text + ".csv"), false, System.Text.Encoding.ASCII));
				((StreamWriter)htStreams["c2"]).WriteLine("Date,Time,Latitude,Longitude,Altitude,Distance,Speed,Course,#Sats");
				if(htStreams.Contains("c2")) {
					((IStream)htStreams["c2"]).Close();
					htStreams.Remove("c2");
					System.GC.Collect();
				}

				// Stop and Pause become available, while Activate and the name controls are locked
				// until tracking ends.
				_buttwptstop.Enabled = bool.Parse("true".ToLower(cul));
				_buttwptpause.Enabled = bool.Parse("true".ToLower(cul));
				_buttwptactivate.Enabled = bool.Parse("false".ToLower(cul));
				_txtwptname.Enabled = bool.Parse("false".ToLower(cul));
				_cmbwptname.Enabled = bool.Parse("false".ToLower(cul));
				// Reopened with true and left open in htStreams. Adding a key that is still
				// present would throw, which is why each earlier block removes its key.
				htStreams.Add("c3", new CStreamWriter(Path.Combine(b4pdir, "tracks\\wpt\\waypoint-" + _txtwptname.Text + ".gpx"), true, System.Text.Encoding.UTF8));
				htStreams.Add("c2", new CStreamWriter(Path.Combine(b4pdir, "tracks\\csv\\" + _txtwptname.Text + ".csv"), true, System.Text.Encoding.UTF8));
				htStreams.Add("c4", new CStreamWriter(Path.Combine(b4pdir, "tracks\\trk\\track-" + _txtwptname.Text + ".gpx"), true, System.Text.Encoding.UTF8));
				// The reference position for later waypoints starts at the current
				// var_new_lon/var_new_lat, and the sample count restarts at "0".
				var_wpt_lon = var_new_lon;
				var_wpt_lat = var_new_lat;
				var_samples = "0";
				// The interval list holds minutes, converted here to milliseconds; "0.5" gives
				// 30000 ms.
				_timer2.Interval = (int)(System.Convert.ToDouble(_cmbwptinterval.Items[_cmbwptinterval.SelectedIndex].ToString(), cul) * 60000d);
				_timer2.Enabled = bool.Parse("true".ToLower(cul));
				// One tick is run immediately so the first sample does not wait a full interval.
				_timer2_tick();
				var_tracking = "true";
				_labtrack.Text = "Tracking activated. Press [Pause] to temporarily halt or [Stop] to finish.";
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_buttwptactivate_click");
			}
			return "";
		}
		/// <summary>
		/// Wraps an hour value into the range 0 to under 24 by subtracting whole days. For example,
		/// "27.5" gives 27.5 - 1*24 = 3.5 and "-3" gives -3 - (-1)*24 = 21. Empty input counts as
		/// 0.
		/// </summary>
		private string _hrs(string var_x) {
			try {
				return ((var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) - System.Math.Floor((var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) / 24d) * 24d).ToString(cul);
			}
			catch(Exception __ex) {
				ShowError(__ex, "_hrs");
			}
			return "";
		}
		/// <summary>
		/// Stops the lightning timer and shows a time and a distance derived from var_df and
		/// var_sos.
		/// </summary>
		private string _buttlightstop_click() {
			try {
				_timerlightning.Enabled = bool.Parse("false".ToLower(cul));
				// The time is var_df / var_sos / 1000, rounded to 2 places; var_df 1715 and
				// var_sos 0.343 give "5 sec". An empty var_sos parses as 0, and the double
				// division then yields Infinity or NaN text instead of throwing.
				_imgbutttime.Text = System.Convert.ToString(System.Math.Round((var_df == "" ? 0d : System.Convert.ToDouble(var_df, cul)) / (var_sos == "" ? 0d : System.Convert.ToDouble(var_sos, cul)) / 1000d,2), cul) + " sec";
				// var_df is shown as metres and multiplied by 3.281 for feet; 1715 gives 5627.
				_imgbuttres.Text = "Distance: " + var_df + " meters, " + System.Convert.ToString(System.Math.Round((var_df == "" ? 0d : System.Convert.ToDouble(var_df, cul)) * 3.281,0), cul) + " feet";
				Other.Sound(Path.Combine(b4pdir, b4pdir + "\\thunder.wav"));
				_buttlightstart.Enabled = bool.Parse("true".ToLower(cul));
				_buttlightstop.Enabled = bool.Parse("false".ToLower(cul));
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_buttlightstop_click");
			}
			return "";
		}
		/// <summary>
		/// Saves a place file. Names that are empty or start with a space are refused, and a lost
		/// signal stops it too. _meanaverage runs before _createkml.
		/// </summary>
		private string _buttgoosave_click() {
			try {
				if(_txtgooname.Text == "" || Other.SubString(_txtgooname.Text, 0, 1) == " ") {
					MessageBox.Show("No file name specified.", " Place Files", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1).ToString(cul);
					return "";
				}
				
				if(_signallost("1").ToLower(cul) == "true") {
					return "";
				}
				
				_meanaverage();
				_createkml();
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_buttgoosave_click");
			}
			return "";
		}
		/// <summary>
		/// Closing the compass form stops _timer5.
		/// </summary>
		private string _frmcompass_close() {
			try {
				_timer5.Enabled = bool.Parse("false".ToLower(cul));
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_frmcompass_close");
			}
			return "";
		}
		/// <summary>
		/// Lists the files in the directory _aldirs[var_index], where an empty index means 0. Only
		/// file names, sorted with Other.GetComparer(1), go into _lstfiles. The first entry is
		/// selected when there is one.
		/// </summary>
		private string _getkmlfiles(string var_index) {
			string var_x = "";
			try {
				_alfiles.Clear();
				_lstfiles.Items.Clear();
				// Other.FileSearch is given the list's name "_alfiles" as a string, not the list
				// itself.
				Other.FileSearch("_alfiles", _aldirs[(int)(var_index == "" ? 0d : System.Convert.ToDouble(var_index, cul))].ToString(), "*").ToString(cul);
				_alfiles.Sort(Other.GetComparer(1));
				var_x = "0";
				double	__last = _alfiles.Count - 1d, __pos = System.Convert.ToDouble(var_x, cul);
				// With no files, __last is -1 and the loop does not run.
				for(;__pos<=__last;__pos++,var_x=__pos.ToString(cul)) {
					_lstfiles.Items.Add(Path.GetFileName(_alfiles[(int)(System.Convert.ToDouble(var_x, cul))].ToString()));
				}
				if(_alfiles.Count > 0d) {
					_lstfiles.SelectedIndex = 0;
				}
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_getkmlfiles");
			}
			return "";
		}
		/// <summary>
		/// Converts a Julian Day number to a calendar date and time of day using the standard Meeus
		/// steps. For values before 2299161 the Gregorian correction is skipped (Julian calendar).
		/// var_n is a shared field and is overwritten as a side effect.
		/// </summary>
		private string _jddatetime(string var_jdt, string var_modus) {
			string var_y="", var_y2="", var_x="", var_d="", var_m="", var_o="", var_month="", var_h="", var_day="", var_year="", var_i="", var_dd="";
			try {
				// Adding 0.5 moves the day boundary from noon to midnight. Then var_i is the whole
				// day and var_m the fraction. For example, 2451545.0 gives var_i 2451545 and var_m
				// 0.5.
				var_n = System.Convert.ToString((var_jdt == "" ? 0d : System.Convert.ToDouble(var_jdt, cul)) + 5.000000000000000E-01d, cul);
				var_i = System.Convert.ToString(System.Math.Floor(var_n == "" ? 0d : System.Convert.ToDouble(var_n, cul)), cul);
				var_m = System.Convert.ToString((var_n == "" ? 0d : System.Convert.ToDouble(var_n, cul)) - (var_i == "" ? 0d : System.Convert.ToDouble(var_i, cul)), cul);
				if((var_i == "" ? 0d : System.Convert.ToDouble(var_i, cul)) >= 2.299161E+06d) {
					// Gregorian correction: for 2451545, var_x = floor(584328.75 / 36524.25) = 15
					// and var_d = 2451545 + 1 + 15 - 3 = 2451558.
					var_x = System.Convert.ToString(System.Math.Floor(((var_i == "" ? 0d : System.Convert.ToDouble(var_i, cul)) - 1.867216250000000E+06d) / 36524.25d), cul);
					var_d = System.Convert.ToString((var_i == "" ? 0d : System.Convert.ToDouble(var_i, cul)) + 1d + (var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) - System.Math.Floor((var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) / 4d), cul);
				}
				if((var_i == "" ? 0d : System.Convert.ToDouble(var_i, cul)) < 2.299161E+06d) {
					var_d = var_i;
				}
				// Continuing the example: var_y2 = 2453082, var_y = 6715, var_h = 2452653, var_o =
				// floor(429 / 30.6001) = 14, and var_dd = 429 - 428 + 0.5 = 1.5.
				var_y2 = System.Convert.ToString((var_d == "" ? 0d : System.Convert.ToDouble(var_d, cul)) + 1.524000000000000E+03d, cul);
				var_y = System.Convert.ToString(System.Math.Floor(((var_y2 == "" ? 0d : System.Convert.ToDouble(var_y2, cul)) - 1.221000000000000E+02d) / 3.652500000000000E+02d), cul);
				var_h = System.Convert.ToString(System.Math.Floor(3.652500000000000E+02d * (var_y == "" ? 0d : System.Convert.ToDouble(var_y, cul))), cul);
				var_o = System.Convert.ToString(System.Math.Floor(((var_y2 == "" ? 0d : System.Convert.ToDouble(var_y2, cul)) - (var_h == "" ? 0d : System.Convert.ToDouble(var_h, cul))) / 3.060010000000000E+01d), cul);
				var_dd = System.Convert.ToString((var_y2 == "" ? 0d : System.Convert.ToDouble(var_y2, cul)) - (var_h == "" ? 0d : System.Convert.ToDouble(var_h, cul)) - System.Math.Floor(3.060010000000000E+01d * (var_o == "" ? 0d : System.Convert.ToDouble(var_o, cul))) + (var_m == "" ? 0d : System.Convert.ToDouble(var_m, cul)), cul);
				// var_o up to 13 maps to months 3 to 12. Larger values map to January or February
				// of the next year, so 14 gives month 1, year 6715 - 4715 = 2000.
				if((var_o == "" ? 0d : System.Convert.ToDouble(var_o, cul)) <= 1.300000000000000E+01d) {
					var_month = System.Convert.ToString((var_o == "" ? 0d : System.Convert.ToDouble(var_o, cul)) - 1d, cul);
					var_year = System.Convert.ToString((var_y == "" ? 0d : System.Convert.ToDouble(var_y, cul)) - 4.716000000000000E+03d, cul);
				}
				if((var_o == "" ? 0d : System.Convert.ToDouble(var_o, cul)) > 1.300000000000000E+01d) {
					var_month = System.Convert.ToString((var_o == "" ? 0d : System.Convert.ToDouble(var_o, cul)) - 13d, cul);
					var_year = System.Convert.ToString((var_y == "" ? 0d : System.Convert.ToDouble(var_y, cul)) - 4.715000000000000E+03d, cul);
				}
				var_day = System.Convert.ToString(System.Math.Floor(var_dd == "" ? 0d : System.Convert.ToDouble(var_dd, cul)), cul);
				// The day fraction becomes hours: day 1 with 0.5 left gives 12 hours, so the
				// example is 2000/01/01 at 12:00.
				var_dd = System.Convert.ToString(((var_dd == "" ? 0d : System.Convert.ToDouble(var_dd, cul)) - (var_day == "" ? 0d : System.Convert.ToDouble(var_day, cul))) * 24d, cul);

				
				// var_modus "0" gives yyyy/MM/dd, "1" adds " - " and the time from _hours2hhmm,
				// "2" gives MM/dd, and "3" gives the time alone. Empty input takes a second pass
				// as "0"; any other value leaves the loop and returns "".
				bool __flag = false;
				string __select = var_modus;
				while(true) {
					if(__select == "0") {
						return var_year + "/" + ((int)(var_month == "" ? 0d : System.Convert.ToDouble(var_month, cul))).ToString("D2", cul) + "/" + ((int)(var_day == "" ? 0d : System.Convert.ToDouble(var_day, cul))).ToString("D2", cul);
					}
					if(__select == "1") {
						return var_year + "/" + ((int)(var_month == "" ? 0d : System.Convert.ToDouble(var_month, cul))).ToString("D2", cul) + "/" + ((int)(var_day == "" ? 0d : System.Convert.ToDouble(var_day, cul))).ToString("D2", cul) + " - " + _hours2hhmm(var_dd);
					}
					if(__select == "2") {
						return ((int)(var_month == "" ? 0d : System.Convert.ToDouble(var_month, cul))).ToString("D2", cul) + "/" + ((int)(var_day == "" ? 0d : System.Convert.ToDouble(var_day, cul))).ToString("D2", cul);
					}
					if(__select == "3") {
						return _hours2hhmm(var_dd);
					}
					if(__flag || __select != "") break;
					__select = "0";
				};
			}
			catch(Exception __ex) {
				ShowError(__ex, "_jddatetime");
			}
			return "";
		}
		/// <summary>
		/// Maps fix-quality indexes 0 to 3 to labels; var_posfix must already hold at least four
		/// slots.
		/// </summary>
		private string _fillgpsarrays() {
			try {
				var_posfix[0] = "NO FIX";
				var_posfix[1] = "GPS SPS";
				var_posfix[2] = "DGPS SPS";
				var_posfix[3] = "DGPS PPS";
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_fillgpsarrays");
			}
			return "";
		}
		/// <summary>
		/// Imperial is stored as var_metric = "1", with the two menu checks kept mutually
		/// exclusive.
		/// </summary>
		private string _mnuimperial_click() {
			try {
				_mnumetric.Checked = bool.Parse("false".ToLower(cul));
				_mnuimperial.Checked = bool.Parse("true".ToLower(cul));
				var_metric = "1";
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_mnuimperial_click");
			}
			return "";
		}
		/// <summary>
		/// Reuses the settings button handler.
		/// </summary>
		private string _mnugpssetting_click() {
			try {
				_buttsetting_click();
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_mnugpssetting_click");
			}
			return "";
		}
		/// <summary>
		/// Sorts the weather table view by its first column ascending and fills _cmbweather from
		/// that column in view order. It selects the first item if any, then writes the table to
		/// weather.csv with comma separators.
		/// </summary>
		private string _reloadweathercombo() {
			string var_x = "";
			try {
				_tblwea.dataTable.DefaultView.Sort = _tblwea.TableStyles[0].GridColumnStyles[0].MappingName + " ASC";
				_cmbweather.Items.Clear();
				var_x = "0";
				double	__last = _tblwea.dataTable.DefaultView.Count - 1d, __pos = System.Convert.ToDouble(var_x, cul);
				for(;__pos<=__last;__pos++,var_x=__pos.ToString(cul)) {
					_cmbweather.Items.Add(_tblwea.GetCell(_tblwea.TableStyles[0].GridColumnStyles[0].MappingName, (int)(System.Convert.ToDouble(var_x, cul)), true));
				}
				if(_cmbweather.Items.Count > 0) {
					_cmbweather.SelectedIndex = 0;
				}
				_tblwea.SaveCSV("weather.csv", ","[0], bool.Parse("false".ToLower(cul)));
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_reloadweathercombo");
			}
			return "";
		}
		/// <summary>
		/// Great-circle distance by the spherical law of cosines, with latitudes and longitudes in
		/// radians. The arc angle is scaled by var_rad and then by var_pi2 * 6378137 / 360. With
		/// var_rad = 180/π and var_pi2 = 2π, the result is whole metres on a 6378137 m sphere. For
		/// example, points 0.001 rad apart on the equator give 6378.
		/// </summary>
		private string _angdist(string var_gl0, string var_gb0, string var_gl1, string var_gb1) {
			string var_x = "";
			try {
				var_x = System.Convert.ToString(System.Math.Sin(var_gb0 == "" ? 0d : System.Convert.ToDouble(var_gb0, cul)) * System.Math.Sin(var_gb1 == "" ? 0d : System.Convert.ToDouble(var_gb1, cul)) + System.Math.Cos(var_gb0 == "" ? 0d : System.Convert.ToDouble(var_gb0, cul)) * System.Math.Cos(var_gb1 == "" ? 0d : System.Convert.ToDouble(var_gb1, cul)) * System.Math.Cos((var_gl1 == "" ? 0d : System.Convert.ToDouble(var_gl1, cul)) - (var_gl0 == "" ? 0d : System.Convert.ToDouble(var_gl0, cul))), cul);
					// Only values strictly between -1 and 1 go to Acos. Identical points (exactly
					// 1) and antipodal points (exactly -1) both return "0".
					if((var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) < 1d && (var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) > -1d) {
					var_x = System.Convert.ToString(System.Math.Acos(var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) * (var_rad == "" ? 0d : System.Convert.ToDouble(var_rad, cul)), cul);
					var_x = System.Convert.ToString(System.Math.Floor((var_pi2 == "" ? 0d : System.Convert.ToDouble(var_pi2, cul)) * 6.378137000000000E+06d * (var_x == "" ? 0d : System.Convert.ToDouble(var_x, cul)) / 3.600000000000000E+02d), cul);
				}
					else {
					var_x = "0";
				}
				return var_x;
			}
			catch(Exception __ex) {
				ShowError(__ex, "_angdist");
			}
			return "";
		}
		/// <summary>
		/// Applies the chosen rate to _serial1; an empty value sets 0.
		/// </summary>
		private string _cmbgpsrate_selectionchanged(string var_index, string var_value) {
			try {
				_serial1.BitRate = (int)(var_value == "" ? 0d : System.Convert.ToDouble(var_value, cul));
				return "";
			}
			catch(Exception __ex) {
				ShowError(__ex, "_cmbgpsrate_selectionchanged");
			}
			return "";
		}
	}
}
