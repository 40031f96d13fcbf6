' Stand-in for the product's installer and for Visual Studio's Windows Forms designer, which
' can't be had here. The framework's own DesignSurface is the designer host.
'   Designer install URL   writes the installation data, as the installer would: the licence
'                          server's URL and the component's key, with no trial or registration.
'   Designer               drops a ThumbnailCreator on a form at design time.
'   Designer register      adds a ThumbnailCreator and runs its designer's verb
'                          "Component Registration".
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports Microsoft.Win32

Module Designer

    <STAThread()> _
    Sub Main(ByVal args() As String)
        Dim controlType As Type = GetType(RalsaVex.ThumbnailCreator)
        If args.Length = 2 AndAlso args(0) = "install" Then
            Dim regVal As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\RalsaVex")
            regVal.SetValue("URL", args(1))
            regVal = regVal.CreateSubKey("Components\" & controlType.ToString)
            regVal.SetValue("Installed", Now.ToString("yyyy-MM-dd"))
            regVal.SetValue("Version", controlType.Assembly.GetName().Version.ToString)
            regVal.Close()
            Console.WriteLine("Installed " & controlType.ToString & ", licence server " & args(1))
            Return
        End If

        Dim surface As New DesignSurface(GetType(System.Windows.Forms.Form))
        Dim host As IDesignerHost = surface.GetService(GetType(IDesignerHost))
        If args.Length = 1 AndAlso args(0) = "register" Then
            Dim control As RalsaVex.ThumbnailCreator = host.CreateComponent(controlType)
            host.GetDesigner(control).Verbs(0).Invoke()
            Console.WriteLine("GotLicense " & control.GotLicense)
        Else
            LicenseManager.CurrentContext = New DesigntimeLicenseContext
            Try
                host.CreateComponent(controlType)
                Console.WriteLine("Licence granted for " & controlType.ToString)
            Catch ex As Reflection.TargetInvocationException When TypeOf ex.InnerException Is LicenseException
                Console.WriteLine(ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
            End Try
        End If
    End Sub

End Module
