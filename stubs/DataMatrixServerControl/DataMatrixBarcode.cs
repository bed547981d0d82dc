// Stand-in for the Data Matrix barcode server control that both sites' pages use; the original is
// outside code that no registry serves. It holds only the members the pages call, and hands the
// Data Matrix encoding itself to ZXing.Net.
using System;
using System.Drawing;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Web.UI;
using ZXing;
using ZXing.Common;
using ZXing.Datamatrix;
using ZXing.Datamatrix.Encoder;

namespace IDAutomation.DataMatrixServerControl
{
	/// <summary>
	/// Server control that draws the Data Matrix symbol of DataToEncode as a bitmap.
	/// </summary>
	public class DataMatrixBarcode : Control
	{
		public enum RotationAngles
		{
			NoRotation = 0, Rotate90 = 90, Rotate180 = 180, Rotate270 = 270,
			None = NoRotation, Degree_90 = Rotate90, Degree_180 = Rotate180, Degree_270 = Rotate270
		}

		public enum EncodingModes
		{
			AutomaticShapeMinimumSizeHigherSpeed, AutomaticShapeMinimumSizeHighDensity, AutomaticASCIIData,
			AutomaticC40Data, AutomaticShapeSquare, JustText, HighDensitySingleBytes,
			AutomaticalDetection = AutomaticShapeMinimumSizeHigherSpeed, HighDefinition = AutomaticShapeMinimumSizeHighDensity,
			JustNumbers = AutomaticASCIIData
		}

		/// <summary>
		/// A name with a size is that symbol size in rows x columns; FormatN is the size-named value N.
		/// </summary>
		public enum PreferredFormats
		{
			AutomaticSize, Format10x10, Format12x12, Format14x14, Format16x16, Format18x18, Format20x20,
			Format22x22, Format24x24, Format26x26, Format32x32, Format36x36, Format40x40, Format44x44,
			Format48x48, Format52x52, Format64x64, Format72x72, Format80x80, Format88x88, Format96x96,
			Format104x104, Format120x120, Format132x132, Format144x144, Format16x48, Format16x64,
			Format6x28, Format8x18, Format8x32, Format8x8,
			AUTO = AutomaticSize, Format1, Format2, Format3, Format4, Format5, Format6,
			Format7, Format8, Format9, Format10, Format11, Format12, Format13, Format14, Format15,
			Format16, Format17, Format18, Format19, Format20, Format21, Format22, Format23, Format24,
			Format25, Format26, Format27, Format28, Format29, Format30
		}

		private string dataToEncode = "12345678";
		private string xDimensionCM = "0.1", leftMarginCM = "0.2", topMarginCM = "0.2";

		public int ImageResolution = 96;
		public bool ApplyTilde;
		public RotationAngles RotationAngle;
		public EncodingModes EncodingMode;
		public PreferredFormats PreferredFormat;

		public string DataToEncode
		{
			get { return dataToEncode; }
			set { dataToEncode = value; }
		}

		/// <summary>Module size in centimetres; text that is no number throws.</summary>
		public string XDimensionCM
		{
			get { return xDimensionCM; }
			set { Centimetres(value); xDimensionCM = value; }
		}

		public string LeftMarginCM
		{
			get { return leftMarginCM; }
			set { Centimetres(value); leftMarginCM = value; }
		}

		public string TopMarginCM
		{
			get { return topMarginCM; }
			set { Centimetres(value); topMarginCM = value; }
		}

		private static double Centimetres(string value)
		{
			return double.Parse(value, NumberStyles.Float, CultureInfo.InvariantCulture);
		}

		private int Pixels(string centimetres)
		{
			return (int)Math.Round(Centimetres(centimetres) / 2.54 * ImageResolution);
		}

		/// <summary>
		/// Draws the symbol: one module per XDimensionCM at ImageResolution, the left and top
		/// margins on either side, turned clockwise by RotationAngle.
		/// </summary>
		public Bitmap GetBitmapImageForBinaryStream()
		{
			string data = ApplyTilde ? Regex.Replace(dataToEncode, "~d([0-9]{3})", m => ((char)int.Parse(m.Groups[1].Value)).ToString()) : dataToEncode;
			DatamatrixEncodingOptions options = new DatamatrixEncodingOptions();
			options.SymbolShape = EncodingMode == EncodingModes.AutomaticShapeSquare ? SymbolShapeHint.FORCE_SQUARE : SymbolShapeHint.FORCE_NONE;
			switch (EncodingMode)
			{
				case EncodingModes.AutomaticC40Data: options.DefaultEncodation = Encodation.C40; break;
				case EncodingModes.JustText: options.DefaultEncodation = Encodation.TEXT; break;
				case EncodingModes.HighDensitySingleBytes: options.DefaultEncodation = Encodation.BASE256; break;
				default: options.DefaultEncodation = Encodation.ASCII; break;
			}
			BitMatrix symbol = null;
			foreach (string name in Enum.GetNames(typeof(PreferredFormats)))
			{
				Match size = Regex.Match(name, "^Format([0-9]+)x([0-9]+)$");
				if (size.Success && Enum.Parse(typeof(PreferredFormats), name).Equals(PreferredFormat))
				{
					options.MinSize = options.MaxSize = new Dimension(int.Parse(size.Groups[2].Value), int.Parse(size.Groups[1].Value));
					try { symbol = new DataMatrixWriter().encode(data, BarcodeFormat.DATA_MATRIX, 0, 0, options.Hints); }
					catch (ArgumentException) { options.MinSize = options.MaxSize = null; }
				}
			}
			if (symbol == null)
			{
				symbol = new DataMatrixWriter().encode(data, BarcodeFormat.DATA_MATRIX, 0, 0, options.Hints);
			}

			int module = Math.Max(1, Pixels(xDimensionCM)), left = Pixels(leftMarginCM), top = Pixels(topMarginCM);
			int width = symbol.Width * module + 2 * left, height = symbol.Height * module + 2 * top, angle = (int)RotationAngle;
			if (angle == 90 || angle == 270)
			{
				int turned = width; width = height; height = turned;
			}
			Bitmap image = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
			image.SetResolution(ImageResolution, ImageResolution);
			using (Graphics graphics = Graphics.FromImage(image))
			{
				graphics.Clear(Color.White);
				// Turns the drawing itself: Bitmap.RotateFlip crashes libgdiplus.
				graphics.TranslateTransform(angle == 90 || angle == 180 ? width : 0, angle >= 180 ? height : 0);
				graphics.RotateTransform(angle);
				for (int y = 0; y < symbol.Height; y++)
					for (int x = 0; x < symbol.Width; x++)
						if (symbol[x, y])
							graphics.FillRectangle(Brushes.Black, left + x * module, top + y * module, module, module);
			}
			return image;
		}
	}
}
