Imports System.Drawing.Imaging
Imports System.IO

' The control's conversions, its text, rotation and saving, and the rules they rest on.
Public Class ThumbnailCreatorTests
    ''' <summary>
    ''' Fields are built per test, so each test starts with JPEG at quality 75 and no thumbnail.
    ''' </summary>
    Private ReadOnly creator As New ThumbnailCreator With {.ImageFormat = "JPEG", .ImageQuality = 75}
    ''' <summary>
    ''' A 400 by 300 red picture, the 4:3 shape of the 40 by 30 thumbnails below.
    ''' </summary>
    Private ReadOnly source As New Bitmap(400, 300)

    Public Sub New()
        Graphics.FromImage(source).Clear(Color.Red)
    End Sub

    <Fact>
    Public Sub ConvertImageMakesAThumbnailInTheFormatAndSizesTheControl()
        Dim thumb As Image = creator.ConvertImage(source, 40, 30)

        Assert.Equal(ImageFormat.Jpeg.Guid, thumb.RawFormat.Guid)
        Assert.Equal(New Size(40, 30), thumb.Size)
        ' The returned image is the very instance the control keeps, and the control takes the
        ' thumbnail's size.
        Assert.Same(thumb, creator.ThumbnailImage)
        Assert.Equal(New Size(40, 30), creator.Size)
        Dim encoded As New MemoryStream()
        thumb.Save(encoded, ImageFormat.Jpeg)
        ' A loose bound: at least 100 bytes and at most twice the length of re-encoding the same
        ' thumbnail, since the control encodes at quality 75.
        Assert.InRange(creator.ThumbnailLength, 100, encoded.Length * 2)

        creator.ImageFormat = "PNG"
        ' A format change applies to the next conversion.
        Assert.Equal(ImageFormat.Png.Guid, creator.ConvertImage(source, 40, 30).RawFormat.Guid)
    End Sub

    <Fact>
    Public Sub ConvertImageKeepsTheStoredSizeForZeroAndRescalesTheStoredThumbnailWithoutImage()
        creator.ConvertImage(source, 40, 30)

        ' After 40 by 30, width 0 keeps the stored 40, giving 40 by 20.
        Assert.Equal(New Size(40, 20), creator.ConvertImage(source, 0, 20).Size)
        ' With no image, the stored 40 by 20 thumbnail is rescaled; width 10 is given and height 0
        ' keeps 20, giving 10 by 20.
        Dim rescaled As Image = creator.ConvertImage(Nothing, 10, 0)
        Assert.Equal(New Size(10, 20), rescaled.Size)
        Assert.Equal(New Size(10, 20), creator.ThumbnailSize)
        Assert.Equal(Color.Red.ToArgb(), New Bitmap(rescaled).GetPixel(5, 10).ToArgb(), New ColorTolerance())
    End Sub

    <Fact>
    Public Sub ConvertFileWritesTheFormatAndSizeGivenAndItsLength()
        Dim fromFile As String = Path.GetTempFileName()
        Dim toFile As String = Path.GetTempFileName()
        source.Save(fromFile, ImageFormat.Bmp)

        ' The arguments decide the output: PNG at 30 by 20 although the control is set to JPEG;
        ' the return value is the destination path.
        Assert.Equal(toFile, creator.ConvertFile(fromFile, toFile, "PNG", 50, New Size(30, 20)))

        Using written As Image = Image.FromFile(toFile)
            Assert.Equal(ImageFormat.Png.Guid, written.RawFormat.Guid)
            Assert.Equal(New Size(30, 20), written.Size)
        End Using
        Assert.Equal(New FileInfo(toFile).Length, creator.ThumbnailLength)
        ' Converting a file does not keep an image in the control.
        Assert.Null(creator.ThumbnailImage)
        File.Delete(fromFile)
        File.Delete(toFile)
    End Sub

    <Fact>
    Public Sub RotateFlipWriteTextAndClearThumbChangeTheThumbnail()
        creator.ConvertImage(source, 40, 30)

        Assert.True(creator.RotateFlip(RotateFlipType.Rotate90FlipNone))
        ' A quarter turn swaps 40 by 30 into 30 by 40.
        Assert.Equal(New Size(30, 40), creator.ThumbnailImage.Size)

        creator.WriteText("Text", New Font("Arial", 8), Color.White, 1, 1)
        Assert.Equal(ImageFormat.Jpeg.Guid, creator.ThumbnailImage.RawFormat.Guid)
        Dim written As New Bitmap(creator.ThumbnailImage)
        ' Red has brightness (255 + 0) / 2 / 255 = 0.5, so a value above 0.6 on row 7 can only
        ' come from the white text.
        Assert.Contains(Enumerable.Range(0, 30), Function(x) written.GetPixel(x, 7).GetBrightness() > 0.6)

        creator.ClearThumb()
        Assert.Null(creator.ThumbnailImage)
    End Sub

    <Fact>
    Public Sub SaveAndRotateFlipWithoutAThumbnailReturnFalse()
        ' A fresh GUID path means no leftover file can satisfy the Exists check.
        Dim target As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        Assert.False(creator.Save(target))
        Assert.False(creator.RotateFlip(RotateFlipType.Rotate90FlipNone))
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub UnknownImageFormatFallsBackToJpegAndQualityOutsideRangeIsIgnored()
        creator.ImageFormat = "PNG"
        Assert.Equal("PNG", creator.ImageFormat)
        ' Lower-case "jpeg" has no codec, as the Null check shows, so the setter falls back to
        ' "JPEG".
        creator.ImageFormat = "jpeg"
        Assert.Equal("JPEG", creator.ImageFormat)
        Assert.Null(creator.GetImageCodec("jpeg"))
        Assert.Equal("image/jpeg", creator.GetImageCodec(creator.ImageFormat).MimeType)

        For Each kept As Integer In {0, 100}
            creator.ImageQuality = kept
            Assert.Equal(kept, creator.ImageQuality)
        Next
        ' 101 and -1 are both ignored, so the last kept value, 100, stays.
        creator.ImageQuality = 101
        creator.ImageQuality = -1
        Assert.Equal(100, creator.ImageQuality)
    End Sub

    <Fact>
    Public Sub PaintShowsThePlaceholderOrTheThumbnailAtItsNaturalSize()
        creator.Size = New Size(169, 16)
        Dim painted As New Bitmap(169, 16)
        creator.DrawToBitmap(painted, New Rectangle(0, 0, 169, 16))
        ' With no thumbnail the control paints something dark across row 7.
        Assert.Contains(Enumerable.Range(0, 169), Function(x) painted.GetPixel(x, 7).GetBrightness() < 0.3)

        Dim thumb As Image = creator.ConvertImage(source, 20, 10)
        ' ConvertImage set the control to 20 by 10, so it is enlarged afterwards to leave room
        ' around the thumbnail.
        creator.Size = New Size(60, 30)
        painted = New Bitmap(60, 30)
        creator.DrawToBitmap(painted, New Rectangle(0, 0, 60, 30))
        Assert.Equal(Color.Red.ToArgb(), painted.GetPixel(10, 5).ToArgb(), New ColorTolerance())
        ' Pixel 10,5 lies inside the 20 by 10 thumbnail and is red; 40,20 lies outside, which
        ' shows the thumbnail is drawn at its own size and not stretched.
        Assert.NotEqual(Color.Red.ToArgb(), painted.GetPixel(40, 20).ToArgb(), New ColorTolerance())
    End Sub

    ' Compares colours as ARGB values, allowing for JPEG's small shifts.
    Private Class ColorTolerance
        Implements IEqualityComparer(Of Integer)

        Public Overloads Function Equals(ByVal x As Integer, ByVal y As Integer) As Boolean Implements IEqualityComparer(Of Integer).Equals
            Dim a As Color = Color.FromArgb(x), b As Color = Color.FromArgb(y)
            ' Sums the channel differences and ignores alpha; 255,0,0 against 240,10,5 gives 15 +
            ' 10 + 5 = 30, under 40, so they count as equal.
            Return Math.Abs(CInt(a.R) - b.R) + Math.Abs(CInt(a.G) - b.G) + Math.Abs(CInt(a.B) - b.B) < 40
        End Function

        Public Overloads Function GetHashCode(ByVal obj As Integer) As Integer Implements IEqualityComparer(Of Integer).GetHashCode
            ' A constant hash keeps values that the tolerance calls equal from ever getting
            ' different hashes.
            Return 0
        End Function
    End Class
End Class
