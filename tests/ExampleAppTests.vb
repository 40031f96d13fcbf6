Imports System.Drawing.Imaging
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The example program, through frmMain as App.exe starts it.
Public Class ExampleAppTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
    ''' test gets its own frmMain and its own picture file, with nWidth and nHeight still at the
    ''' values the form starts with.
    ''' </summary>
    Private ReadOnly form As New frmMain
    ''' <summary>
    ''' A GUID file name keeps tests and leftover files from sharing one path.
    ''' </summary>
    Private ReadOnly picture As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")

    Public Sub New()
        ' Navy is 0,0,128, so its brightness is (128 + 0) / 2 / 255, about 0.25, under the 0.5
        ' threshold of LightPixelsInCorner; an unmarked thumbnail of this picture therefore counts
        ' 0.
        Using source As New Bitmap(400, 300)
            Graphics.FromImage(source).Clear(Color.Navy)
            source.Save(picture, ImageFormat.Png)
        End Using
        form.Show()
        ' The tests call ConvertFileToImage with no argument, so the file to convert is given only
        ' through this label.
        form.lblFile.Text = picture
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is closed before the file is deleted.
        form.Close()
        File.Delete(picture)
    End Sub

    ' Counts the light pixels in the corner where frmMain draws its white watermark.
    Private Shared Function LightPixelsInCorner(ByVal img As Image) As Integer
        ' Copying into a Bitmap gives GetPixel whatever kind of Image is passed.
        Dim copy As New Bitmap(img)
        Dim count As Integer
        ' Scans the 60 by 12 region at the top left, 720 pixels in all.
        For x As Integer = 0 To 59
            For y As Integer = 0 To 11
                If copy.GetPixel(x, y).GetBrightness() > 0.5 Then count += 1
            Next
        Next
        Return count
    End Function

    ' Runs an action that opens modal windows, closing each as it appears; returns their titles.
    Private Function CloseDialogsDuring(ByVal action As Action) As List(Of String)
        Dim titles As New List(Of String)
        ' The Tick handler runs on the UI thread, and a modal window's own message loop keeps
        ' delivering ticks, so the action can block in a dialog and still be released; without the
        ' timer the test would hang there.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        ' ToArray takes a snapshot, because closing a form changes
                                        ' Application.OpenForms while it is being walked.
                                        For Each open As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToArray()
                                            titles.Add(open.Text)
                                            open.Close()
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return titles
    End Function

    <Fact>
    Public Sub StartOpensTheMainWindow()
        Assert.Same(GetType(frmMain), GetType(frmMain).Assembly.EntryPoint.DeclaringType)
        Assert.True(form.Visible)
        Assert.Equal("RalsaVex ThumbnailCreator Example App", form.Text)
    End Sub

    <Fact>
    Public Sub ConvertShowsTwoThumbnailsTheSecondWatermarked()
        form.ConvertFileToImage()

        Dim pictures() As PictureBox = form.pnlMain.Controls.OfType(Of PictureBox)().ToArray()
        ' Labels and picture boxes are expected in this order, the watermark only on the second,
        ' so index 1 is the watermarked one.
        Assert.Equal({"Default", "HiQualityBicubic"}, form.pnlMain.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToArray())
        Assert.Equal(2, pictures.Length)
        ' 100 by 100 is the size produced while the width and height controls are untouched.
        Assert.All(pictures, Sub(p) Assert.Equal(New Size(100, 100), p.Image.Size))
        Assert.Equal(0, LightPixelsInCorner(pictures(0).Image))
        ' More than 20 of the 720 corner pixels must be light.
        Assert.True(LightPixelsInCorner(pictures(1).Image) > 20)

        ' A file that is not an image, chosen through Convert..., is refused with a message, and
        ' the thumbnails stay.
        Dim notImage As String = Path.ChangeExtension(picture, ".txt")
        File.WriteAllText(notImage, "not an image")
        form.FileDlg.FileName = notImage
        ' Two modal windows are expected, in order: one titled Open, then one titled like the main
        ' form.
        Assert.Equal({"Open", form.Text}, CloseDialogsDuring(AddressOf form.bOpen.PerformClick))
        Assert.Equal(2, form.pnlMain.Controls.OfType(Of PictureBox)().Count())
        File.Delete(notImage)
    End Sub

    <Fact>
    Public Sub WidthAndHeightSizeTheControlAndTheNextConversion()
        ' Changing either value resizes the control at once, before any conversion.
        form.nWidth.Value = 120
        form.nHeight.Value = 80
        Assert.Equal(New Size(120, 80), form.ThumbnailCreator1.Size)

        form.ConvertFileToImage()

        Assert.All(form.pnlMain.Controls.OfType(Of PictureBox)(), Sub(p) Assert.Equal(New Size(120, 80), p.Image.Size))
    End Sub

    <Fact>
    Public Sub SaveThumbWritesTheWatermarkedThumbnailAsJpeg()
        Dim target As String = Path.ChangeExtension(picture, ".jpg")
        ' Only the width changes, so the height stays at 100 and the saved image should be 150 by
        ' 100.
        form.nWidth.Value = 150
        form.ConvertFileToImage()

        ' The control holds the watermarked thumbnail after conversion, which the corner check
        ' below relies on.
        Assert.True(form.ThumbnailCreator1.Save(target))

        ' The file stays locked while the image from FromFile is alive, so the delete comes after
        ' End Using.
        Using saved As Image = Image.FromFile(target)
            Assert.Equal(ImageFormat.Jpeg.Guid, saved.RawFormat.Guid)
            Assert.Equal(New Size(150, 100), saved.Size)
            Assert.True(LightPixelsInCorner(saved) > 20)
        End Using
        File.Delete(target)
    End Sub
End Class
