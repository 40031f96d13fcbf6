' Adds a design-time verb that reruns the registration check on demand. It records the result on
' the control's GotLicense flag, and on failure it clears the shared "lic" AppDomain entry and
' shows the error.
Imports System
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports System.ComponentModel.Design


Class MenuCustomizer
    Inherits ControlDesigner

    Private m_Verbs As DesignerVerbCollection

    ''' <summary>
    ''' The collection is built on first access and then cached, so the designer always gets the
    ''' same verb list.
    ''' </summary>
    Public Overrides ReadOnly Property Verbs() As DesignerVerbCollection
        Get
            If m_Verbs Is Nothing Then
                m_Verbs = New DesignerVerbCollection()

                m_Verbs.Add(New DesignerVerb("Component Registration", AddressOf OnFirstItemSelected))
            End If
            Return m_Verbs
        End Get
    End Property

    Private Sub OnFirstItemSelected(ByVal sender As Object, ByVal args As EventArgs)
        Dim Registered As New SOLORegister
        Dim iv As SOLORegister.RegDetails
        Dim thisCon As ThumbnailCreator
        thisCon = Me.Component
        iv = Registered.CheckRegistration(GetType(ThumbnailCreator), SOLORegister.prodType.Component)
        If Not (Registered.Allow) Then
            thisCon.GotLicense = False
            ' An empty "lic" makes the next design-time GetLicense treat registration as not yet
            ' checked.
            AppDomain.CurrentDomain.SetData("lic", "")
            MsgBox("A license to use this control has not been granted. The following error has been returned:" & Chr(13) & Chr(13) & Registered.ErrorMsg, MsgBoxStyle.Exclamation, "RalsaVex Licensing")
        Else
            thisCon.GotLicense = True
        End If
    End Sub
End Class
