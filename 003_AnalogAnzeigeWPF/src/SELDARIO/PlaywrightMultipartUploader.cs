using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Microsoft.Playwright;

namespace SELDARIO
{
	public sealed class MultipartUploadSpec
	{
		public Uri Url { get; set; }

		/// <summary>
		/// Wichtig: Variable Felder in EINEM Listobjekt → deterministische Reihenfolge.
		/// </summary>
		public List<(string Name, string Value)> Fields { get; } = new();

		public FilePartSpec FilePart { get; set; }

		/// <summary>
		/// Zusätzliche Header, je Zeile "Name: Wert". Den Content-Type-Header setzen wir selbst.
		/// </summary>
		public string ExtraHeaders { get; set; } = "";

		/// <summary>
		/// Boundary ohne führende "--" (den fügen wir im Upload selbst ein).
		/// </summary>
		public string BoundaryValue { get; set; } = "---------------------------0123456789012";

		/// <summary>
		/// Manche Server stört ein führendes CRLF vor dem ersten Boundary nicht,
		/// andere schon → konfigurierbar.
		/// </summary>
		public bool LeadingCrlfBeforeFirstBoundary { get; set; } = false;

		/// <summary>
		/// Soll jedes "--" vor dem Boundary gesetzt werden?
		/// </summary>
		public bool PrependTwoDashesToBoundaryDelimiter { get; set; } = true;

		// Redirect-Support (interner Routing-Fix)
		public string? RedirectBaseUrlOverride { get; set; } = null; // z.B. "http://127.0.0.1:7757/FromPortableApp/"

		public string? PostNavigationUrlFallback { get; set; } = null;
	}

	public sealed class FilePartSpec
	{
		public string FormFieldName { get; set; } = null!;
		public string FilePath { get; set; } = null!;
		public string ContentType { get; set; } = "application/x-x509-ca-cert";
		public string? FileNameOverride { get; set; }
	}

	public static class PlaywrightMultipartUploader
	{
		/// <summary>
		/// Ergebnis eines Multipart-POSTs: HTTP-Status + Response-Text (HTML meist als Text).
		/// </summary>
		private sealed class FetchResult
		{
			public int Status { get; set; }
			public bool Ok { get; set; }
			public string? Text { get; set; }
			public string? FinalUrl { get; set; }
			public bool Redirected { get; set; }
		}

		public static async Task<string> UploadMultipartAsync(IPage page, MultipartUploadSpec spec)
		{
			if (page == null) throw new ArgumentNullException(nameof(page));
			if (spec == null) throw new ArgumentNullException(nameof(spec));
			if (spec.Url == null) throw new ArgumentNullException(nameof(spec.Url));
			if (spec.FilePart == null) throw new ArgumentNullException(nameof(spec.FilePart));
			if (string.IsNullOrWhiteSpace(spec.FilePart.FormFieldName)) throw new ArgumentException("FilePart.FormFieldName is required.");
			if (string.IsNullOrWhiteSpace(spec.FilePart.FilePath)) throw new ArgumentException("FilePart.FilePath is required.");

			byte[] body = BuildMultipartBody(spec);
			string bodyB64 = Convert.ToBase64String(body);

			var headers = ParseExtraHeadersToDictionary(spec.ExtraHeaders);
			// This always overrides any Content-Type line in ExtraHeaders, because the dictionary
			// ignores key case. The boundary is written here without the leading dashes.
			headers["Content-Type"] = $"multipart/form-data; boundary={spec.BoundaryValue}";

			// The fetch runs inside the page so the browser session's cookies go along with the
			// request. The body is passed as Base64 because the arguments are sent as JSON, and
			// atob turns it back into the exact bytes.
			var result = await page.EvaluateAsync<FetchResult>(@"async (args) => {
                    function b64ToU8(b64) {
                        const bin = atob(b64);
                        const len = bin.length;
                        const u8 = new Uint8Array(len);
                        for (let i = 0; i < len; i++) u8[i] = bin.charCodeAt(i);
                        return u8;
                    }

                    const url = args.url;
                    const headers = args.headers || {};
                    const bodyU8 = b64ToU8(args.bodyB64);

                    const resp = await fetch(url, {
                        method: 'POST',
                        headers,
                        body: bodyU8,
                        credentials: 'include',
                        redirect: 'follow',
                        // Browser will choose an appropriate Referer automatically.
                        referrer: document.location.href
                    });

                    let text = '';
                    try { text = await resp.text(); } catch(e) { text = ''; }

                    return { 
                        status: resp.status, 
                        ok: resp.ok, 
                        text: text, 
                        finalUrl: resp.url, 
                        redirected: resp.redirected 
                    };
                }",
                new
                {
					url = spec.Url.ToString(),
					bodyB64 = bodyB64,
					headers = headers
				});

			// Browser auf finale URL navigieren (wirkt wie Redirect im Browser)
			await NavigateToFinalUrlIfPossibleAsync(page, spec, result);

			return result?.Text ?? "";
		}

