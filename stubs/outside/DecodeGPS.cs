// Stand-in for the GPS library: decodes the NMEA 0183 sentences GGA and RMC, fed as text in
// pieces, and takes only those whose checksum is right. Each GGA is a fix: it raises GPSDecoded
// as {this, "GPSDecoded"}.
using System;
using System.Globalization;

namespace DecodeGPS
{
	public class Converter { }

	public class GPS
	{
		public event EventHandler GPSDecoded;
		public string UTCDate = "";   // ddmmyy
		public string UTCTime = "";   // hhmmss[.ss]
		public double Latitude, Longitude, Altitude, Speed, Course;   // degrees, metres, knots
		public int Quality, Satellites;
		string buffer = "";

		public void Decode(string text)
		{
			buffer += text;
			for (int n; (n = buffer.IndexOf('\n')) >= 0; buffer = buffer.Substring(n + 1))
				Sentence(buffer.Substring(0, n).Trim());
		}

		void Sentence(string s)
		{
			int star = s.LastIndexOf('*');
			if (!s.StartsWith("$") || star < 0 || star + 3 != s.Length) return;
			int sum = 0;
			for (int i = 1; i < star; i++) sum ^= s[i];
			if (sum.ToString("X2") != s.Substring(star + 1).ToUpper()) return;
			string[] f = s.Substring(1, star - 1).Split(',');
			if (f[0].EndsWith("GGA") && f.Length > 9)
			{
				UTCTime = f[1];
				Quality = (int)Number(f[6]);
				Satellites = (int)Number(f[7]);
				if (Quality > 0)
				{
					Latitude = Degrees(f[2], f[3]);
					Longitude = Degrees(f[4], f[5]);
					Altitude = Number(f[9]);
				}
				if (GPSDecoded != null) GPSDecoded(new object[] { this, "GPSDecoded" }, null);
			}
			else if (f[0].EndsWith("RMC") && f.Length > 9)
			{
				UTCTime = f[1];
				UTCDate = f[9];
				if (f[2] == "A")
				{
					Speed = Number(f[7]);
					Course = Number(f[8]);
				}
			}
		}

		static double Number(string s)
		{
			double d;
			return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? d : 0;
		}

		// (d)ddmm.mmmm and a hemisphere letter to signed degrees.
		static double Degrees(string value, string hemisphere)
		{
			double v = Number(value), d = Math.Floor(v / 100), deg = d + (v - d * 100) / 60;
			return hemisphere == "S" || hemisphere == "W" ? -deg : deg;
		}
	}
}
