' Turns request values into settings on a DataMatrix barcode control and writes the resulting
' bitmap straight into the HTTP response as an image. Page_Init runs the designer initialization,
' then Page_Load reads each named parameter in a fixed order, from Request.Params, which merges
' query string, form fields, cookies and server variables. A setting is applied only when its
' parameter is present and non-empty, so absent ones leave the control's own values in place.
' Numeric parameters are parsed inside Try blocks that either fall back to a default or leave the
' setting unchanged. Text parameters are matched against exact, case-sensitive strings. The last
' step picks GIF or JPEG, sets the matching content type and saves the bitmap to the output
' stream.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Public Class GenerateImage
    Inherits Page

    ''' <summary>
    ''' Protected WithEvents lets the ASP.NET code-behind model bind the control declared with this
    ''' ID in the page markup to this field. Every parameter read in Page_Load is applied to this
    ''' single instance before its bitmap is requested.
    ''' </summary>
    Protected WithEvents DataMatrixBarcode1 As IDAutomation.DataMatrixServerControl.DataMatrixBarcode

#Region "Component Designer Generated Code"

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Handles the page Init event, which fires before Load, so designer initialization is finished
    ''' before any parameter is applied.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        'IMAGE PARAMETERS VALUES

        'DATA TO ENCODE PARAMETER
        If Request.Params.Get("Barcode") <> "" And Request.Params.Get("Barcode") <> Nothing Then
            ' Reached only when Barcode is present and non-empty. VB string comparison treats
            ' Nothing as "", so a missing key and an empty value both skip this block and keep the
            ' data the control already holds.
            DataMatrixBarcode1.DataToEncode = Request.Params.Get("Barcode")
        End If

        'X DIMENSION PARAMETER
        If Request.Params.Get("X") <> "" And Request.Params.Get("X") <> Nothing Then
            ' Unlike IR, MODE and PFMT, this assignment and the two margin assignments below have
            ' no Try block. Any exception raised while setting the property propagates out of
            ' Page_Load, and no image is written.
            DataMatrixBarcode1.XDimensionCM = Request.Params.Get("X")
        End If

        'LEFT MARGIN PARAMETER
        If Request.Params.Get("Left_Margin") <> "" And Request.Params.Get("Left_Margin") <> Nothing Then
            DataMatrixBarcode1.LeftMarginCM = Request.Params.Get("Left_Margin")
        End If

        'TOP MARGIN PARAMETER
        If Request.Params.Get("Top_Margin") <> "" And Request.Params.Get("Top_Margin") <> Nothing Then
            DataMatrixBarcode1.TopMarginCM = Request.Params.Get("Top_Margin")
        End If

        'IMAGE RESOLUTION PARAMETER
        If Request.Params.Get("IR") <> "" And Request.Params.Get("IR") <> Nothing Then
            Try
                ' Convert.ToInt32 throws on non-integer text such as "abc" or "72.5", and on
                ' values beyond the Int32 range. For example, IR=300 sets 300, while IR=abc only
                ' writes a debug message and leaves the resolution unchanged.
                DataMatrixBarcode1.ImageResolution = Convert.ToInt32(Request.Params.Get("IR"))
            Catch
                Debug.Write("Invalid entry for Image Resolution parameter")
            End Try
        End If

        'APPLY TILDE PARAMETER
        Dim tildeParam As String
        ' If PT is missing, ApplyTilde keeps its existing value. If PT is present, the property is
        ' set explicitly to either True or False.
        If Request.Params.Get("PT") <> "" And Request.Params.Get("PT") <> Nothing Then
            tildeParam = Request.Params.Get("PT")
            ' Only these seven exact spellings enable tilde processing. "YES", "On" or "1" fall to
            ' the Else branch and set ApplyTilde to False.
            If tildeParam.Equals("Y") Or tildeParam.Equals("Yes") Or tildeParam.Equals("True") Or tildeParam.Equals("TRUE") Or tildeParam.Equals("true") Or tildeParam.Equals("yes") Or tildeParam.Equals("y") Then
                DataMatrixBarcode1.ApplyTilde = True
            Else
                DataMatrixBarcode1.ApplyTilde = False
            End If
        End If

        'ROTATION PARAMETER
        If Request.Params.Get("Rotate") <> "" And Request.Params.Get("Rotate") <> Nothing Then
            ' The match is exact text, so "90" rotates but " 90" or "90.0" does not. Any present
            ' value other than 90, 180 or 270, such as "45", explicitly sets no rotation rather
            ' than keeping the previous angle.
            If Request.Params.Get("Rotate").Equals("90") Then
                DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Degree_90
            ElseIf Request.Params.Get("Rotate").Equals("180") Then
                DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Degree_180
            ElseIf Request.Params.Get("Rotate").Equals("270") Then
                DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.Degree_270
            Else
                DataMatrixBarcode1.RotationAngle = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.RotationAngles.None
            End If
        End If

        'ENCODING MODE PARAMETER                        
        If Request.Params.Get("MODE") <> "" And Request.Params.Get("MODE") <> Nothing Then
            Try
                ' Numbers 0 to 4 select a mode directly, and any other integer, for example 7 or
                ' -1, gets AutomaticalDetection, the same as case 4.
                Select Case Convert.ToInt32(Request.Params.Get("MODE"))
                    Case 0
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.HighDefinition
                    Case 1
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.JustNumbers
                    Case 2
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.JustText
                    Case 3
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.HighDensitySingleBytes
                    Case 4
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticalDetection
                    Case Else
                        DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticalDetection
                End Select
            Catch
                ' Non-numeric or out-of-range MODE text lands here and is treated like an unknown
                ' number, so the result always matches the Case Else choice.
                Debug.Write("Invalid entry for DataMatrix Encoding Mode value")
                DataMatrixBarcode1.EncodingMode = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.EncodingModes.AutomaticalDetection
            End Try
        End If

        'PREFERRED FORMAT PARAMETER                        
        If Request.Params.Get("PFMT") <> "" And Request.Params.Get("PFMT") <> Nothing Then
            Try
                ' Numbers 0 to 24 map straight to AUTO and Format1 through Format24. Numbers 25 to
                ' 30 do not follow the enumeration names: callers' numbers depend on this table,
                ' so reordering cases changes which format a given number selects. Integers above
                ' 30 or below 0 pick AUTO.
                Select Case Convert.ToInt32(Request.Params.Get("PFMT"))
                    Case 0
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AUTO
                    Case 1
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format1
                    Case 2
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format2
                    Case 3
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format3
                    Case 4
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format4
                    Case 5
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format5
                    Case 6
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format6
                    Case 7
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format7
                    Case 8
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format8
                    Case 9
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format9
                    Case 10
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format10
                    Case 11
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format11
                    Case 12
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format12
                    Case 13
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format13
                    Case 14
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format14
                    Case 15
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format15
                    Case 16
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format16
                    Case 17
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format17
                    Case 18
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format18
                    Case 19
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format19
                    Case 20
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format20
                    Case 21
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format21
                    Case 22
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format22
                    Case 23
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format23
                    Case 24
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format24
                    ' From here the order shifts. 25 to 28 select Format27 to Format30, and 29 and
                    ' 30 select Format25 and Format26. For example, PFMT=25 gives Format27 and
                    ' PFMT=29 gives Format25.
                    Case 25
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format27
                    Case 26
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format28
                    Case 27
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format29
                    Case 28
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format30
                    Case 29
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format25
                    Case 30
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.Format26
                    Case Else
                        DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AUTO
                End Select
            Catch
                ' Non-numeric PFMT text falls back to AUTO, the same result as an out-of-range
                ' integer.
                Debug.Write("Invalid entry for DataMatrix Preferred Format value")
                DataMatrixBarcode1.PreferredFormat = IDAutomation.DataMatrixServerControl.DataMatrixBarcode.PreferredFormats.AUTO
            End Try
        End If

        'OUTPUT STREAM FORMAT PARAMETER
        If Request.Params.Get("FORMAT") <> "" And Request.Params.Get("FORMAT") <> Nothing Then
            ' Only the exact uppercase "GIF" yields a GIF. "gif", "PNG" or any other present value
            ' produces a JPEG. Each branch sets ContentType before saving the bitmap to the output
            ' stream, so the header names the format actually written. All the parameter handling
            ' above runs before the bitmap is requested here.
            If Request.Params.Get("FORMAT").Equals("GIF") Then
                Response.ContentType = "image/gif"
                Using image As Bitmap = DataMatrixBarcode1.GetBitmapImageForBinaryStream()
                    image.Save(Response.OutputStream, ImageFormat.Gif)
                End Using
            Else
                Response.ContentType = "image/jpeg"
                Using image As Bitmap = DataMatrixBarcode1.GetBitmapImageForBinaryStream()
                    image.Save(Response.OutputStream, ImageFormat.Jpeg)
                End Using
            End If
        Else
            ' When FORMAT is absent or empty, the output is a JPEG, the same as an unrecognized
            ' value.
            Response.ContentType = "image/jpeg"
            Using image As Bitmap = DataMatrixBarcode1.GetBitmapImageForBinaryStream()
                image.Save(Response.OutputStream, ImageFormat.Jpeg)
            End Using
        End If

    End Sub                 'CLOSES METHOD
End Class                   'CLOSES CLASS
