using System;
using System.IO;
using System.Windows.Forms;
using Telnorel.EnhancedControls;

namespace Telnorel
{
	// The b4p methods that the first commit's lines call and do not hold, and the handlers that its
	// controls need.
	public partial class b4p
	{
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

		private string _buttsetting_click() { return ""; } // gap: issue 3
		private string _mnumetric_click() { return ""; } // gap: issue 3
		private string _timer1_tick() { return ""; } // gap: issue 3
		private string _signallost(string var_mode) { return "false"; } // gap: issue 3
		private string _timer2_tick() { return ""; } // gap: issue 4
		private string _drawcounter(string var_n) { return ""; } // gap: issue 4
		private string _gps2date(string var_d) { return ""; } // gap: issue 4
		private string _gps2time(string var_t) { return ""; } // gap: issue 4
		private string _tokyo2wgs84(string var_lon, string var_lat) { return ""; } // gap: issue 4
		private string _registration() { return ""; } // gap: issue 5
		private string _meanaverage() { return ""; } // gap: issue 5
		private string _fileopenshow() { return ""; } // gap: issue 5
		private string _openfiles() { return ""; } // gap: issue 5
		private string _setdata(string var_html) { return ""; } // gap: issue 6
		private string _buttweaadd_click() { return ""; } // gap: issue 6
		private string _buttlightstart_click() { return ""; } // gap: issue 6
		private string _timerlightning_tick() { return ""; } // gap: issue 6
		private string _timer5_tick() { return ""; } // gap: issue 7
		private string _atnq(string var_x, string var_y) { return ""; } // gap: issue 7
		private string _degreetime(string var_x) { return ""; } // gap: issue 7
		private string _hours2hhmm(string var_x) { return ""; } // gap: issue 7
		private string _readimages() { return ""; } // gap: issue 7
		private string _openmoon() { return ""; } // gap: issue 7
		private string _mnuworldupdate_click() { return ""; } // gap: issue 7
	}
}
