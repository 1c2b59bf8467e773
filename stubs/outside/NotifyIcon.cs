// Stand-in for the tray icon library: a WinForms NotifyIcon whose click is raised as
// {this, "Click"}, as the other library objects raise their events.
using System;
using System.Drawing;

namespace NotifyIconNS
{
	public class NotifyIcon
	{
		public event EventHandler Click;

		public void Add()
		{
			System.Windows.Forms.NotifyIcon icon = new System.Windows.Forms.NotifyIcon();
			icon.Icon = SystemIcons.Application;
			icon.Click += delegate { if (Click != null) Click(new object[] { this, "Click" }, null); };
			icon.Visible = true;
		}
	}
}