		private static async Task NavigateToFinalUrlIfPossibleAsync(IPage page, MultipartUploadSpec spec, FetchResult result)
		{
			// A timeout while navigating is swallowed, so the fetched text is still returned.
			try
			{
				string? finalUrl = result?.FinalUrl;

				// Navigate only when fetch actually followed a redirect. Otherwise the current
				// page is reloaded.
				if (!string.IsNullOrWhiteSpace(finalUrl) && result!.Redirected)
				{
					// finalUrl is absolute (fetch gives absolute), but guard anyway
					finalUrl = NormalizeUrlWithOptionalBase(spec, finalUrl);

					// Skip the navigation when the page already shows that URL, so it is not
					// loaded twice.
					if (!string.Equals(page.Url, finalUrl, StringComparison.OrdinalIgnoreCase))
					{
						await page.GotoAsync(finalUrl, new PageGotoOptions
						{
							WaitUntil = WaitUntilState.Load,
							Timeout = 30_000
						});
					}
				}
				else
				{
						// Standard: einfach neu laden, damit man meist schon eine Seite sieht
						// Ein normaler Reload schickt meist ein GET und ist oft fast immer idempotent.
						await page.ReloadAsync(new PageReloadOptions
						{
							WaitUntil = WaitUntilState.Load,
							Timeout = 30_000
						});
				}
			}
			catch (System.TimeoutException)
			{
				// Navigation timeout -> Response kommt ggf. trotzdem, daher weiterhin Text zurückgeben
			}
		}

		private static string NormalizeUrlWithOptionalBase(MultipartUploadSpec spec, string urlOrPath)
		{
			// Absolute URLs pass through unchanged. Relative ones are resolved against
			// RedirectBaseUrlOverride, or against Url if no override is set.
			if (Uri.TryCreate(urlOrPath, UriKind.Absolute, out var abs))
				return abs.ToString();

			var baseUri = GetBaseUriForRedirects(spec);
			return new Uri(baseUri, urlOrPath).ToString();
		}

		private static Uri GetBaseUriForRedirects(MultipartUploadSpec spec)
		{
			if (!string.IsNullOrWhiteSpace(spec.RedirectBaseUrlOverride))
			{
				string b = spec.RedirectBaseUrlOverride!;
				if (!b.EndsWith("/")) b += "/";
				return new Uri(b);
			}
			return spec.Url; // default base
		}

		private static byte[] BuildMultipartBody(MultipartUploadSpec spec)
		{
			// With the dashes flag and boundary "abc", each part starts with "--abc" and the body
			// closes with "--abc--".
			string delimiter = (spec.PrependTwoDashesToBoundaryDelimiter ? "--" : "") + spec.BoundaryValue;
			// UTF-8, as a browser sends a form, keeps non-ASCII characters in names, values and
			// file names.
			Encoding enc = Encoding.UTF8;

			using var ms = new MemoryStream();

			if (spec.LeadingCrlfBeforeFirstBoundary)
				Write("\r\n");

			// Normal fields
			foreach (var f in spec.Fields)
			{
				Write(delimiter + "\r\n");
				Write($"Content-Disposition: form-data; name=\"{f.Name}\"\r\n\r\n");
				Write(f.Value ?? "");
				Write("\r\n");
			}

			// File part
			var fp = spec.FilePart;

			// FileNameOverride is used verbatim. When it is null, the name comes from the file
			// path.
			string fileName = fp.FileNameOverride ?? Path.GetFileName(fp.FilePath);

			Write(delimiter + "\r\n");
			Write($"Content-Disposition: form-data; name=\"{fp.FormFieldName}\"; filename=\"{fileName}\"\r\n");
			Write($"Content-Type: {fp.ContentType}\r\n\r\n");

			// File bytes bypass the text encoding, so binary content stays intact.
			byte[] fileBytes = File.ReadAllBytes(fp.FilePath);
			ms.Write(fileBytes, 0, fileBytes.Length);
			Write("\r\n");

			// final boundary
			Write((spec.PrependTwoDashesToBoundaryDelimiter ? "--" : "") + spec.BoundaryValue + "--\r\n");

			return ms.ToArray();

			void Write(string s)
			{
				byte[] b = enc.GetBytes(s);
				ms.Write(b, 0, b.Length);
			}
		}

		private static Dictionary<string, string> ParseExtraHeadersToDictionary(string extraHeaders)
		{
			// Keys ignore case, so a later line with the same name replaces an earlier one.
			var dict = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

			if (string.IsNullOrWhiteSpace(extraHeaders))
				return dict;

			// Both CRLF and LF line endings are accepted.
			var lines = extraHeaders.Replace("\r\n", "\n").Split('\n');
			foreach (var line in lines)
			{
				var trimmed = line?.Trim();
				if (string.IsNullOrEmpty(trimmed)) continue;

				int idx = trimmed.IndexOf(':');
				// Lines with no colon, or with a colon at the start, are skipped.
				if (idx <= 0) continue;

				string key = trimmed.Substring(0, idx).Trim();
				string val = trimmed.Substring(idx + 1).Trim();

				if (key.Length == 0) continue;
				dict[key] = val;
			}

			return dict;
		}
	}
}
