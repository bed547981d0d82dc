/*
 * Builds a DataMatrix barcode image from request parameters and writes it out as the HTTP response
 * body. OnInit attaches Page_Load to the Load event, and Page_Load copies each non-empty parameter
 * onto the DataMatrixBarcode1 control. Numeric codes are mapped onto the control's enums along the
 * way. Page_Load then asks the control for a bitmap and saves it to the output stream as GIF or
 * JPEG. A parameter that is absent or empty leaves the control's current setting alone, so every
 * parameter is optional.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using IDAutomation.DataMatrixServerControl;

namespace DataMatrixStreamCS
{
	/// <summary>
	/// Streams a DataMatrix barcode image built from the request parameters.
	/// </summary>
	public class IDAutomationStreamingDataMatrix : System.Web.UI.Page
	{
		/// <summary>
		/// This field is not assigned in this class. Page_Load writes to it directly, so it must
		/// already refer to a control when Load fires.
		/// </summary>
		protected IDAutomation.DataMatrixServerControl.DataMatrixBarcode DataMatrixBarcode1;
		/// <summary>
		/// Runs on each request through the Load handler registered in InitializeComponent.
		/// Request.Params merges query string, form, cookie and server variables, so a parameter
		/// can arrive through any of them. Get returns null for a missing key, and every check
		/// below treats null the same as an empty string.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			// Barcode holds the text to encode. When it is absent, the control keeps whatever
			// DataToEncode it already holds.
			if (Request.Params.Get("Barcode") != "" && Request.Params.Get("Barcode") != null) 
			{
				//The data to encode in the barcode
				DataMatrixBarcode1.DataToEncode = Request.Params.Get("Barcode");
			}

			// The X and margin values are passed to the control as raw strings; they are not
			// parsed or range-checked here.
			if (Request.Params.Get("X") != "" && Request.Params.Get("X") != null) 
			{
				//The X dimension of the barcode in centimeters
				DataMatrixBarcode1.XDimensionCM = Request.Params.Get("X");
			}
			if (Request.Params.Get("Left_Margin") != "" && Request.Params.Get("Left_Margin") != null) 
			{
				//Left margin of the barcode that will be added to the image
				DataMatrixBarcode1.LeftMarginCM = Request.Params.Get("Left_Margin");
			}

			if (Request.Params.Get("Top_Margin") != "" && Request.Params.Get("Top_Margin") != null) 
			{
				//Top margin of the barcode that will be added to the image
				DataMatrixBarcode1.TopMarginCM = Request.Params.Get("Top_Margin");
			}

			if (Request.Params.Get("IR") != "" && Request.Params.Get("IR") != null) 
			{
				//Image Resolution of the output image
				try 
				{
					// Convert.ToInt32 throws on text that is not a number, such as "abc", or that
					// is too large, such as "99999999999". The empty catch then keeps the
					// control's current resolution.
					DataMatrixBarcode1.ImageResolution =  Convert.ToInt32(Request.Params.Get("IR"));
				}
				catch  {}
			}

			String tildeParam;
			// If PT is absent or empty, ApplyTilde keeps its current value. Only a present value
			// switches it on or off.
			if (Request.Params.Get("PT") != "" && Request.Params.Get("PT") != null) 
			{
				//Apply/Process tilde escape codes. Pass in Y, Yes or True to enable; any other value disables.
				tildeParam = Request.Params.Get("PT");
				
				// The match is case-sensitive against exactly seven spellings: "Y", "y", "Yes",
				// "yes", "True", "TRUE" and "true". Forms such as "YES" or "tRue" go to the else
				// branch and turn tilde processing off.
				if (tildeParam.Equals("Y") || tildeParam.Equals("Yes") || tildeParam.Equals("True") || tildeParam.Equals("TRUE") || tildeParam.Equals("true") || tildeParam.Equals("yes") || tildeParam.Equals("y")) 
				{
					DataMatrixBarcode1.ApplyTilde = true;
				}
				else 
				{
					DataMatrixBarcode1.ApplyTilde = false;
				}
			}

			if (Request.Params.Get("Rotate") != "" && Request.Params.Get("Rotate") != null) 
			{
				// Only the exact strings "90", "180" and "270" select a rotation. Any other
				// non-empty value, such as "360" or " 90", sets no rotation rather than keeping
				// the earlier setting.
				if(Request.Params.Get("Rotate").Equals("90")) 
				{
					DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Rotate90;
				}
				else if(Request.Params.Get("Rotate").Equals("180")) 
				{
					DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Rotate180;
				}
				else if(Request.Params.Get("Rotate").Equals("270")) 
				{
					DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Rotate270;
				}
				else 
				{
					DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.NoRotation;
				}
			}

			// Holds the parsed MODE value, then the parsed PFMT value.
			int parsedValue;
			// parsedValue is reused: it holds the MODE code first and the PFMT code later.
			if (Request.Params.Get("MODE") != "" && Request.Params.Get("MODE") != null) 
			{
				try 
				{

					// Codes 0 to 4 select the modes below. Both unlisted numbers such as 7 or -1
					// and text that fails to parse fall back to AutomaticShapeSquare, so MODE=abc
					// behaves like MODE=4.
					parsedValue =  Convert.ToInt32(Request.Params.Get("MODE"));
					switch (parsedValue) 
					{
						case 0 : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticShapeMinimumSizeHigherSpeed;
							break; 
						case 1 : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticShapeMinimumSizeHighDensity;
							break; 
						case 2 : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticASCIIData;
							break; 
						case 3 : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticC40Data;
							break; 
						case 4 : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticShapeSquare;
							break; 
						default : 
							DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticShapeSquare;
							break; 
					}
				}
				catch  
				{
					DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticShapeSquare;
				}
			}

			if (Request.Params.Get("PFMT") != "" && Request.Params.Get("PFMT") != null) 
			{
				try 
				{

					// Codes 1 to 24 select square sizes in ascending order, from 10x10 up to
					// 144x144. Codes 25 to 30 select 16x48, 16x64, 6x28, 8x18, 8x32 and 8x8 in
					// that order. For example, PFMT=10 gives 32x32 and PFMT=27 gives 6x28. A value
					// of 31 or above, a negative value or unparsable text falls back to
					// AutomaticSize, the same as 0.
					parsedValue =  Convert.ToInt32(Request.Params.Get("PFMT"));
					switch (parsedValue) 
					{
						case 0 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AutomaticSize;
							break; 
						case 1 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format10x10;
							break; 
						case 2 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format12x12;
							break; 
						case 3 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format14x14;
							break; 
						case 4 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format16x16;
							break; 
						case 5 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format18x18;
							break; 
						case 6 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format20x20;
							break; 
						case 7 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format22x22;
							break; 
						case 8 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format24x24;
							break; 
						case 9 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format26x26;
							break; 
						case 10 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format32x32;
							break; 
						case 11 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format36x36;
							break; 
						case 12 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format40x40;
							break; 
						case 13 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format44x44;
							break; 
						case 14 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format48x48;
							break; 
						case 15 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format52x52;
							break; 
						case 16 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format64x64;
							break; 
						case 17 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format72x72;
							break; 
						case 18 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format80x80;
							break; 
						case 19 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format88x88;
							break; 
						case 20 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format96x96;
							break; 
						case 21 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format104x104;
							break; 
						case 22 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format120x120;
							break; 
						case 23 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format132x132;
							break; 
						case 24 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format144x144;
							break; 
						case 25 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format16x48;
							break; 
						case 26 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format16x64;
							break; 
						case 27 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format6x28;
							break; 
						case 28 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format8x18;
							break; 
						case 29 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format8x32;
							break; 
						case 30 : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format8x8;
							break; 
						default : 
							DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AutomaticSize;
							break; 
					}
				}
				catch  
				{
					DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AutomaticSize;
				}
			}

			// Only an exact, case-sensitive "GIF" produces a GIF. Any other value, including "gif"
			// or "PNG", produces JPEG.
			if (Request.Params.Get("FORMAT") != "" && Request.Params.Get("FORMAT") != null) 
			{

				if (Request.Params.Get("FORMAT").Equals("GIF")) 
				{
					Response.ContentType = "image/gif";
					// The using block disposes the bitmap obtained from the control once it has
					// been saved, so its GDI+ resources are released on every request.
					using (System.Drawing.Image image = DataMatrixBarcode1.GetBitmapImageForBinaryStream())
					{
						// Saving to Response.OutputStream writes the encoded image bytes into the
						// response body.
						image.Save(Response.OutputStream, System.Drawing.Imaging.ImageFormat.Gif);
					}
				}
				else 
				{
					Response.ContentType = "image/jpeg";
					using (System.Drawing.Image image = DataMatrixBarcode1.GetBitmapImageForBinaryStream())
					{
						image.Save(Response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg);
					}
				}
			}
			else 
			{
				// With no FORMAT parameter this runs the same JPEG path as the unmatched-format
				// branch above, so a change to the default output has to be made in both places.
				Response.ContentType = "image/jpeg";
				using (System.Drawing.Image image = DataMatrixBarcode1.GetBitmapImageForBinaryStream())
				{
					image.Save(Response.OutputStream, System.Drawing.Imaging.ImageFormat.Jpeg);
				}
			}
		}

		#region Web Form Designer generated code
		/// <summary>
		/// InitializeComponent attaches Page_Load before base.OnInit runs, so the handler is in
		/// place before the page raises Load.
		/// </summary>
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
		#endregion
	}
}
