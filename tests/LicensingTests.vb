Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32

' The design-time licensing. Each test writes installation data, which the check refuses,
' for its own class, and removes the keys it wrote. Paths that end in a MsgBox are left to a run
' by hand (README).
Public Class LicensingTests
    Implements IDisposable

    ''' <summary>
    ''' Everything lives under HKEY_LOCAL_MACHINE, so these tests need rights to write there.
    ''' </summary>
    Private Const Product As String = "SOFTWARE\RalsaVex"
    ''' <summary>
    ''' Shared, so it outlives the per-test instances and the server starts only once per run.
    ''' </summary>
    Private Shared serverUrl As String
    ''' <summary>
    ''' ToString gives the namespace-qualified type name, the component key that the tests expect
    ''' the registration code to read for GetType(LicensingTests).
    ''' </summary>
    Private ReadOnly keyPath As String = Product & "\Components\" & GetType(LicensingTests).ToString
    ''' <summary>
    ''' Both values are read when the instance is built, before any test writes, so Dispose can put
    ''' things back.
    ''' </summary>
    Private ReadOnly hadProduct As Boolean = Registry.LocalMachine.OpenSubKey(Product) IsNot Nothing
    Private ReadOnly oldUrl As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\" & Product, "URL", Nothing)
    Private ReadOnly register As New SOLORegister

    Public Sub Dispose() Implements IDisposable.Dispose
        ' If the product key did not exist before, everything under it came from the test and the
        ' whole tree goes.
        If Not hadProduct Then
            Registry.LocalMachine.DeleteSubKeyTree(Product, False)
            Return
        End If
        Registry.LocalMachine.DeleteSubKeyTree(keyPath, False)
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(Product, True)
            ' The URL is restored or removed because UseLicenceServer overwrites it.
            If oldUrl Is Nothing Then key.DeleteValue("URL", False) Else key.SetValue("URL", oldUrl)
        End Using
    End Sub

    ' Writes name, value pairs into this class's component key.
    Private Sub Install(ByVal ParamArray values() As String)
        ' CreateSubKey also opens an existing key, and SetValue replaces equal names, so later
        ' calls change single values and keep the earlier ones; the arguments come as name, value
        ' pairs.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(keyPath)
            For i As Integer = 0 To values.Length - 1 Step 2
                key.SetValue(values(i), values(i + 1))
            Next
        End Using
    End Sub

    Private Function Refusal(Optional ByVal regChecked As Boolean = False) As String
        ' Every caller also asserts the refusal, since the helper checks Allow itself.
        register.regChecked = regChecked
        register.CheckRegistration(GetType(LicensingTests), SOLORegister.prodType.Component)
        Assert.False(register.Allow)
        Return register.ErrorMsg
    End Function

    ' Starts the licence server stand-in once, on a free loopback port, and points the
    ' installation's URL at it.
    Private Sub UseLicenceServer()
        If serverUrl Is Nothing Then
            ' Binding to port 0 lets the system pick a free port; the probe is stopped so the
            ' server can bind it.
            Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim url As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
            ' A background thread does not keep the test process alive when the run ends.
            Call New Thread(Sub() LicenceServer.LicenceServer.Main({url})) With {.IsBackground = True}.Start()
            ' Polls up to 50 times, 100 ms apart, about five seconds, and goes on even if no
            ' request succeeds.
            For attempt As Integer = 1 To 50
                Try
                    Call New WebClient().DownloadString(url)
                    Exit For
                Catch ex As WebException
                    Thread.Sleep(100)
                End Try
            Next
            serverUrl = url
        End If
        ' Set on every call because Dispose restores or removes the URL after each test.
        Registry.LocalMachine.CreateSubKey(Product).SetValue("URL", serverUrl)
    End Sub

    Private Function ShowRegistration(ByVal needed As RLRegister.GUIDType) As RLRegister
        Dim dialog As New RLRegister With {.Type = GetType(LicensingTests), .ProductType = RLRegister.prodType.Component, .GUIDNeeded = needed}
        ' Show is not modal, so the test can click buttons without blocking.
        dialog.Show()
        Return dialog
    End Function

    <Fact>
    Public Sub RunTimeCreationIsAlwaysGrantedALicence()
        ' Outside the designer the licence context is run time, and Validate returns a licence
        ' instead of throwing.
        Assert.Equal("RalsaVex.ThumbnailCreator", LicenseManager.Validate(GetType(ThumbnailCreator), Me).LicenseKey)
    End Sub

    <Fact>
    Public Sub CheckRegistrationRefusesMissingOrTamperedRegistrations()
        ' Each Install adds to the key, so the three checks build one state on the next: no key, a
        ' GUID with no hash, then a wrong hash.
        Assert.StartsWith("Unable to find the installation data", Refusal())
        Install("RegGUID", Guid.NewGuid().ToString())
        Assert.Equal("Registration GUID has been tampered with", Refusal())
        Install("RegHash", "not its hash")
        Assert.Equal("Registration GUID does not match", Refusal())
    End Sub

    <Fact>
    Public Sub CheckRegistrationRefusesTrialsOfAnotherMachineWithoutStartOrExpired()
        Dim thisMachine As String = Nothing
        Assert.True(register.GetComputerID(thisMachine))
        ' A trial whose ItemId is not this machine's ID.
        Install("TrialGUID", Guid.NewGuid().ToString(), "RegHash", "hash", "ItemId", "another machine")
        Assert.Equal("Installation has been tampered with", Refusal())
        ' With the right machine but no TrialStart the message changes to (3); a start 31 days
        ' back with regChecked set gives (4).
        Install("ItemId", thisMachine)
        Assert.Equal("(3) Registration system has been tampered with", Refusal())
        Install("TrialStart", register.EncodeDate(Now.AddDays(-31)))
        Assert.Equal("(4) Registration system has been tampered with", Refusal(regChecked:=True))
    End Sub

    <Fact>
    Public Sub TrialIsValidThroughItsThirtiethDay()
        ' A start 30 days and 5 seconds back is still valid with 0 days left; 31 days and 5
        ' seconds back is refused with -1.
        Install("TrialGUID", Guid.NewGuid().ToString(), "RegHash", "hash", "ItemId", "another machine", _
                "TrialStart", register.EncodeDate(Now.AddDays(-30).AddSeconds(-5)))
        ' CheckTrialValid is called only after CheckRegistration has run over the same data.
        Refusal()
        Dim daysLeft As Integer
        Assert.True(register.CheckTrialValid(GetType(LicensingTests), daysLeft))
        Assert.Equal(0, daysLeft)
        Install("TrialStart", register.EncodeDate(Now.AddDays(-31).AddSeconds(-5)))
        Assert.False(register.CheckTrialValid(GetType(LicensingTests), daysLeft))
        Assert.Equal(-1, daysLeft)

        Dim d As New Date(2026, 12, 14, 17, 30, 15)
        ' A date with non-zero hours, minutes and seconds must come back unchanged, so EncodeDate
        ' keeps time to the second.
        Assert.Equal(d, register.DecodeDate(register.EncodeDate(d)))
    End Sub

    <Fact>
    Public Sub GetTrialRegistrationIsRefusedByTheLicenceServer()
        UseLicenceServer()
        Install("Installed", "2026-12-14")
        Dim dialog As RLRegister = ShowRegistration(RLRegister.GUIDType.TrialVersion)

        dialog.bGetTrial.PerformClick()

        Assert.False(dialog.Registered)
        Assert.Contains("Request of type T refused", dialog.Message)
        ' A refused request writes no TrialGUID; OpenSubKey finds the key because Install created
        ' it.
        Assert.Null(Registry.LocalMachine.OpenSubKey(keyPath).GetValue("TrialGUID"))
    End Sub

    <Fact>
    Public Sub CancelLeavesTheControlUnregistered()
        ' Cancel needs no server, so no URL is set.
        Dim dialog As RLRegister = ShowRegistration(RLRegister.GUIDType.TrialVersion)

        dialog.bCancel.PerformClick()

        Assert.False(dialog.Registered)
        Assert.Equal("User cancelled without registering the control.", dialog.Message)
    End Sub

    <Fact>
    Public Sub GetRegistrationNumberForAnExpiredTrialIsRefusedByTheLicenceServer()
        UseLicenceServer()
        Install("TrialGUID", Guid.NewGuid().ToString(), "RegHash", "hash", "ItemId", "another machine")
        Dim dialog As RLRegister = ShowRegistration(RLRegister.GUIDType.TrialExpired)

        dialog.bGetReg.PerformClick()

        Assert.False(dialog.Registered)
        Assert.Contains("Request of type R refused", dialog.Message)
        ' The refused request leaves no RegGUID behind.
        Assert.Null(Registry.LocalMachine.OpenSubKey(keyPath).GetValue("RegGUID"))
    End Sub

    <Fact>
    Public Sub TheDesignerOffersComponentRegistration()
        Dim host As IDesignerHost = New DesignSurface(GetType(Form)).GetService(GetType(IDesignerHost))
        ' Creating the control in a design surface gives it a designer, whose first verb is
        ' checked.
        Dim control As IComponent = host.CreateComponent(GetType(ThumbnailCreator))
        Assert.Equal("Component Registration", host.GetDesigner(control).Verbs(0).Text)
    End Sub
End Class
