// Stand-in for WinHTTP's WinHttpRequest (COM, Windows only): the members 001 calls, doing real
// HTTP with HttpWebRequest (synchronous requests only).
using System;
using System.IO;
using System.Net;
using System.Text;

namespace WinHTTP
{
	public interface WinHttpRequest
	{
		void SetTimeouts(int ResolveTimeout, int ConnectTimeout, int SendTimeout, int ReceiveTimeout);
		void SetProxy(int ProxySetting, object ProxyServer);
		void Open(string Method, string Url, object Async);
		void SetRequestHeader(string Header, string Value);
		void Send(object Body);
		int Status { get; }
		string ResponseText { get; }
	}

	public class WinHttpRequestClass : WinHttpRequest
	{
		HttpWebRequest request;
		int timeout = 60000;
		IWebProxy proxy;

		public int Status { get; private set; }
		public string ResponseText { get; private set; }

		public void SetTimeouts(int ResolveTimeout, int ConnectTimeout, int SendTimeout, int ReceiveTimeout)
		{
			// Resolve and send timeouts are ignored, and one timeout, the larger of connect and
			// receive, covers the whole request, unlike WinHTTP, which applies each of the four
			// separately.
			timeout = Math.Max(ConnectTimeout, ReceiveTimeout);
		}

		// 2: the named proxy "host:port".
		public void SetProxy(int ProxySetting, object ProxyServer)
		{
			if (ProxySetting == 2 && !string.IsNullOrEmpty(ProxyServer as string)) proxy = new WebProxy((string)ProxyServer);
		}

		public void Open(string Method, string Url, object Async)
		{
			request = (HttpWebRequest)WebRequest.Create(Url);
			request.Method = Method;
			request.Timeout = timeout;
			if (proxy != null) request.Proxy = proxy;
		}

		public void SetRequestHeader(string Header, string Value)
		{
			switch (Header.ToLowerInvariant())
			{
				case "content-type": request.ContentType = Value; break;
				case "connection": request.KeepAlive = Value.Equals("keep-alive", StringComparison.OrdinalIgnoreCase); break;
				case "content-length": break; // taken from the body
				default: request.Headers[Header] = Value; break;
			}
		}

		public void Send(object Body)
		{
			if (Body != null)
			{
				var bytes = Encoding.UTF8.GetBytes(Convert.ToString(Body));
				request.ContentLength = bytes.Length;
				using (var stream = request.GetRequestStream()) stream.Write(bytes, 0, bytes.Length);
			}
			HttpWebResponse response;
			try { response = (HttpWebResponse)request.GetResponse(); }
			catch (WebException e) when (e.Response != null) { response = (HttpWebResponse)e.Response; }
			using (response)
			using (var reader = new StreamReader(response.GetResponseStream()))
			{
				Status = (int)response.StatusCode;
				ResponseText = reader.ReadToEnd();
			}
		}
	}
}
