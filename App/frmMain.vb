' Builds two thumbnails of a chosen image file and lays them out one above the other for
' comparison. Opening a file puts its path in lblFile, which ConvertFileToImage reads, converts
' with two interpolation modes, watermarks and displays. The spinners set the thumbnail's Width
' and Height, and Save writes ThumbnailImage.
Imports System.Drawing.Drawing2D
Imports System.IO

Public Class frmMain

    Private Sub bOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOpen.Click
        FileDlg.ShowDialog()
        ' If the Bitmap constructor cannot read the file, it raises ArgumentException, so this
        ' attempt does not enable Save.
        If FileDlg.FileName <> "" Then
            lblFile.Text = FileDlg.FileName
            Try
                ConvertFileToImage()
                bSave.Enabled = True
            Catch ex As ArgumentException
                MsgBox("The file chosen could not be opened as an image:" & Chr(13) & ex.Message, MsgBoxStyle.Exclamation, Me.Text)
            End Try
        Else
            bSave.Enabled = False
        End If
    End Sub

    Private Sub bSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bSave.Click
        ' Nothing can be saved until a conversion has run.
        If ThumbnailCreator1.ThumbnailImage IsNot Nothing Then
            SaveDlg.Filter = "JPG Image File (*.jpg)|*.jpg"
            If SaveDlg.ShowDialog() = DialogResult.OK Then
                ThumbnailCreator1.Save(SaveDlg.FileName)
            End If
        End If
    End Sub

    Private Sub nWidth_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nWidth.ValueChanged
        Me.ThumbnailCreator1.Width = Convert.ToInt32(nWidth.Value)
    End Sub

    Private Sub nHeight_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nHeight.ValueChanged
        Me.ThumbnailCreator1.Height = Convert.ToInt32(nHeight.Value)
    End Sub

    Public Sub ConvertFileToImage()

        ' The mode is set before each call, so img keeps the default-interpolation result.
        ThumbnailCreator1.InterpolationMode = InterpolationMode.Default
        Dim source As New Bitmap(lblFile.Text)
        Dim img As Image = ThumbnailCreator1.ConvertImage(source, Convert.ToInt32(nWidth.Value), Convert.ToInt32(nHeight.Value))
        ThumbnailCreator1.InterpolationMode = InterpolationMode.HighQualityBicubic
        ' The return value is dropped, and the bicubic result is read back later through
        ' ThumbnailImage.
        ThumbnailCreator1.ConvertImage(source, Convert.ToInt32(nWidth.Value), Convert.ToInt32(nHeight.Value))
        ' The source is disposed only after both conversions, because each one reads it.
        source.Dispose()
        Using watermarkFont As New Font("Arial", 8)
            ThumbnailCreator1.WriteText("© Watermark", watermarkFont, Color.White, 1, 1)
        End Using
        Dim img2 As Image = ThumbnailCreator1.ThumbnailImage


        ' This removes and disposes the previous run's pictures, their images and labels before new
        ' ones are added.
        For Each old As Control In pnlMain.Controls.Cast(Of Control)().ToArray()
            ' The ToArray copy is needed because disposing a control removes it from
            ' pnlMain.Controls.
            If TypeOf old Is PictureBox Then DirectCast(old, PictureBox).Image.Dispose()
            old.Dispose()
        Next
        pnlMain.Controls.Clear()
        Dim pic As New PictureBox
        With pic
            .SizeMode = PictureBoxSizeMode.AutoSize
            ' The copy is what the next run disposes, so img is left untouched.
            .Image = New Bitmap(img)
            .Top = 0
            .Left = 0
        End With

        pnlMain.Controls.Add(pic)

        ' Because of AutoSize, pic is as wide as its image, so the label sits 5 pixels to its
        ' right.
        Dim lbl As New Label With {.AutoSize = True, .Text = "Default", .Left = pic.Width + pic.Left + 5, .Top = 0}
        pnlMain.Controls.Add(lbl)

        Dim pic2 As New PictureBox
        With pic2
            .SizeMode = PictureBoxSizeMode.AutoSize
            .Image = New Bitmap(img2)
            ' The second thumbnail goes 5 pixels below the first.
            .Top = pic.Height + pic.Top + 5
            .Left = 0
        End With

        pnlMain.Controls.Add(pic2)
        lbl = New Label With {.AutoSize = True, .Text = "HiQualityBicubic", .Left = pic2.Width + pic2.Left + 5, .Top = pic2.Top}
        pnlMain.Controls.Add(lbl)

    End Sub
End Class
