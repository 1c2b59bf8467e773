// Stand-in for the list view library: a WinForms ListView in details view, placed on a parent
// control; SelectionChanged is raised as {this, "SelectionChanged"}.
using System;
using System.Windows.Forms;

namespace ListView
{
	public class Listview
	{
		public System.Windows.Forms.ListView Control = new System.Windows.Forms.ListView();
		public event EventHandler SelectionChanged;

		public Listview(Control parent, int x, int y, int width, int height)
		{
			Control.View = View.Details;
			Control.SetBounds(x, y, width, height);
			Control.SelectedIndexChanged += delegate { if (SelectionChanged != null) SelectionChanged(new object[] { this, "SelectionChanged" }, null); };
			parent.Controls.Add(Control);
		}

		// align: 0 left, 1 right, 2 centre.
		public void AddColumn(string text, int width, int align, bool sortable)
		{
			Control.Columns.Add(text, width, align == 1 ? HorizontalAlignment.Right : align == 2 ? HorizontalAlignment.Center : HorizontalAlignment.Left);
		}

		public void Clear() { Control.Items.Clear(); }

		public void AddRow(params string[] cells) { Control.Items.Add(new ListViewItem(cells)); }

		public int SelectedIndex { get { return Control.SelectedIndices.Count > 0 ? Control.SelectedIndices[0] : -1; } }

		public string GetCell(int row, int column) { return Control.Items[row].SubItems[column].Text; }

		public bool FullRowSelect { get { return Control.FullRowSelect; } set { Control.FullRowSelect = value; } }
	}
}
