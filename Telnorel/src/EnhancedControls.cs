using System;
using System.Collections;
using System.Data;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;

namespace Telnorel.EnhancedControls
{
	public class CEnhancedObject
	{
		// Every control and library object of b4p, with the name its handlers are called by.
		public static Hashtable htShemotAzamim = new Hashtable();
		// The b4p object whose methods handle the library objects' events.
		public static object app;

		// "frmMoon" gives the object registered as "_frmmoon"; anything else comes back as it is.
		public static object GetControlStringOrRef(object o)
		{
			if (o is string)
				foreach (DictionaryEntry d in htShemotAzamim)
					if ((string)d.Value == "_" + ((string)o).ToLower()) return d.Key;
			return o;
		}

		// sender is {object, event name}; calls <name>_<event>() of b4p when it has one.
		public static void MetapelEruim(object sender, EventArgs e)
		{
			object[] ev = (object[])sender;
			MethodInfo m = app.GetType().GetMethod(htShemotAzamim[ev[0]] + "_" + ((string)ev[1]).ToLower(), BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
			if (m != null) m.Invoke(app, null);
		}
	}

	public interface IStream { void Close(); }

	public class CStreamWriter : StreamWriter, IStream
	{
		public CStreamWriter(string path, bool append, Encoding encoding) : base(path, append, encoding) { }
	}

	public class CStreamReader : StreamReader, IStream
	{
		public CStreamReader(string path, Encoding encoding) : base(path, encoding) { }
	}

	// A form that draws on a backing bitmap, shown as its background.
	public class CForm : Form
	{
		public Graphics graphics;
		public event EventHandler CloseEvent;

		public CForm(string text)
		{
			Text = text;
			ClientSize = new Size(240, 270);
			BackgroundImage = new Bitmap(240, 320);
			BackgroundImageLayout = ImageLayout.None;
			graphics = Graphics.FromImage(BackgroundImage);
		}

		public void drawImage(Graphics g, Image image, int x1, int y1, int x2, int y2)
		{
			g.DrawImage(image, new Rectangle(x1, y1, x2 - x1, y2 - y1));
			Invalidate();
		}

		public void line(Graphics g, int x1, int y1, int x2, int y2, Color colour, bool box, bool fill)
		{
			if (box && fill) g.FillRectangle(new SolidBrush(colour), x1, y1, x2 - x1, y2 - y1);
			else if (box) g.DrawRectangle(new Pen(colour), x1, y1, x2 - x1, y2 - y1);
			else g.DrawLine(new Pen(colour), x1, y1, x2, y2);
			Invalidate();
		}

		public void show()
		{
			Show();
			BringToFront();
		}

		// Forms other than the main one hide when the user closes them, so they can open again.
		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			if (CloseEvent != null) CloseEvent(new object[] { this, "Close" }, null);
			if (Owner != null && e.CloseReason == CloseReason.UserClosing)
			{
				e.Cancel = true;
				Hide();
			}
			base.OnFormClosing(e);
		}
	}

	public class CImageButton : Button { }

	public class CImage : PictureBox
	{
		public Image MyBitmap { get { return Image; } set { Image = value; } }
	}

	// A table over a DataGrid; files are named relative to the program's folder.
	public class CTable : DataGrid
	{
		public DataTable dataTable = new DataTable();

		public CTable()
		{
			DataSource = dataTable;
			TableStyles.Add(new DataGridTableStyle());
		}

		string FullName(string file)
		{
			return Path.Combine(Path.GetDirectoryName(typeof(CTable).Assembly.Location), file);
		}

		public void LoadCSV(string file, char sep, bool header, bool create)
		{
			string[] lines = File.ReadAllLines(FullName(file));
			int first = header ? 1 : 0;
			if (create && lines.Length > 0)
			{
				string[] names = lines[0].Split(sep);
				for (int c = 0; c < names.Length; c++)
				{
					string name = header ? names[c] : "Column" + (c + 1);
					dataTable.Columns.Add(name);
					DataGridTextBoxColumn style = new DataGridTextBoxColumn();
					style.MappingName = name;
					style.HeaderText = name;
					TableStyles[0].GridColumnStyles.Add(style);
				}
			}
			for (int i = first; i < lines.Length; i++)
				if (lines[i] != "") dataTable.Rows.Add(lines[i].Split(sep));
		}

		public void SaveCSV(string file, char sep, bool header)
		{
			StringBuilder sb = new StringBuilder();
			if (header)
			{
				foreach (DataColumn c in dataTable.Columns) sb.Append(c.Ordinal > 0 ? sep.ToString() : "").Append(c.ColumnName);
				sb.AppendLine();
			}
			foreach (DataRow r in dataTable.Rows) sb.AppendLine(string.Join(sep.ToString(), Array.ConvertAll(r.ItemArray, Convert.ToString)));
			File.WriteAllText(FullName(file), sb.ToString());
		}

		// The row of the sorted view when sorted, else of the table.
		public string GetCell(string column, int row, bool sorted)
		{
			return Convert.ToString(sorted ? dataTable.DefaultView[row][column] : dataTable.Rows[row][column]);
		}
	}
}
