Partial Class ThumbnailCreator
    Inherits System.Windows.Forms.UserControl

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not license Is Nothing Then
            license.Dispose()
            license = Nothing
        End If
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        ' 
        ' ThumbnailCreator
        ' 
        Me.Name = "ThumbnailCreator"
        Me.Size = New System.Drawing.Size(169, 16)
        Me.ResumeLayout(False)
    End Sub

End Class
