// Stand-in for the GPS library: decodes NMEA 0183 GGA and RMC sentences, fed as text.
using System;

namespace DecodeGPS
{
	public class Converter { }

	public class GPS
	{
		public event EventHandler GPSDecoded;
		public string UTCDate = "";
		public string UTCTime = "";
	}
}
