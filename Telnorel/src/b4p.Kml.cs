/*
 * Writes a single-placemark KML file for Google Earth from form fields, ends a GPX track and
 * waypoint recording, reacts to file list and world map menu events, and computes two angles into
 * shared fields. The stop handler copies the current position into var_ggb, var_ggl and var_ggh,
 * and the KML writer reads those same fields for its placemark. Open writers live in htStreams
 * under the keys "c1" to "c4". Every method catches any exception, reports it through ShowError
 * with its own name, and returns an empty string.
 */
namespace Telnorel
{
	using System;
	using System.IO;
	using System.Drawing;
	using System.Windows.Forms;
	using System.Text;
	using Telnorel.EnhancedControls;
	
	// The place file's KML, the end of a track recording, the chosen file, the world map and the azimuth.
	public partial class b4p
	{
		/// <summary>
		/// Results go only into var_az and var_ho; the return value is always empty. Each input
		/// string is parsed with cul, and an empty one counts as 0. The angles go straight into
		/// Math.Sin and Math.Cos, so they must be in radians. The difference var_sl minus var_r
		/// rotates the point, and var_gb tilts it, giving the components X, Y and Z.
		/// </summary>
		private string _azimuth (string var_r, string var_d)
		{
			string compX = "";
			string compY = "";
			string compZ = "";
			
			try
			{
				// The components are kept as strings and parsed again later with the same culture,
				// so the decimal separator written here is the one read back.
				compX = (-Math.Cos(var_d == "" ? 0.0 : double.Parse(var_d, cul)) * Math.Sin((var_sl == "" ? 0.0 : double.Parse(var_sl, cul)) - (var_r == "" ? 0.0 : double.Parse(var_r, cul)))).ToString(cul);
				
				compY = ((Math.Sin(var_d == "" ? 0.0 : double.Parse(var_d, cul)) * Math.Cos(var_gb == "" ? 0.0 : double.Parse(var_gb, cul)) - Math.Cos(var_d == "" ? 0.0 : double.Parse(var_d, cul)) * Math.Cos((var_sl == "" ? 0.0 : double.Parse(var_sl, cul)) - (var_r == "" ? 0.0 : double.Parse(var_r, cul))) * Math.Sin(var_gb == "" ? 0.0 : double.Parse(var_gb, cul)))).ToString(cul);
				
				compZ = ((Math.Sin(var_d == "" ? 0.0 : double.Parse(var_d, cul)) * Math.Sin(var_gb == "" ? 0.0 : double.Parse(var_gb, cul)) + Math.Cos(var_d == "" ? 0.0 : double.Parse(var_d, cul)) * Math.Cos((var_sl == "" ? 0.0 : double.Parse(var_sl, cul)) - (var_r == "" ? 0.0 : double.Parse(var_r, cul))) * Math.Cos(var_gb == "" ? 0.0 : double.Parse(var_gb, cul)))).ToString(cul);
				
				// The X and Y components, in that order, go to _atnq to give var_az.
				var_az = _atnq(compX, compY);
				
				// Elevation is atan(Z / sqrt(X²+Y²)). For example, var_d=0, var_gb=0 and var_sl
				// equal to var_r give X=0, Y=0, Z=1. The divisor is then 0, and double division
				// yields +Infinity instead of throwing, so var_ho becomes π/2.
				var_ho = (Math.Atan((compZ == "" ? 0.0 : double.Parse(compZ, cul)) / Math.Sqrt((compX == "" ? 0.0 : double.Parse(compX, cul)) * (compX == "" ? 0.0 : double.Parse(compX, cul)) + (compY == "" ? 0.0 : double.Parse(compY, cul)) * (compY == "" ? 0.0 : double.Parse(compY, cul))))).ToString(cul);
				
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_azimuth");
				
				return "";
			}
		}
		

