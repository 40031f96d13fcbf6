' Resizes images with GDI+ and keeps the latest result as an in-memory thumbnail, which the
' control paints and which can be annotated, rotated, saved or cleared. Construction validates a
' license through LicenseManager, which consults SOLOLicenseProvider, and the designer attribute
' attaches the registration verb. ConvertImage and WriteText re-encode through the encoder named
' by ImageFormat at ImageQuality into a memory stream, replacing the stored image and its byte
' length. ConvertFile goes directly from file to file using its own arguments.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text

<System.ComponentModel.LicenseProvider(GetType(SOLOLicenseProvider)), System.ComponentModel.Designer(GetType(MenuCustomizer))> _
Public Class ThumbnailCreator
    Private license As System.ComponentModel.License = Nothing
    Private imgFormat As String
    Private fileFrom As String
    Private fileTo As String
    Private imgQual As Integer
    Private imgThumb As Image
    Private imgSize As Size
    Private imgLen As Long
    Private licenseGranted As Boolean
    Private intMode As Drawing2D.InterpolationMode

    Public Sub New()
        MyBase.New()

        ' If the provider yields no license, Validate throws LicenseException and the control is
        ' not constructed.
        license = System.ComponentModel.LicenseManager.Validate(GetType(ThumbnailCreator), Me)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    <System.ComponentModel.Description("Output format for the thumbnail.")> _
    Public Property ImageFormat() As String
        Get
            Return imgFormat
        End Get
        Set(ByVal Value As String)
            ' Accepts encoder FormatDescription values such as "JPEG" or "PNG"; any other name
            ' falls back to "JPEG".
            If Not GetImageCodec(Value) Is Nothing Then
                imgFormat = Value
            Else
                imgFormat = "JPEG"
            End If
        End Set
    End Property

    <System.ComponentModel.Description("Path to the file to generate a thumbnail for.")> _
    Public Property FileToConvert() As String
        Get
            Return fileFrom
        End Get
        Set(ByVal Value As String)
            fileFrom = Value
        End Set
    End Property

    <System.ComponentModel.Description("Path to the place where the thumbnail will be saved to.")> _
    Public Property ThumbFilePath() As String
        Get
            Return fileTo
        End Get
        Set(ByVal Value As String)
            fileTo = Value
        End Set
    End Property

    <System.ComponentModel.Description("Quality/Compression to use to optimise the thumbnail.")> _
    Public Property ImageQuality() As Integer
        Get
            Return imgQual
        End Get
        Set(ByVal Value As Integer)
            ' Values outside 0 to 100 are ignored and the previous quality is kept.
            If Value > -1 And Value < 101 Then
                imgQual = Value
            End If
        End Set
    End Property

    <System.ComponentModel.Description("Generated thumbnail image.")> _
    Public ReadOnly Property ThumbnailImage() As Image
        Get
            Return imgThumb
        End Get
    End Property

    <System.ComponentModel.Description("Size to create the thumbnail image.")> _
    Public Property ThumbnailSize() As Size
        Get
            Return imgSize
        End Get
        Set(ByVal Value As Size)
            imgSize = Value
            ' The control is resized to the thumbnail size only once a thumbnail exists.
            If Not imgThumb Is Nothing Then
                Me.Size = imgSize
            End If
        End Set
    End Property

    <System.ComponentModel.Description("Width of the thumbnail.")> _
    Public Property ThumbnailWidth() As Integer
        Get
            Return imgSize.Width
        End Get
        Set(ByVal Value As Integer)
            ' Changes only the stored size; unlike ThumbnailSize, this never resizes the control.
            imgSize.Width = Value
        End Set
    End Property

    <System.ComponentModel.Description("Height of the thumbnail.")> _
    Public Property ThumbnailHeight() As Integer
        Get
            Return imgSize.Height
        End Get
        Set(ByVal Value As Integer)
            imgSize.Height = Value
        End Set
    End Property

    <System.ComponentModel.Description("Size of the image in bytes.")> _
    Public ReadOnly Property ThumbnailLength() As Long
        Get
            Return imgLen
        End Get
    End Property

    <System.ComponentModel.Description("Interpolation Mode for the image.")> _
    Public Property InterpolationMode() As Drawing2D.InterpolationMode
        Get
            Return intMode
        End Get
        Set(ByVal Value As Drawing2D.InterpolationMode)
            intMode = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Property GotLicense() As Boolean
        Get
            Return licenseGranted
        End Get
        Set(ByVal Value As Boolean)
            licenseGranted = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches the installed encoders by description and falls off the end, returning Nothing,
    ''' when none matches.
    ''' </summary>
    Public Function GetImageCodec(ByVal encDescription As String) As ImageCodecInfo
        Dim imgCodecs() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        Dim i As Integer
        For i = 0 To imgCodecs.Length - 1
            If imgCodecs(i).FormatDescription = encDescription Then
                Return imgCodecs(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Works only from its parameters plus InterpolationMode. The stored format, quality, size
    ''' and thumbnail are not used or changed; only ThumbnailLength is updated, from the written
    ''' file. Returns Nothing, and writes nothing, when no installed encoder matches the format.
    ''' </summary>
    <System.ComponentModel.Description("Resizes an image in a file to a new image file.")> _
    Public Function ConvertFile(ByVal fromFile As String, ByVal toFile As String, _
                                ByVal imageFormat As String, _
                                ByVal imageQuality As Integer, _
                                ByVal thumbSize As Size) As String

        Dim imgCodec As ImageCodecInfo = GetImageCodec(imageFormat)
        If imgCodec Is Nothing Then
            Return Nothing
        End If
        ' The Bitmap constructor throws for a zero or negative width or height.
        Dim newBitmap As New Bitmap(thumbSize.Width, thumbSize.Height)
        Dim newDrawing As Graphics = Graphics.FromImage(newBitmap)
        newDrawing.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        newDrawing.InterpolationMode = intMode
        Dim quality As Long = imageQuality
        Dim encParm As New EncoderParameter(Encoder.Quality, quality)
        Dim encParms As New EncoderParameters()
        encParms.Param(0) = encParm
        Dim getImg As Image = Image.FromFile(fromFile)
        ' Stretches the whole source into the target rectangle without keeping its aspect ratio;
        ' for example, 800x600 into 100x100 squeezes the width more than the height.
        newDrawing.DrawImage(getImg, 0, 0, newBitmap.Width, newBitmap.Height)
        getImg.Dispose()
        newDrawing.Dispose()
        newBitmap.Save(toFile, imgCodec, encParms)
        newBitmap.Dispose()
        imgLen = FileLen(toFile)
        Return toFile
    End Function

    <System.ComponentModel.Description("Converts an Image object to a new Image object.")> _
    Public Function ConvertImage(Optional ByVal bigImage As System.Drawing.Image = Nothing, _
                                 Optional ByVal thumbWidth As Integer = 0, _
                                 Optional ByVal thumbHeight As Integer = 0) As System.Drawing.Image
        Dim iWidth As Integer
        Dim iHeight As Integer

        ' Zero means keep the stored dimension, and a non-zero argument also becomes the stored
        ' dimension. Example: with 100x80 stored, ConvertImage(img, 120) draws at 120x80 and
        ' stores 120x80.
        If thumbWidth = 0 Then
            iWidth = imgSize.Width
        Else
            iWidth = thumbWidth
            imgSize.Width = thumbWidth
        End If

        If thumbHeight = 0 Then
            iHeight = imgSize.Height
        Else
            iHeight = thumbHeight
            imgSize.Height = thumbHeight
        End If

        ' Assigned through the property so the control is resized when a thumbnail already exists.
        ThumbnailSize = imgSize

        ' Gets the valid image codec to build the new thumbnail by.
        Dim imgCodec As ImageCodecInfo = GetImageCodec(imgFormat)
        If imgCodec Is Nothing Then
            Return Nothing
        End If

        ' Creates the new bitmap and graphic for the new thumbnail
        Dim newBitmap As New Bitmap(iWidth, iHeight)

        Dim newDrawing As Graphics = Graphics.FromImage(newBitmap)
        newDrawing.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        newDrawing.InterpolationMode = intMode

        ' Quality of the new thumbnail
        Dim quality As Long = imgQual
        Dim encParm As New EncoderParameter(Encoder.Quality, quality)
        Dim encParms As New EncoderParameters()
        encParms.Param(0) = encParm

        ' With no bigImage, the stored thumbnail is redrawn at the new size, so a thumbnail must
        ' already exist.
        If bigImage Is Nothing Then
            ' If no image was passed use the saved thumbnail/preview image.
            newDrawing.DrawImage(imgThumb, 0, 0, iWidth, iHeight)
        Else
            newDrawing.DrawImage(bigImage, 0, 0, iWidth, iHeight)
        End If
        newDrawing.Dispose()

        ' The stream stays open because an image from Image.FromStream needs its stream for its
        ' whole lifetime.
        Dim outStream As New System.IO.MemoryStream()
        newBitmap.Save(outStream, imgCodec, encParms)
        newBitmap.Dispose()

        ' Saves the thumbnail and length of the thumbnail
        imgThumb = Image.FromStream(outStream)
        ' The encoded byte count, which is the size a file in this format and quality would have.
        imgLen = outStream.Length

        ' Ensure the size parameter is correct
        ThumbnailSize = imgSize

        Return imgThumb
    End Function

    <System.ComponentModel.Description("Saves the thumbnail to a file.")> _
    Public Function Save(ByVal filePath As String) As Boolean
        ' Returns False instead of throwing when no thumbnail has been produced yet.
        If imgThumb Is Nothing Then
            Return False
        End If
        ' Save the resized/new thumbnail to a file.
        imgThumb.Save(filePath)
        Return True
    End Function

    <System.ComponentModel.Description("Rotates and flips the thumbnail image.")> _
    Public Function RotateFlip(ByVal flipStyle As Drawing.RotateFlipType) As Boolean
        If imgThumb Is Nothing Then
            Return False
        End If
        ' Rotates the stored image in place; ThumbnailLength is not recomputed.
        imgThumb.RotateFlip(flipStyle)
        Return True
    End Function

    <System.ComponentModel.Description("Clears the thumbnail image and sets it to Null.")> _
    Public Sub ClearThumb()
        ' Only drops the reference; ThumbnailLength and ThumbnailSize keep their last values, and
        ' the next paint shows the placeholder text.
        imgThumb = Nothing
    End Sub

    <System.ComponentModel.Description("Writes text on the thumbnail image.")> _
    Public Sub WriteText(ByVal text As String, ByVal textFont As Font, ByVal textColor As Color, ByVal x As Integer, ByVal y As Integer)
        ' A thumbnail must already exist, because copying it into a new Bitmap below fails
        ' otherwise.
        Dim imgCodec As ImageCodecInfo = GetImageCodec(imgFormat)
        If imgCodec Is Nothing Then
            Exit Sub
        End If

        ' Creates the new bitmap and graphic for the new thumbnail
        Dim newBitmap As New Bitmap(imgThumb)

        ' The text is drawn on a copy, which is then re-encoded so the stored image and its length
        ' both include the text.
        Dim newDrawing As Graphics = Graphics.FromImage(newBitmap)
        newDrawing.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        newDrawing.InterpolationMode = intMode

        Using textBrush As New SolidBrush(textColor)
            newDrawing.DrawString(text, textFont, textBrush, x, y)
        End Using
        newDrawing.Dispose()

        Dim outStream As New System.IO.MemoryStream()
        Dim quality As Long = imgQual
        Dim encParm As New EncoderParameter(Encoder.Quality, quality)
        Dim encParms As New EncoderParameters()
        encParms.Param(0) = encParm
        newBitmap.Save(outStream, imgCodec, encParms)
        newBitmap.Dispose()
        imgThumb = Image.FromStream(outStream)
        imgLen = outStream.Length
    End Sub

    Private Sub ThumbnailCreator_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Shows the placeholder name until a thumbnail exists, then draws the thumbnail at its own
        ' size from the top-left corner.
        If imgThumb Is Nothing Then
            Using textFont As New Font("Arial", 8, FontStyle.Regular), textBrush As New SolidBrush(Color.Black)
                e.Graphics.DrawString("RalsaVex.ThumbnailCreator", textFont, textBrush, 0, 0)
            End Using
        Else
            e.Graphics.DrawImage(imgThumb, 0, 0)
        End If
    End Sub

End Class
