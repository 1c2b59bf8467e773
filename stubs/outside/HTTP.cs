// Stand-in for the HTTP library, over System.Net (so the http_proxy setting applies).
using System.IO;

namespace HTTP
{
	public class WebRequest
	{
		System.Net.WebRequest request;

		public WebRequest(string url) { request = System.Net.WebRequest.Create(url); }

		public System.Net.WebResponse GetResponse() { return request.GetResponse(); }
	}

	public class WebResponse
	{
		public System.Net.WebResponse Value;

		public string GetString()
		{
			using (StreamReader r = new StreamReader(Value.GetResponseStream())) return r.ReadToEnd();
		}

		public void Close() { Value.Close(); }
	}
}