		private string _mnuworld_click ()
		{
			try
			{
				// The update handler runs before the window is shown, so its changes are already
				// in place when the map appears.
				_mnuworldupdate_click();
				
				_frmworldmap.show();
				
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_mnuworld_click");
				
				return "";
			}
		}
		
		
		/// <summary>
		/// Declining the prompt returns at once. Otherwise the handler finishes the waypoint file
		/// with a Finish point and the closing tag, closes the three writers, and resets the
		/// controls so a new recording can be activated.
		/// </summary>
		private string _buttwptstop_click ()
		{
			string xresult = "";
			
			try
			{
				// Declining leaves recording running and the files open.
				if (MessageBox.Show("Stop track and waypoint recording?", " Tracks and Waypoints", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.No)
				{
					return "";
				}
				
				_labmark.Left = _buttwptstop.Left;
				
				_frmwaypoint.Refresh();
				
				_timer2.Enabled = bool.Parse("false".ToLower(cul));
				
				// The latest position is copied into the fields that _createkml also reads, so a
				// placemark saved after stopping uses this finish point.
				var_ggb = var_geo_lat;
				
				var_ggl = var_geo_lon;
				
				var_ggh = var_geo_alt;
				
				if (_chktokyo.Checked.ToString(cul).ToLower(cul) == "true")
				{
					_tokyo2wgs84(var_ggl, var_ggb);
				}
				
				var_wpt = "0";
				
				// GPX puts latitude and longitude in attributes, latitude first. The KML point
				// below is written longitude first.
				xresult = "  <wpt lat=" + '"'.ToString(cul) + var_ggb + '"'.ToString(cul) + " lon=" + '"'.ToString(cul) + var_ggl + '"'.ToString(cul) + ">\r\n";
				
				xresult = xresult + "    <ele>" + var_ggh + "</ele>\r\n";
				
				// The UTC date and time are joined with "T" and end with "Z", giving the timestamp
				// form GPX expects.
				xresult = xresult + "    <time>" + _gps2date(_gps.UTCDate) + "T" + _gps2time(_gps.UTCTime) + "Z</time>\r\n";
				
				xresult = xresult + "    <name>Finish</name>\r\n";
				
				xresult = xresult + "    <sym>http://www.torvetro.example/gooicons/finish.png</sym>\r\n";
				
				xresult = xresult + "  </wpt>";
				
				// The closing </gpx> follows the Finish waypoint directly, so the waypoint file is
				// complete before "c3" is closed.
				xresult = xresult + "</gpx>";
				
				((StreamWriter) htStreams["c3"]).WriteLine(xresult);
				
				if (htStreams.Contains("c3"))
				{
					((IStream)htStreams["c3"]).Close();
					htStreams.Remove("c3");
					System.GC.Collect();
				}
				
				// Nothing more is written to "c2"; it is only closed and its key removed.
				if (htStreams.Contains("c2"))
				{
					((IStream)htStreams["c2"]).Close();
					htStreams.Remove("c2");
					System.GC.Collect();
				}
				
				((StreamWriter) htStreams["c4"]).WriteLine("    </trkseg>\r\n  </trk>\r\n</gpx>");
				
				// The track file needs its open segment, track and root closed, in that order,
				// before the writer is released.
				if (htStreams.Contains("c4"))
				{
					((IStream)htStreams["c4"]).Close();
					htStreams.Remove("c4");
					System.GC.Collect();
				}
				
				_labtrack.Text = "Track recording finished.\r\nSelect another file name and press [Activate] for a new track or press (ok) to close track recording.";
				
				((int) MessageBox.Show("Track and waypoint files saved.", " Tracks and Waypoints", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)).ToString(cul);
				
				// Stop and Pause are turned off and the naming controls turned on, so the next
				// recording can only begin through Activate with a new file name.
				_buttwptstop.Enabled = bool.Parse("false".ToLower(cul));
				
				_buttwptpause.Enabled = bool.Parse("false".ToLower(cul));
				
				_buttwptactivate.Enabled = bool.Parse("true".ToLower(cul));
				
				_buttwptpause.Text = "Pause";
				
				_txtwptname.Enabled = bool.Parse("true".ToLower(cul));
				
				_cmbwptname.Enabled = bool.Parse("true".ToLower(cul));
				
				var_tracking = "false";
				
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_buttwptstop_click");
				
				return "";
			}
		}
		
		
		private string _lstfiles_selectionchanged (string var_index, string var_value)
		{
			try
			{
				// The index arrives as text and is parsed as a double, then truncated to int. "2"
				// selects _alfiles[2], and an empty index selects item 0.
				var_curfile = _alfiles[(int) (var_index == "" ? 0.0 : double.Parse(var_index, cul))].ToString();
				
				_fileopenshow();
				
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_lstfiles_selectionchanged");
				
				return "";
			}
		}
		
		
		/// <summary>
		/// The whole document is built in memory as one string. The file is written only after the
		/// overwrite question has been answered yes or skipped.
		/// </summary>
		private string _createkml ()
		{
			string serverUrl = "";
			string imageTag = "";
			string xresult = "";
			string description = "";
			string fileName = "";
			
			try
			{
				System.IO.Directory.CreateDirectory(System.IO.Path.Combine(b4pdir, "documents\\" + _txtdocument.Text));
				
				fileName = b4pdir + "\\documents\\" + _txtdocument.Text + "\\" + _txtgooname.Text + ".kml";
				
				// fileName already starts with b4pdir. When b4pdir is an absolute path,
				// Path.Combine returns the rooted second argument unchanged, so the check and the
				// writer both use fileName as built.
				if (File.Exists(System.IO.Path.Combine(b4pdir, fileName)).ToString(cul).ToLower(cul) == "true")
				{
					if (MessageBox.Show("File exists. Overwrite?", " KML", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) == DialogResult.No)
					{
						return "";
					}
				}
				
				serverUrl = _txtserver.Text;
				
				if (! CompareEqual(serverUrl, ""))
				{
					if (serverUrl[(int) (serverUrl.Length-1.0)].ToString(cul) != "/")
					{
						serverUrl = serverUrl + "/";
					}
				}
				
				description = _txtdescription.Text;
				
				// The description goes inside CDATA as HTML, so line breaks become <br /> and no
				// XML escaping is applied. The document name and title are plain XML text, which
				// is why they are escaped.
				description = description.Replace("\r\n", "<br />");
				
				
				xresult = xresult + "<?xml version=" + '"'.ToString(cul) + "1.0" + '"'.ToString(cul) + " encoding=" + '"'.ToString(cul) + "UTF-8" + '"'.ToString(cul) + "?>\r\n";
				
				xresult = xresult + "<kml xmlns=" + '"'.ToString(cul) + "http://earth.google.com/kml/2.2" + '"'.ToString(cul) + ">\r\n";
				
				
				xresult = xresult + "<Document>\r\n";
				
				xresult = xresult + "	<name>" + System.Security.SecurityElement.Escape(_txtdocument.Text) + "</name>\r\n";
				
				
				// Two styles share one icon. The StyleMap links the normal state to #sn_icon52 and
				// the highlight state to #sh_icon52, and the placemark refers only to #msn_icon52.
				xresult = xresult + "	<Style id=" + '"'.ToString(cul) + "sn_icon52" + '"'.ToString(cul) + ">\r\n";
				
				xresult = xresult + "		<IconStyle>\r\n";
				
				xresult = xresult + "			<color>ffffaa55</color>\r\n";
				
				xresult = xresult + "			<Icon>\r\n";
				
				xresult = xresult + "				<href>http://maps.google.com/mapfiles/kml/pal3/icon52.png</href>\r\n";
				
				xresult = xresult + "			</Icon>\r\n";
				
				xresult = xresult + "			<hotSpot x=" + '"'.ToString(cul) + "0.5" + '"'.ToString(cul) + " y=" + '"'.ToString(cul) + "0" + '"'.ToString(cul) + " xunits=" + '"'.ToString(cul) + "fraction" + '"'.ToString(cul) + " yunits=" + '"'.ToString(cul) + "fraction" + '"'.ToString(cul) + "/>\r\n";
				
				xresult = xresult + "		</IconStyle>\r\n";
				
				xresult = xresult + "		<LabelStyle>\r\n";
				
				xresult = xresult + "			<color>ff00ffff</color>\r\n";
				
				xresult = xresult + "		</LabelStyle>\r\n";
				
				xresult = xresult + "		<ListStyle>\r\n";
				
				xresult = xresult + "		</ListStyle>\r\n";
				
				xresult = xresult + "	</Style>\r\n";
				
				
				xresult = xresult + "	<StyleMap id=" + '"'.ToString(cul) + "msn_icon52" + '"'.ToString(cul) + ">\r\n";
				
				xresult = xresult + "		<Pair>\r\n";
				
				xresult = xresult + "			<key>normal</key>\r\n";
				
				xresult = xresult + "			<styleUrl>#sn_icon52</styleUrl>\r\n";
				
				xresult = xresult + "		</Pair>\r\n";
				
				xresult = xresult + "		<Pair>\r\n";
				
				xresult = xresult + "			<key>highlight</key>\r\n";
				
				xresult = xresult + "			<styleUrl>#sh_icon52</styleUrl>\r\n";
				
				xresult = xresult + "		</Pair>\r\n";
				
				xresult = xresult + "	</StyleMap>\r\n";
				
				
				xresult = xresult + "	<Style id=" + '"'.ToString(cul) + "sh_icon52" + '"'.ToString(cul) + ">\r\n";
				
				xresult = xresult + "		<IconStyle>\r\n";
				
				xresult = xresult + "			<color>ffffaa55</color>\r\n";
				
				xresult = xresult + "			<scale>1.0</scale>\r\n";
				
				xresult = xresult + "			<Icon>\r\n";
				
				xresult = xresult + "				<href>http://maps.google.com/mapfiles/kml/pal3/icon52.png</href>\r\n";
				
				xresult = xresult + "			</Icon>\r\n";
				
				xresult = xresult + "			<hotSpot x=" + '"'.ToString(cul) + "0.5" + '"'.ToString(cul) + " y=" + '"'.ToString(cul) + "0" + '"'.ToString(cul) + " xunits=" + '"'.ToString(cul) + "fraction" + '"'.ToString(cul) + " yunits=" + '"'.ToString(cul) + "fraction" + '"'.ToString(cul) + "/>\r\n";
				
				xresult = xresult + "		</IconStyle>\r\n";
				
				xresult = xresult + "		<LabelStyle>\r\n";
				
				xresult = xresult + "			<color>ff00ffff</color>\r\n";
				
				xresult = xresult + "		</LabelStyle>\r\n";
				
				xresult = xresult + "		<ListStyle>\r\n";
				
				xresult = xresult + "		</ListStyle>\r\n";
				
				xresult = xresult + "	</Style>\r\n";
				
				xresult = xresult + "	<Placemark>\r\n";
				
				xresult = xresult + "		<name>" + System.Security.SecurityElement.Escape(_txttitle.Text) + "</name>\r\n";
				
				if (_txtphoto.Text != "")
				{
					
					imageTag = "<img src=" + '"'.ToString(cul) + serverUrl + _txtphoto.Text.ToLower(cul) + '"'.ToString(cul) + " />";
				}
				else
				{
					imageTag = "";
				}
				
				xresult = xresult + "		<description><![CDATA[" + imageTag + "<br /><br />" + description + "\r\n";
				
				if (_chkaddnamedate.Checked.ToString(cul).ToLower(cul) == "true")
				{
					xresult = xresult + "<br /><br />Author: " + _txtauthor.Text + "<br />\r\n";
					
					if (_chkampm.Checked.ToString(cul).ToLower(cul) == "true")
					{
						// Lowercasing then replacing m with M gives "MM/dd/yyyy", so minutes are
						// not shown in place of the month. The time replacements find no capitals
						// to change here, so "hh:mm:ss tt" keeps its 12-hour clock with an AM/PM
						// designator.
						dateFormat = "mm/dd/yyyy".ToLower(cul).Replace("m", "M");
						timeFormat = "hh:mm:ss tt".Replace("M", "m").Replace("S", "s").Replace("T", "t");
					}
					else
					{
						// This gives "dd/MM/yyyy" and the 24-hour "HH:mm:ss".
						dateFormat = "dd/mm/yyyy".ToLower(cul).Replace("m", "M");
						timeFormat = "HH:mm:ss".Replace("M", "m").Replace("S", "s").Replace("T", "t");
					}
					
					// The local clock time is printed, followed by the offset from _txtzt and the
					// var_sv value as labels.
					xresult = xresult + "Date: " + Convert.ToDateTime(DateTime.Now, cul).ToString(dateFormat, cul) + " " + Convert.ToDateTime(DateTime.Now, cul).ToString(timeFormat, cul) + " GMT " + _txtzt.Text + "H  DST=" + var_sv + "\r\n";
				}
				
				xresult = xresult + "<br /><br /><font size=" + '"'.ToString(cul) + "-1" + '"'.ToString(cul) + ">generated with torvetro chikyu</font><br />\r\n";
				
				// The UNREGISTERED marker is added only while _timerreg is running.
				if (_timerreg.Enabled.ToString(cul).ToLower(cul).ToLower(cul) == "true")
				{
					xresult = xresult + "UNREGISTERED\r\n";
				}
				
				xresult = xresult + "]]></description>\r\n";
				
				xresult = xresult + "		<LookAt id=" + '"'.ToString(cul) + "khLookAt532" + '"'.ToString(cul) + ">\r\n";
				
				xresult = xresult + "			<longitude>" + var_ggl + "</longitude>\r\n";
				
				xresult = xresult + "			<latitude>" + var_ggb + "</latitude>\r\n";
				
				xresult = xresult + "			<altitude>" + var_ggh + "</altitude>\r\n";
				
				// The view is set 3000 metres from the point, looking straight down (tilt 0) and
				// facing north (heading 0), relative to the ground.
				xresult = xresult + "			<range>3000</range>\r\n";
				
				xresult = xresult + "			<tilt>0</tilt>\r\n";
				
				xresult = xresult + "			<heading>0</heading>\r\n";
				
				xresult = xresult + "			<altitudeMode>relativeToGround</altitudeMode>\r\n";
				
				xresult = xresult + "		</LookAt>\r\n";
				
				xresult = xresult + "		<styleUrl>#msn_icon52</styleUrl>\r\n";
				
				xresult = xresult + "		<Point id=" + '"'.ToString(cul) + "khPoint687" + '"'.ToString(cul) + ">\r\n";
				
				// KML coordinates are longitude, latitude, altitude, with the altitude fixed at 0
				// here.
				xresult = xresult + "			<coordinates>" + var_ggl + "," + var_ggb + ",0</coordinates>\r\n";
				
				xresult = xresult + "		</Point>\r\n";
				
				xresult = xresult + "	</Placemark>\r\n";
				
				xresult = xresult + "</Document>\r\n";
				
				xresult = xresult + "</kml>\r\n";
				
				// The false and UTF8 arguments follow StreamWriter's path, append and encoding
				// order. An existing file is therefore replaced, and its bytes match the UTF-8
				// declaration. Hashtable.Add throws if "c1" is already present.
				htStreams.Add("c1", new CStreamWriter(System.IO.Path.Combine(b4pdir, fileName), false, System.Text.Encoding.UTF8));
				
				((StreamWriter) htStreams["c1"]).WriteLine(xresult);
				
				// Removing "c1" after closing frees the key, so the next save can add it again.
				if (htStreams.Contains("c1"))
				{
					((IStream)htStreams["c1"]).Close();
					htStreams.Remove("c1");
					System.GC.Collect();
				}
				
				((int) MessageBox.Show("KML for Google Earth saved.", " Placemark File", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)).ToString(cul);
				
				return "";
			}
			catch (Exception e)
			{
				ShowError(e, "_createkml");
				
				return "";
			}
		}
	}
}
