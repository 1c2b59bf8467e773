/*
 * Builds the program's runtime objects at start and handles several menu, button and selection
 * events. _app_start creates each helper object, registers it under its name in htControls and by
 * reference in CEnhancedObject.htShemotAzamim, and wires events to CEnhancedObject.MetapelEruim.
 * It then restores settings from gps.ini and origin.txt, or sets defaults when they are absent.
 * The handlers read and write the shared var_ string fields, where an empty string counts as 0,
 * and the shared htStreams table, where the key "c1" holds the one open reader. Every method
 * returns an empty string and sends any exception to ShowError with its own name.
 */
using Telnorel.EnhancedControls;
using System;
using System.Drawing;
using System.Windows.Forms;
using ControlsExDevice;
using Serial;
using System.IO;

namespace Telnorel
{
	// The start, and the handlers of the sun, weather, place, track, file, raw data and calculator controls.
	public partial class b4p  {

		/// <summary>
		/// Builds a multi-line summary from the shared var_ fields and shows it in a modal message
		/// box.
		/// </summary>
		private string _buttcompsun_click()
		{
			// Accumulates the message text one labelled line at a time.
			string var_buf = "";
			
			// _timer5 is switched off before the modal box and back on only after it closes, so
			// its ticks do not run while the box is open.
			try{
				// ------------------------------------------------
				_timer5.Enabled = bool.Parse("false".ToLower(cul));
				// ------------------------------------------------
				// asimut
				var_buf = "Azimuth: " + ((( var_s_az==""?0:double.Parse(var_s_az, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)))).ToString("N2", cul) + '\u00B0'.ToString(cul) + "\r\n";
				// Each angle is the stored value times var_rad, formatted with two decimals and a
				// degree sign.
				var_buf = var_buf + "Altitude: " + ((( var_s_ho==""?0:double.Parse(var_s_ho, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)))).ToString("N2", cul) + '\u00B0'.ToString(cul) + "\r\n";
				// merhak
				var_buf = var_buf + "Distance: " + ((var_r_sun==""?0:double.Parse(var_r_sun, cul))).ToString("N5", cul) + " AU\r\n";
				// The maximum elevation formula depends on the sign of var_gb, so the label is
				// written first and the value is appended by one of two branches.
				var_buf = var_buf + "Max elevation: ";
				// Example: var_gb*var_rad = 50 and var_s_dez*var_rad = 10 give 90 - 50 + 10 =
				// 50.0. var_gb*var_rad = -30 and var_s_dez*var_rad = -10 take the else branch and
				// give 90 - 30 + 10 = 70.0. A value of exactly 0 also takes the else branch.
				if( (var_gb==""?0:double.Parse(var_gb, cul)) > 0.0 )
				{
					// gova maksimali
					var_buf = var_buf + ((90.0 - (var_gb==""?0:double.Parse(var_gb, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)) + (var_s_dez==""?0:double.Parse(var_s_dez, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)))).ToString("N1", cul) + '\u00B0'.ToString(cul) + "\r\n";
				}
				else
				{
					// gova maksimali
					var_buf = var_buf + ((90.0 + (var_gb==""?0:double.Parse(var_gb, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)) - (var_s_dez==""?0:double.Parse(var_s_dez, cul)) * (var_rad==""?0:double.Parse(var_rad, cul)))).ToString("N1", cul) + '\u00B0'.ToString(cul) + "\r\n";
				}
				// var_r_sun is divided by the fixed constant and multiplied by var_pi2, and the
				// result is passed as a string to _degreetime for formatting.
				var_buf = var_buf + "Light time: " + this._degreetime(((var_r_sun==""?0:double.Parse(var_r_sun, cul)) / 173.14463348442 * (var_pi2==""?0:double.Parse(var_pi2, cul))).ToString(cul)) + "\r\n";
				// The rise, transit and set fields hold hours as strings, and _hours2hhmm turns
				// them into clock text.
				var_buf = var_buf + "Rise: " + this._hours2hhmm( var_s_rise ) + "\r\n";
				var_buf = var_buf + "Transit: " + this._hours2hhmm( var_s_tran ) + "\r\n";
				var_buf = var_buf + "Set: " + this._hours2hhmm( var_s_set );
				// The result of Show is discarded, because the box has only an OK button.
				MessageBox.Show(var_buf, " Sun", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1).ToString(cul);
				// ------------------------------------------------
				_timer5.Enabled = bool.Parse("true".ToLower(cul));
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_buttcompsun_click"); return "";}
		}
		
		/// <summary>
		/// Start-up sequence. Later steps read objects made by earlier ones, so the order matters.
		/// For example, the weather combo must be filled before gps.ini sets its index, and the GPS
		/// objects exist before the ini values are applied.
		/// </summary>
		private string _app_start()
		{
			// Row index kept as a string, because GetCell reads it back through the same
			// empty-as-zero parse.
			string var_row = "";
			// Index of the last row in the sorted weather view.
			double var_last = 0;
			// Numeric loop counter kept in step with var_row.
			double var_pos = 0;
			// Holds the most recent ReadLine result, so a null can be swapped for "@eof@".
			string var_line = "";

			try{
				// Each object is registered the same way: remove any old entry under the name,
				// create the object, add it, then add the reverse mapping only if it is not there
				// yet. This lets the start run again without failing on a duplicate key.
				htControls.Remove("_reg");
				// _reg gets its root key before _registration runs.
				_reg = new Registry.Registry();
				htControls.Add("_reg", _reg);
				if( !CEnhancedObject.htShemotAzamim.Contains(_reg)) CEnhancedObject.htShemotAzamim.Add(_reg, "_reg");
				// ------------------------------------------------
				_reg.RootKey(Registry.Registry.rtCurrentUser);
				// ------------------------------------------------
				htControls.Remove("_input");
				// _input is created before _registration is called.
				_input = new ControlsExDevice.InputBox();
				htControls.Add("_input", _input);
				if( !CEnhancedObject.htShemotAzamim.Contains(_input)) CEnhancedObject.htShemotAzamim.Add(_input, "_input");
				// ------------------------------------------------
				this._registration();
				// ------------------------------------------------
				htControls.Remove("_systime");
				_systime = new SysTime.SysTime();
				htControls.Add("_systime", _systime);
				if( !CEnhancedObject.htShemotAzamim.Contains(_systime)) CEnhancedObject.htShemotAzamim.Add(_systime, "_systime");
				// The condition is always true, so this shows the wait cursor. The matching call
				// near the end restores the default cursor.
				System.Windows.Forms.Cursor.Current = bool.Parse("true".ToLower(cul))?System.Windows.Forms.Cursors.WaitCursor:System.Windows.Forms.Cursors.Default;
				// ------------------------------------------------
				htControls.Remove("_hard");
				_hard = new System.Hardware();
				htControls.Add("_hard", _hard);
				if( !CEnhancedObject.htShemotAzamim.Contains(_hard)) CEnhancedObject.htShemotAzamim.Add(_hard, "_hard");
				// ------------------------------------------------
				htControls.Remove("_lv1");
				// The raw-data list fills a 240 by 270 area of frmGPSRaw with two columns, Param
				// and Value.
				_lv1 = new ListView.Listview( (Control)CEnhancedObject.GetControlStringOrRef("frmGPSRaw"), 0, 0, 240, 270 );
				htControls.Add("_lv1", _lv1);
				if( !CEnhancedObject.htShemotAzamim.Contains(_lv1)) CEnhancedObject.htShemotAzamim.Add(_lv1, "_lv1");
				_lv1.AddColumn("Param", 117, 0,  bool.Parse("false".ToLower(cul)));
				_lv1.AddColumn("Value", 120, 0,  bool.Parse("false".ToLower(cul)));
				_lv1.FullRowSelect = bool.Parse("true".ToLower(cul));
				htControls.Remove("_lv3");
				// The moon list sits 130 pixels down on frmMoon, below the area the moon phase
				// image is drawn into.
				_lv3 = new ListView.Listview( (Control)CEnhancedObject.GetControlStringOrRef("frmMoon"), 0, 130, 240, 140 );
				htControls.Add("_lv3", _lv3);
				if( !CEnhancedObject.htShemotAzamim.Contains(_lv3)) CEnhancedObject.htShemotAzamim.Add(_lv3, "_lv3");
				// Selection changes go to the shared event dispatcher, like the other wired
				// events.
				_lv3.SelectionChanged += new EventHandler(CEnhancedObject.MetapelEruim);
				_lv3.AddColumn("Day", 70, 0,  bool.Parse("false".ToLower(cul)));
				_lv3.AddColumn("Age [d]", 50, 1,  bool.Parse("false".ToLower(cul)));
				_lv3.AddColumn("Phase [" + '\u00B0'.ToString(cul) + "]", 50, 1,  bool.Parse("false".ToLower(cul)));
				_lv3.AddColumn("Size [']", 50, 1,  bool.Parse("false".ToLower(cul)));
				_lv3.FullRowSelect = bool.Parse("true".ToLower(cul));
				// ------------------------------------------------
				if( cPPC == "true" )
				{
					// On the cPPC platform the timer runs every 2000 ms and a notify icon is
					// added. The desktop branch uses 1000 ms and disables the backlight and
					// minimize menus.
					_timer1.Interval = 2000;
					_hard.GCCollect();
				htControls.Remove("_ni");
				_ni = new NotifyIconNS.NotifyIcon();
				htControls.Add("_ni", _ni);
				if( !CEnhancedObject.htShemotAzamim.Contains(_ni)) CEnhancedObject.htShemotAzamim.Add(_ni, "_ni");
				_ni.Click += new EventHandler(CEnhancedObject.MetapelEruim);
				_ni.Add();
					var_browser = "\\windows\\iexplore.exe";
				}
				else
				{
					_timer1.Interval = 1000;
					_mnubacklight.Enabled = bool.Parse("false".ToLower(cul));
					_mnuminimize.Enabled = bool.Parse("false".ToLower(cul));
					// var_browser holds the platform-specific browser path for other handlers to
					// use.
					var_browser = "c:\\program files\\internet explorer\\iexplore.exe";
				}
				// ------------------------------------------------
				_frmgps.drawImage(_frmgps.graphics, this.Other.GetBitmapFromString("images\\banner.gif"), 0, 137, 240, 237);
				_frmgps.drawImage(_frmgps.graphics, this.Other.GetBitmapFromString("images\\screen.jpg"), 0, 0, 240, 136);
				_frmgps.Refresh();
				// ------------------------------------------------
				htControls.Remove("_converter");
				_converter = new DecodeGPS.Converter();
				htControls.Add("_converter", _converter);
				if( !CEnhancedObject.htShemotAzamim.Contains(_converter)) CEnhancedObject.htShemotAzamim.Add(_converter, "_converter");
				// ------------------------------------------------
				htControls.Remove("_serial1");
				_serial1 = new Serial.Serial();
				htControls.Add("_serial1", _serial1);
				if( !CEnhancedObject.htShemotAzamim.Contains(_serial1)) CEnhancedObject.htShemotAzamim.Add(_serial1, "_serial1");
				// ------------------------------------------------
				htControls.Remove("_gps");
				_gps = new DecodeGPS.GPS();
				htControls.Add("_gps", _gps);
				if( !CEnhancedObject.htShemotAzamim.Contains(_gps)) CEnhancedObject.htShemotAzamim.Add(_gps, "_gps");
				// Decoded GPS data is raised through the shared dispatcher.
				_gps.GPSDecoded += new EventHandler(CEnhancedObject.MetapelEruim);
				// ------------------------------------------------
				_imgsat.MyBitmap = this.Other.GetBitmapFromString("ant-off.gif");
				// ------------------------------------------------
				_tblwea.LoadCSV("weather.csv", ',', bool.Parse("false".ToLower(cul)),  bool.Parse("true".ToLower(cul)));
				// Sorts the weather view ascending by its first column, so the combo lists entries
				// in that order.
				_tblwea.dataTable.DefaultView.Sort = _tblwea.TableStyles[0].GridColumnStyles[0].MappingName + " ASC";
				var_row = "0";
				// Example: 3 rows give var_last = 2, and the loop adds rows 0, 1 and 2. An empty
				// table gives -1, and the loop adds nothing.
				var_last = _tblwea.dataTable.DefaultView.Count - 1.0;
				var_pos = (var_row == ""?0:double.Parse(var_row, cul));
				while( var_pos <= var_last )
				{
					// Adds the first-column cell of row var_row, read from the sorted view.
					_cmbweather.Items.Add(_tblwea.GetCell(_tblwea.TableStyles[0].GridColumnStyles[0].MappingName, (int)(var_row == ""?0:double.Parse(var_row, cul)), true));
					// Advances the numeric counter and its string copy together.
					var_row = (var_pos = var_pos + 1.0).ToString(cul);
				}
				// ------------------------------------------------
				if( File.Exists(Path.Combine(b4pdir,  "gps.ini")).ToString(cul).ToLower(cul) == "true" )
				{
					// gps.ini is read line by line in a fixed order: port index, rate index,
					// metric, time zone, sv, author, goo, am/pm, weather index, document, tokyo,
					// server.
					htStreams.Add("c1", new CStreamReader(Path.Combine(b4pdir,  "gps.ini"), System.Text.Encoding.UTF8));
					// Numeric lines go straight to double.Parse, so a missing line throws. The
					// catch block then closes the reader.
					_cmbgpsport.SelectedIndex = (int) double.Parse(((StreamReader)htStreams["c1"]).ReadLine(), cul);
					_cmbgpsrate.SelectedIndex = (int) double.Parse(((StreamReader)htStreams["c1"]).ReadLine(), cul);
					// A missing text line becomes "@eof@" instead of null.
					this.var_metric = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					this.var_zt = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					this.var_sv = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					this.var_author = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					_txtauthor.Text = var_author;
					this.var_goo = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					// "@eof@" is not a valid bool, so a short file fails here as well.
					_chkampm.Checked = bool.Parse(((var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line).ToLower(cul));
					// This works only because the weather combo was filled above, before this line
					// runs.
					_cmbweather.SelectedIndex = (int) double.Parse(((StreamReader)htStreams["c1"]).ReadLine(), cul);
					_txtdocument.Text = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					_chktokyo.Checked = bool.Parse(((var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line).ToLower(cul));
					_txtserver.Text = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					// ------------------------------------------------ if1
					if( htStreams.Contains("c1") )
					{
						((IStream)htStreams["c1"]).Close();
					// Removing "c1" after closing it frees the key for the origin.txt reader
					// below.
					htStreams.Remove("c1");
					System.GC.Collect(); }
				}
				else
				{
					// Defaults when gps.ini is absent: port index 6, the first rate, metric "0",
					// sv "0", and the author from _getownername.
					_cmbgpsport.SelectedIndex = 6;
					_cmbgpsrate.SelectedIndex = 0;
					var_metric = "0";
					// var_zt is not assigned in this branch, so the time-zone box below shows
					// whatever value var_zt holds after this call.
					this._gettimezone();
					var_sv = "0";
					var_author = this._getownername();
					_txtauthor.Text = var_author;
					var_goo = "";
					_chkampm.Checked = bool.Parse("false".ToLower(cul));
				}
				// Applies var_zt and var_sv to the controls whichever branch ran. An empty var_sv
				// selects index 0.
				_txtzt.Text = var_zt;
				_cmbsv.SelectedIndex = (int) (var_sv == ""?0:double.Parse(var_sv, cul));
				// ------------------------------------------------ if1
				if( this.CompareEqual(var_metric, "1" ) )
				{
					// Only "1" switches the menu to imperial. Any other value leaves the menu
					// states as they were.
					_mnuimperial.Checked = bool.Parse("true".ToLower(cul));
					_mnumetric.Checked = bool.Parse("false".ToLower(cul));
				}
				// ------------------------------------------------
				if( File.Exists(Path.Combine(b4pdir,  "origin.txt")).ToString(cul).ToLower(cul) == "true" )
				{
					// origin.txt holds the latitude on its first line and the longitude on its
					// second.
					htStreams.Add("c1", new CStreamReader(Path.Combine(b4pdir,  "origin.txt"), System.Text.Encoding.UTF8));
					this.var_ogn_lat = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					this.var_ogn_lon = (var_line = ((StreamReader)htStreams["c1"]).ReadLine()) == null ? "@eof@" : var_line;
					// ------------------------------------------------ if1
					if( htStreams.Contains("c1") )
					{
						((IStream)htStreams["c1"]).Close();
					htStreams.Remove("c1");
					System.GC.Collect(); }
				}
				else
				{
					// Without origin.txt the start position is 0, 0.
					var_ogn_lat = "0";
					var_ogn_lon = "0";
				}
				// The origin seeds both the last-known and the current position before
				// _fillgpsarrays runs.
				var_last_lat = var_ogn_lat;
				var_last_lon = var_ogn_lon;
				var_gb = var_ogn_lat;
				var_gl = var_ogn_lon;
				this._fillgpsarrays();
				// ------------------------------------------------
				_cmbwptinterval.SelectedIndex = 2;
				_cmbgoocom.SelectedIndex = 0;
				// ------------------------------------------------
				Directory.CreateDirectory(Path.Combine(b4pdir,  "documents"));
				Directory.CreateDirectory(Path.Combine(b4pdir,  "combined"));
				Directory.CreateDirectory(Path.Combine(b4pdir,  "tracks\\trk"));
				Directory.CreateDirectory(Path.Combine(b4pdir,  "tracks\\wpt"));
				Directory.CreateDirectory(Path.Combine(b4pdir,  "tracks\\csv"));
				// ------------------------------------------------
				dateFormat = "dd/mm/yyyy".ToLower(cul).Replace("m", "M");
				this._readimages();
				var_raw = "0";
				_frmwaypoint.line(_frmwaypoint.graphics, 0, 0, 240, 100, Color.Black, true, true);
				this._drawcounter("0");
				_txtwptname.Height = 20;
				_frmgps.show();
				// ------------------------------------------------ if1
				if( File.Exists(Path.Combine(b4pdir,  "gps.ini")).ToString(cul).ToLower(cul) == "false" )
				{
					// The settings panel opens only when gps.ini is missing, as on a first run.
					_pansetting.Visible = bool.Parse("true".ToLower(cul));
				}
				// ------------------------------------------------
				System.Windows.Forms.Cursor.Current = bool.Parse("false".ToLower(cul))?System.Windows.Forms.Cursors.WaitCursor:System.Windows.Forms.Cursors.Default;
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{
				// Closes and removes a reader left open by a failed read, so "c1" is free for the
				// next open.
				if( htStreams.Contains("c1") ) { ((IStream)htStreams["c1"]).Close(); htStreams.Remove("c1"); }
				ShowError(err,"_app_start"); return "";
			}
		}
		
		/// <summary>
		/// On its first attempt this loads lastweather.txt into the text box if the box is empty,
		/// then shows the weather form. Any exception on that attempt makes it call itself once
		/// with the error flag set. The second call skips the load and only shows the form.
		/// </summary>
		private string _buttweather_click()
		{
			// Stays 0 on the retry pass, so a second failure goes to ShowError instead of
			// recursing again.
			int var_retry = 0;

			try{
				// a second call after an error skips reloading the last weather report
				if (err_buttweather_click == 1)
				{
					// Clears the flag so the next normal click tries the load again.
					err_buttweather_click = 0;
				}
				else
				{
				var_retry = 1;
				// ------------------------------------------------
			if( _txtweadata.Text == "" )
			{
				// The file is read only when the box is empty, so text already shown is not
				// replaced.
				htStreams.Add("c1", new CStreamReader(Path.Combine(b4pdir,  "lastweather.txt"), System.Text.Encoding.UTF8));
				_txtweadata.Text = ((StreamReader)htStreams["c1"]).ReadToEnd();
				// ------------------------------------------------ if2
				if( htStreams.Contains("c1") )
				{
					((IStream)htStreams["c1"]).Close();
				htStreams.Remove("c1");
				System.GC.Collect(); }
				// The last-weather image is shown only after a successful read.
				_imgbuttlastweather.Visible = bool.Parse("true".ToLower(cul));
			}
				}
				// ------------------------------------------------
				_frmweather.show();
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ if( var_retry > 0 ) {lastError = err; err_buttweather_click = var_retry; localVars = new string[] {}; return _buttweather_click();}  ShowError(err,"_buttweather_click"); return "";}
		}
		
		private string _txttitle_gotfocus()
		{
			try{
				// Copies the name into the title box and clears the checkbox whenever the title
				// gets focus.
				_txttitle.Text = _txtgooname.Text;
				_chkset.Checked = bool.Parse("false".ToLower(cul));
				// ------------------------------------------------
				return "";
			}
			catch( Exception err )
			{ ShowError(err,"_txttitle_gotfocus"); return "";}
		}
		
		/// <summary>
		/// Toggles _timer2 between paused and running and updates the button caption and status
		/// text to match.
		/// </summary>
		private string _buttwptpause_click()
		{
			try{
				// ------------------------------------------------
				_labmark.Left = _buttwptpause.Left;
				// The Enabled flag is compared as text, as "true" or "false".
				if (_timer2.Enabled.ToString(cul).ToLower(cul) == "true" )
				{
					_timer2.Enabled = bool.Parse("false".ToLower(cul));
					_buttwptpause.Text = "Resume";
					_labtrack.Text = "Tracking paused, press [Resume] to continue or [Stop] to finish.";
				}
				else
				{
					_timer2.Enabled = bool.Parse("true".ToLower(cul));
					// Calls the tick handler once straight away, so resuming does not wait a full
					// interval.
					this._timer2_tick();
					_buttwptpause.Text = "Pause";
					_labtrack.Text = "Tracking resumed." + "\r\n" + "Press [Pause] to temporarily halt or [Stop] to finish.";
				}
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_buttwptpause_click"); return "";}
		}
		
		/// <summary>
		/// Deletes the selected file after confirmation, then reloads the list for the current
		/// folder.
		/// </summary>
		private string _buttfiledelete_click()
		{
			try{
				// ------------------------------------------------ if1
				if( !( _lstfiles.SelectedIndex >= 0 ) )
				{
					// ------------------------------------------------
					return "";
				}
				// ------------------------------------------------ if1
				if( MessageBox.Show("Delete " + Path.GetFileName(var_curfile) + "?", " File Manager", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.No )
				{
					// ------------------------------------------------
					return "";
				}
				// Path.Combine returns var_curfile unchanged when var_curfile is already a rooted
				// path.
				File.Delete(Path.Combine(b4pdir,  var_curfile));
				// ------------------------------------------------
				this._getkmlfiles(_lstdirs.SelectedIndex.ToString(cul));
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_buttfiledelete_click"); return "";}
		}
		
		private string _mnuraw_click()
		{
			try{
				// Clears the raw text each time, so it starts empty whenever it is shown again.
				_txtgpsraw.Text = "";
				_txtgpsraw.Visible = !_txtgpsraw.Visible;
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_mnuraw_click"); return "";}
		}
		
		private string _showmoonphaseimage( string var_x )
		{
			try{
				// Draws over the image area first, so the old phase picture does not show through.
				_frmmoon.line(_frmmoon.graphics, 0, 20, 240, 130, Color.Black, true, true);
				// The number is floored to pick an entry in _ilphase. Example: "3.7" selects entry
				// 3, and "" selects entry 0. An index outside the list throws, and ShowError
				// handles it.
				_frmmoon.drawImage(_frmmoon.graphics, this.Other.GetBitmapFromString((string)_ilphase[(int) System.Math.Floor(var_x==""?0:double.Parse(var_x, cul)) ]), 120, 25, 220, 125);
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_showmoonphaseimage"); return "";}
		}
		
		private string _buttviewge_click()
		{
			try{
				// ------------------------------------------------ if1
				if( !( _lstfiles.SelectedIndex >= 0 ) )
				{
					// ------------------------------------------------
					return "";
				}
				// _alfiles is used at the list's selected index, so the two must stay in the same
				// order.
				if( cPPC == "true" )
				{
					this.Other.Shell("\\ipaq file store\\GoogleMaps\\GoogleMaps.exe", _alfiles[_lstfiles.SelectedIndex].ToString());
				}
				else
				{
					// On the desktop the path is wrapped in quotes, so spaces in it survive as one
					// argument.
					this.Other.Shell("c:\\program files\\google\\google earth\\googleearth.exe", '\"'.ToString(cul) + _alfiles[_lstfiles.SelectedIndex].ToString() + '\"'.ToString(cul));
				}
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_buttviewge_click"); return "";}
		}
		
		private string _mnucalc_click()
		{
			try{
				if( cPPC == "true" )
				{
					// The calculator path is fixed for each platform, and no arguments are passed.
					this.Other.Shell("\\windows\\calc.exe", "");
				}
				else
				{
					this.Other.Shell("c:\\windows\\system32\\calc.exe", "");
				}
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_mnucalc_click"); return "";}
		}
		
		/// <summary>
		/// Copies the chosen name into the text box and warns when track-&lt;name&gt;.gpx already
		/// exists under tracks\trk.
		/// </summary>
		private string _cmbwptname_selectionchanged( string var_index, string var_value )
		{
			try{
				// ------------------------------------------------
				_txtwptname.Text = var_value;
				// ------------------------------------------------ if1
				if( File.Exists(Path.Combine(b4pdir,  b4pdir + "\\tracks\\trk\\track-" + var_value + ".gpx")).ToString(cul).ToLower(cul) == "true" )
				{
					// ------------------------------------------------
					MessageBox.Show("A GPX tracking file with this name already exists. It will be overwritten if you chose this file name.", " Tracking", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1).ToString(cul);
				}
				
				// ------------------------------------------------
				return "";
				
			}
			catch( Exception err )
			{ ShowError(err,"_cmbwptname_selectionchanged"); return "";}
		}
		
	}
}
