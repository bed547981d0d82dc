''' <summary>
''' Requests GenerateImage.aspx from the running site (see README) and reads the image it streams.
''' </summary>
Public Class GenerateImagePageTests

    ''' <summary>
    ''' Uses the VB_SITE environment variable when it is set, even to an empty string, and otherwise
    ''' the local default address.
    ''' </summary>
    Private Shared ReadOnly Page As String = If(Environment.GetEnvironmentVariable("VB_SITE"), "http://127.0.0.1:8081") & "/GenerateImage.aspx"

    Private Shared Function Fetch(query As String) As (Status As Integer, Type As String, Body As Byte())
        Dim request = CType(WebRequest.Create(Page & "?" & query), HttpWebRequest)
        Dim response As HttpWebResponse
        Try
            ' GetResponse throws a WebException for error statuses such as 500. The filter takes
            ' the error response so callers can inspect its status. A failure with no response at
            ' all, such as a refused connection, still propagates.
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch e As WebException When e.Response IsNot Nothing
            response = CType(e.Response, HttpWebResponse)
        End Try
        Using response
            Using body As New MemoryStream()
                response.GetResponseStream().CopyTo(body)
                ' The body is copied out in full before both Using blocks dispose the response, so
                ' callers get a detached byte array.
                Return (CInt(response.StatusCode), response.ContentType, body.ToArray())
            End Using
        End Using
    End Function

    Private Shared Function Image(query As String) As Bitmap
        Return New Bitmap(New MemoryStream(Fetch(query).Body))
    End Function

    Private Shared Function Decode(query As String) As String
        Dim reader As New BarcodeReader()
        reader.Options.PossibleFormats = {BarcodeFormat.DATA_MATRIX}
        reader.Options.TryHarder = True
        ' The ?. operator returns Nothing when no Data Matrix symbol is found, so a failed decode
        ' shows up as an assertion mismatch rather than a NullReferenceException.
        Return reader.Decode(Image(query))?.Text
    End Function

    ''' <summary>Rows x columns of the symbol at the default 4 px modules and 8 px margins.</summary>
    Private Shared Function SymbolSize(query As String) As String
        Using picture = Image(query)
            ' Height gives rows and width gives columns. For example, a 64 by 64 image yields (64
            ' - 16) \ 4 = 12, giving "12x12".
            Return (picture.Height - 16) \ 4 & "x" & (picture.Width - 16) \ 4
        End Using
    End Function

    <Fact>
    Public Sub StreamsTheRequestedBarcodeAsJpeg()
        For Each barcode In {"ABC123", "Hello 42"}
            Dim response = Fetch("Barcode=" & Uri.EscapeDataString(barcode))
            Assert.Equal(200, response.Status)
            Assert.Equal("image/jpeg", response.Type)
            Assert.Equal(barcode, Decode("Barcode=" & Uri.EscapeDataString(barcode)))
        Next
    End Sub

    <Fact>
    Public Sub AbsentAndEmptyValuesKeepTheControlsOwn()
        ' Every parameter is present but empty. The output must be byte-identical to a request
        ' with no query at all.
        Dim empty = Fetch("Barcode=&X=&Left_Margin=&Top_Margin=&IR=&PT=&Rotate=&MODE=&PFMT=&FORMAT=")
        Assert.Equal("image/jpeg", empty.Type)
        Assert.Equal(Fetch("").Body, empty.Body)
        Assert.Equal("12345678", Decode(""))
        Assert.Equal("12x12", SymbolSize(""))
    End Sub

    <Fact>
    Public Sub EnablingPtSpellingsProcessTildes()
        ' Case is not simply ignored: the lowercase forms and "TRUE" enable tilde processing,
        ' while "YES" and "1" (next test) do not. With processing on, "~d066" decodes as "B".
        For Each pt In {"Y", "Yes", "True", "TRUE", "true", "yes", "y"}
            Assert.Equal("AB", Decode("Barcode=A~d066&PT=" & pt))
        Next
    End Sub

    <Fact>
    Public Sub OtherPtValuesLeaveTildes()
        For Each pt In {"YES", "1"}
            Assert.Equal("A~d066", Decode("Barcode=A~d066&PT=" & pt))
        Next
    End Sub

    <Theory>
    <InlineData("90", 90)>
    <InlineData("180", 180)>
    <InlineData("270", 270)>
    <InlineData("45", 0)>
    <InlineData("90.0", 0)>
    Public Sub RotateTurnsTheImageClockwise(rotate As String, degrees As Integer)
        ' GIF is lossless, so pixel comparisons are not blurred by compression.
        Const query = "FORMAT=GIF&Left_Margin=0.5&Top_Margin=0.1"
        Using upright = Image(query), turned = Image(query & "&Rotate=" & rotate)
            Dim sideways = degrees = 90 OrElse degrees = 270
            ' Only the width is asserted. A turned image with the wrong height would make GetPixel
            ' go out of range in the loop below.
            Assert.Equal(If(sideways, upright.Height, upright.Width), turned.Width)
            Dim w = upright.Width, h = upright.Height
            For y = 0 To turned.Height - 1
                For x = 0 To turned.Width - 1
                    ' The mapping runs from each turned pixel back to its upright source. For
                    ' example, at 90 degrees the turned pixel (0,0) comes from the upright pixel
                    ' (0, h-1), the bottom-left corner. Rotate values of "45" and "90.0" expect an
                    ' unchanged image.
                    Dim from = If(degrees = 90, New Point(y, h - 1 - x), If(degrees = 180, New Point(w - 1 - x, h - 1 - y),
                        If(degrees = 270, New Point(w - 1 - y, x), New Point(x, y))))
                    ' Pixels are compared only as dark or light, split at brightness 0.5.
                    Assert.Equal(upright.GetPixel(from.X, from.Y).GetBrightness() < 0.5, turned.GetPixel(x, y).GetBrightness() < 0.5)
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OnlyGifGivesAGif()
        Dim gif = Fetch("Barcode=ABC123&FORMAT=GIF")
        Assert.Equal("image/gif", gif.Type)
        Assert.Equal("GIF", New String(gif.Body.Take(3).Select(Function(b) ChrW(b)).ToArray()))
        Assert.Equal("ABC123", Decode("Barcode=ABC123&FORMAT=GIF"))
        ' Only the exact uppercase "GIF" yields a GIF. Lowercase "gif" and "PNG" fall back to
        ' JPEG, checked by both the content type and the leading signature bytes.
        For Each otherFormat In {"gif", "PNG"}
            Dim other = Fetch("FORMAT=" & otherFormat)
            Assert.Equal("image/jpeg", other.Type)
            Assert.Equal(New Byte() {&HFF, &HD8}, other.Body.Take(2).ToArray())
        Next
    End Sub

    ''' <summary>
    ''' MODE values "4", "7" and "x" give the same 8x32 symbol as "0".
    ''' </summary>
    <Theory>
    <InlineData("0", "12345678901234567890", "8x32")>
    <InlineData("2", "12345678901234567890", "12x26")>
    <InlineData("3", "abcdefghijklmnopqr", "20x20")>
    <InlineData("4", "12345678901234567890", "8x32")>
    <InlineData("7", "12345678901234567890", "8x32")>
    <InlineData("x", "12345678901234567890", "8x32")>
    Public Sub ModeTableChoosesTheEncoding(mode As String, barcode As String, size As String)
        Assert.Equal(size, SymbolSize("Barcode=" & barcode & "&MODE=" & mode))
        Assert.Equal(barcode, Decode("Barcode=" & barcode & "&MODE=" & mode))
    End Sub

    ''' <summary>25 to 30 are shifted on purpose: 26 is Format28 (8x18), 29 is Format25 (16x48).</summary>
    <Theory>
    <InlineData("0", "10x10")>
    <InlineData("4", "16x16")>
    <InlineData("26", "8x18")>
    <InlineData("27", "8x32")>
    <InlineData("29", "16x48")>
    <InlineData("31", "10x10")>
    <InlineData("x", "10x10")>
    Public Sub PfmtTableChoosesTheSymbolSize(pfmt As String, size As String)
        ' PFMT values "31" and "x" fall back to the same 10x10 symbol as "0".
        Assert.Equal(size, SymbolSize("Barcode=12&PFMT=" & pfmt))
    End Sub

    <Fact>
    Public Sub NonNumericIrLeavesTheResolution()
        Assert.Equal(Image("").Width, Image("IR=abc").Width)
        ' A numeric IR changes the image width, while "abc" above leaves it at the default.
        Assert.NotEqual(Image("").Width, Image("IR=192").Width)
    End Sub

    <Fact>
    Public Sub NonNumericXEndsInAnErrorWithoutImage()
        Dim response = Fetch("X=abc")
        ' The 500 status reaches this assertion only because Fetch's exception filter returns
        ' error responses instead of throwing.
        Assert.Equal(500, response.Status)
        Assert.DoesNotContain("image/", response.Type)
    End Sub

End Class
