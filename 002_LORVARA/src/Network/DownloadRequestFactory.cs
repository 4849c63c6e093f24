/*
 * Builds a Downloader request configuration by letting RequestSigning fill headers on a temporary
 * GET request, then copying its user agent and other headers across as "Name: value" strings.
 */
using System.Net.Http;

namespace LORVARA.Network
{
	internal static class DownloadRequestFactory
	{
		internal static Downloader.RequestConfiguration Create(string url, bool useBrowserUserAgent, string customUserAgent = "")
		{
			HttpRequestMessage request = new(HttpMethod.Get, url);
			// Passed by ref, so the call may swap the request; the finally block disposes
			// whichever instance it leaves.
			RequestSigning.SecretHeadersSign(url, ref request, useBrowserUserAgent, customUserAgent);
			try
			{
				var requestConfiguration = new Downloader.RequestConfiguration();
				if (request.Headers.UserAgent.Count > 0)
					requestConfiguration.UserAgent = request.Headers.UserAgent.ToString();
				// User-Agent is skipped here because it was copied separately above, and
				// multi-valued headers are joined with ", ".
				foreach (var header in request.Headers)
					if (!header.Key.Equals("User-Agent", System.StringComparison.OrdinalIgnoreCase))
						requestConfiguration.Headers.Add(header.Key + ": " + string.Join(", ", header.Value));
				return requestConfiguration;
			}
			finally
			{
				request.Dispose();
			}
		}
	}
}
