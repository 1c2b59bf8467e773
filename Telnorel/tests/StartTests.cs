/*
 * Writes a twelve-line gps.ini and a two-line origin.txt, then checks that _app_start puts each
 * saved value back into its control or global without opening a message box. Both files are
 * deleted afterwards so that other tests start without saved settings.
 */
using System.IO;
using System.Windows.Forms;
using Telnorel;
using Xunit;

[Collection("b4p")]
public class StartTests
{
	[Fact]
	public void StartFillsStationsAndRestoresSettings()
	{
		b4p app = new b4p();
		string ini = Path.Combine(app.Dir(), "gps.ini");
		string origin = Path.Combine(app.Dir(), "origin.txt");
		File.WriteAllLines(ini, new[] { "3", "1", "1", "9", "1", "Ann", "", "True", "2", "trips", "True", "pics" });
		File.WriteAllLines(origin, new[] { "0.6", "-0.2" });
		try
		{
			// Joining the box texts makes any unexpected box readable in the failure message.
			string boxes = string.Join("|", Helpers.Answering("OK", delegate { app.Call("_app_start"); }));
			Assert.True(boxes == "", boxes);
			ComboBox weather = app.Get<ComboBox>("_cmbweather");
			// The weather combo lists station numbers before names, each in sorted order.
			Assert.Equal(new[] { "10384", "47662", "London", "New York", "San Francisco" }, new[] { weather.Items[0], weather.Items[1], weather.Items[2], weather.Items[3], weather.Items[4] });
			Assert.Equal("London", weather.Text);
			Assert.Equal(3, app.Get<ComboBox>("_cmbgpsport").SelectedIndex);
			Assert.Equal("9600", app.Get<ComboBox>("_cmbgpsrate").Text);
			Assert.Equal("9", app.Get<TextBox>("_txtzt").Text);
			Assert.Equal("+1h", app.Get<ComboBox>("_cmbsv").Text);
			Assert.Equal("Ann", app.Get<TextBox>("_txtauthor").Text);
			Assert.True(app.Get<CheckBox>("_chkampm").Checked && app.Get<CheckBox>("_chktokyo").Checked);
			Assert.Equal("trips", app.Get<TextBox>("_txtdocument").Text);
			Assert.Equal("pics", app.Get<TextBox>("_txtserver").Text);
			Assert.True(app.Get<MenuItem>("_mnuimperial").Checked);
			Assert.False(app.Get<Panel>("_pansetting").Visible);
			// The two lines of origin.txt come back unchanged as the strings var_gb and var_gl.
			Assert.Equal("0.6", app.Get<string>("var_gb"));
			Assert.Equal("-0.2", app.Get<string>("var_gl"));
		}
		finally
		{
			File.Delete(ini);
			File.Delete(origin);
		}
	}
}
