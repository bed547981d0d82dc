/*
 * Integration tests that call the DataMatrix.aspx page over HTTP with query parameters and check
 * the status, content type, leading bytes, pixel size and decoded text of each response. Fetch
 * makes every request. Image turns the body into a Bitmap, Decode reads that Bitmap with ZXing,
 * and SymbolSize works out rows and columns from the image size. The site must already be running.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using Xunit;
using ZXing;

namespace DataMatrixStreamCS.Tests
{
	/// <summary>
	/// Requests DataMatrix.aspx from the running site (see README) and reads the image it streams.
	/// </summary>
	public class DataMatrixPageTests
	{
		/// <summary>
		/// CS_SITE replaces the whole base address, and the page path is appended to it.
		/// </summary>
		static readonly string Page = (Environment.GetEnvironmentVariable("CS_SITE") ?? "http://127.0.0.1:8082") + "/DataMatrix.aspx";

		static (int Status, string Type, byte[] Body) Fetch(string query)
		{
			var request = (HttpWebRequest)WebRequest.Create(Page + "?" + query);
			HttpWebResponse response;
			try { response = (HttpWebResponse)request.GetResponse(); }
			catch (WebException e) when (e.Response != null) { response = (HttpWebResponse)e.Response; }
			using (response)
			using (var body = new MemoryStream())
			{
				response.GetResponseStream().CopyTo(body);
				return ((int)response.StatusCode, response.ContentType, body.ToArray());
			}
		}

		static Bitmap Image(string query)
		{
			return new Bitmap(new MemoryStream(Fetch(query).Body));
		}

		static string Decode(string query)
		{
			// Only Data Matrix is tried, so any other symbol gives null through the ?. operator.
			var reader = new BarcodeReader { Options = { PossibleFormats = new[] { BarcodeFormat.DATA_MATRIX }, TryHarder = true } };
			return reader.Decode(Image(query))?.Text;
		}

		/// <summary>Rows x columns of the symbol at the default 4 px modules and 8 px margins.</summary>
		static string SymbolSize(string query)
		{
			// Subtracts the two 8 px margins and divides by the module size. A 64 px tall image
			// gives (64 - 16) / 4 = 12 rows.
			using (var image = Image(query))
				return (image.Height - 16) / 4 + "x" + (image.Width - 16) / 4;
		}

		[Fact]
		public void StreamsTheRequestedBarcodeAsJpeg()
		{
			foreach (var barcode in new[] { "ABC123", "Hello 42" })
			{
				// Escaping turns the space in "Hello 42" into %20.
				var response = Fetch("Barcode=" + Uri.EscapeDataString(barcode));
				Assert.Equal(200, response.Status);
				Assert.Equal("image/jpeg", response.Type);
				Assert.Equal(barcode, Decode("Barcode=" + Uri.EscapeDataString(barcode)));
			}
		}

		[Fact]
		public void AbsentAndEmptyValuesKeepTheControlsOwn()
		{
			// Every parameter present but empty must give the same bytes as no query at all.
			var empty = Fetch("Barcode=&X=&Left_Margin=&Top_Margin=&IR=&PT=&Rotate=&MODE=&PFMT=&FORMAT=");
			Assert.Equal("image/jpeg", empty.Type);
			Assert.Equal(Fetch("").Body, empty.Body);
			Assert.Equal("12345678", Decode(""));
			Assert.Equal("12x12", SymbolSize(""));
		}

		[Fact]
		public void EnablingPtSpellingsProcessTildes()
		{
			// ~d066 is character 66, 'B', so a processed tilde decodes as "AB".
			foreach (var pt in new[] { "Y", "Yes", "True", "TRUE", "true", "yes", "y" })
				Assert.Equal("AB", Decode("Barcode=A~d066&PT=" + pt));
		}

		[Fact]
		public void OtherPtValuesLeaveTildes()
		{
			// Matching is by listed spelling, so all-caps "YES" and "1" leave the tilde text
			// literal.
			foreach (var pt in new[] { "YES", "1" })
				Assert.Equal("A~d066", Decode("Barcode=A~d066&PT=" + pt));
		}

		[Theory]
		[InlineData("90", 90)]
		[InlineData("180", 180)]
		[InlineData("270", 270)]
		[InlineData("45", 0)]
		[InlineData("90.0", 0)]
		public void RotateTurnsTheImageClockwise(string rotate, int degrees)
		{
			// GIF keeps pixels exact, and the unequal margins make width and height differ, so a
			// quarter turn shows in the size.
			const string query = "FORMAT=GIF&Left_Margin=0.5&Top_Margin=0.1";
			using (var upright = Image(query))
			using (var turned = Image(query + "&Rotate=" + rotate))
			{
				bool sideways = degrees == 90 || degrees == 270;
				Assert.Equal(sideways ? upright.Height : upright.Width, turned.Width);
				int w = upright.Width, h = upright.Height;
				for (int y = 0; y < turned.Height; y++)
					for (int x = 0; x < turned.Width; x++)
					{
						// Maps each turned pixel back to its upright source for a clockwise turn.
						// At 90, turned (0,0) comes from upright (0, h-1). Values other than 90,
						// 180 and 270, such as "45" or "90.0", must leave the image unturned.
						var from = degrees == 90 ? new Point(y, h - 1 - x) : degrees == 180 ? new Point(w - 1 - x, h - 1 - y)
							: degrees == 270 ? new Point(w - 1 - y, x) : new Point(x, y);
						Assert.Equal(upright.GetPixel(from.X, from.Y).GetBrightness() < 0.5, turned.GetPixel(x, y).GetBrightness() < 0.5);
					}
			}
		}

		[Fact]
		public void OnlyGifGivesAGif()
		{
			var gif = Fetch("Barcode=ABC123&FORMAT=GIF");
			Assert.Equal("image/gif", gif.Type);
			// GIF files start with the ASCII bytes "GIF", and JPEG files start with FF D8.
			// Lowercase "gif" still gives JPEG.
			Assert.Equal("GIF", new string(gif.Body.Take(3).Select(b => (char)b).ToArray()));
			Assert.Equal("ABC123", Decode("Barcode=ABC123&FORMAT=GIF"));
			foreach (var format in new[] { "gif", "PNG" })
			{
				var other = Fetch("FORMAT=" + format);
				Assert.Equal("image/jpeg", other.Type);
				Assert.Equal(new byte[] { 0xFF, 0xD8 }, other.Body.Take(2).ToArray());
			}
		}

		[Theory]
		[InlineData("0", "8x32")]
		[InlineData("3", "12x26")]
		[InlineData("4", "16x16")]
		[InlineData("7", "16x16")]
		[InlineData("x", "16x16")]
		public void ModeTableChoosesTheEncoding(string mode, string size)
		{
			// MODE values outside the table, such as 7 or "x", must fall back like 4 and still
			// decode.
			Assert.Equal(size, SymbolSize("Barcode=12345678901234567890&MODE=" + mode));
			Assert.Equal("12345678901234567890", Decode("Barcode=12345678901234567890&MODE=" + mode));
		}

		[Theory]
		[InlineData("0", "10x10")]
		[InlineData("4", "16x16")]
		[InlineData("25", "16x48")]
		[InlineData("28", "8x18")]
		[InlineData("29", "8x32")]
		[InlineData("31", "10x10")]
		[InlineData("x", "10x10")]
		public void PfmtTableChoosesTheSymbolSize(string pfmt, string size)
		{
			Assert.Equal(size, SymbolSize("Barcode=12&PFMT=" + pfmt));
		}

		[Fact]
		public void NonNumericIrLeavesTheResolution()
		{
			Assert.Equal(Image("").Width, Image("IR=abc").Width);
			Assert.NotEqual(Image("").Width, Image("IR=192").Width);
		}

		[Fact]
		public void NonNumericXEndsInAnErrorWithoutImage()
		{
			// A non-numeric X must end in a 500 with no image content type.
			var response = Fetch("X=abc");
			Assert.Equal(500, response.Status);
			Assert.DoesNotContain("image/", response.Type);
		}
	}
}
