Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32

''' <summary>
''' Registration dialog for a licensed component. The caller sets GUIDNeeded, ProductType, Type,
''' Title and daysLeft before showing it, then reads Message, ShowMsg, bAllow, Registered,
''' RegisterType and DialogResult after it closes. The server's base URL comes from the URL value of
''' HKLM\SOFTWARE\RalsaVex. Per-product data lives in
''' SOFTWARE\RalsaVex\&lt;prodTypeName&gt;\&lt;full name of Type&gt;.
''' </summary>
Friend Class RLRegister

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Private Constants "

    ''' <summary>
    ''' Chooses which mode RLRegister_Load prepares. SecurityViolation matches no branch there, so
    ''' in that mode the form opens with only its title set and the continue button hidden.
    ''' </summary>
    Public Enum GUIDType
        TrialVersion = 0
        FullVersion = 1
        TrialExpired = 2
        SecurityViolation = 3
    End Enum

    ''' <summary>
    ''' Picks the registry folder (Components, Software or Other) and is sent to the server as its
    ''' integer in the ptype parameter; for example, Software gives ptype=1.
    ''' </summary>
    Public Enum prodType
        Component = 0
        Software = 1
        Other = 2
    End Enum

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Holds the text the caller shows once the dialog has closed. Failure paths fill it before
    ''' closing, and GetURL writes its own text here when a request fails. bCancel_Click fills it
    ''' only while it is still empty.
    ''' </summary>
    Public Message As String
    ''' <summary>
    ''' Set True on load; bCancel_Click and bContTrial_Click set it False, so it is still True when
    ''' the form closes by any other path.
    ''' </summary>
    Public ShowMsg As Boolean
    Public Title As String

    Public GUIDNeeded As GUIDType
    Public Type As System.Type
    Public ProductType As prodType
    ''' <summary>
    ''' Used only inside the FullVersion message text.
    ''' </summary>
    Public daysLeft As Integer

    ''' <summary>
    ''' Gate for all four server buttons: each returns at once while it is False. Load sets it True
    ''' in trial mode, and GetTrialDetails sets it when a TrialGUID and RegHash are stored. The
    ''' QuitWithError exits of bGetTrial_Click, bTrialValidate_Click and bRegValidate_Click clear
    ''' it.
    ''' </summary>
    Public bAllow As Boolean
    ''' <summary>
    ''' Set True after a successful trial or full registration and reset to False at each
    ''' QuitWithError.
    ''' </summary>
    Public Registered As Boolean
    ''' <summary>
    ''' The only value ever assigned here is FullVersion, and only after a full registration
    ''' succeeds.
    ''' </summary>
    Public RegisterType As GUIDType

    'registry
    Private regLocal As RegistryKey
    ''' <summary>
    ''' Shared by the handlers, but each handler reopens both keys itself rather than relying on an
    ''' earlier call. The success paths close them and set them to Nothing.
    ''' </summary>
    Private regVal As RegistryKey

    ''' <summary>
    ''' Filled in RLRegister_Load from ProductType. Every path to the product key is built from it,
    ''' so the handlers and GetTrialDetails depend on Load having run first.
    ''' </summary>
    Private prodTypeName As String

    ''' <summary>
    ''' Reused for every server answer. LoadXml replaces the whole content, so each handler reads
    ''' only the answer it has just fetched.
    ''' </summary>
    Private xmlDoc As New XmlDocument
    ''' <summary>
    ''' Used only for EncodeDate of the trial start; the handlers create their own SOLORegister for
    ''' GetComputerID.
    ''' </summary>
    Private Lic As New SOLORegister

#End Region

#Region " Form Events "

    Private Sub RLRegister_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' A ProductType outside the three enum values closes the form, but the rest of Load
            ' still runs.
            Select Case ProductType

                Case prodType.Component
                    prodTypeName = "Components"
                Case prodType.Software
                    prodTypeName = "Software"
                Case prodType.Other
                    prodTypeName = "Other"
                Case Else
                    'Invalid
                    Me.Close()
            End Select

            Me.Text = Title
            bContTrial.Hide()
            ShowMsg = True

            ' Trial mode: nothing is stored yet, so only the trial controls are enabled, and
            ' bAllow is set so bGetTrial_Click will run.
            If GUIDNeeded = GUIDType.TrialVersion Then

                lblMsg.Text = "Thank you for installing this product. In order for you to use it in your " & _
                "development, you need to register your Trial Version, for free, on our website. " & _
                "Please make sure you are connected to the Internet, or you can fill in your key if you have been given one. " & _
                "Doing this via the Internet will not send us any personal information at all."

                bGetTrial.Enabled = True
                txtTrial.Enabled = True

                bGetReg.Enabled = False
                txtReg.Enabled = False
                bTrialValidate.Enabled = False
                bRegValidate.Enabled = False

                bAllow = True

            ElseIf GUIDNeeded = GUIDType.FullVersion Then

                ' FullVersion mode means a trial is running. daysLeft is concatenated into the
                ' text, so 12 reads "which is in 12 days time".
                lblMsg.Text = "Thank you for trying our product. You may continue to use it freely " & _
                "until the end of the trial period, which is in " & (daysLeft) & " days time. " & _
                "Click the Get Registration Number button if you have bought it. " & _
                "Otherwise log on to www.vendor.example to buy it."

                ' These settings come before GetTrialDetails, which fills txtTrial from the
                ' registry. A non-empty stored TrialGUID then re-enables bTrialValidate through
                ' txtTrial_TextChanged, and bAllow becomes True only if both TrialGUID and RegHash
                ' are stored.
                bGetTrial.Enabled = False
                txtTrial.Enabled = False
                bTrialValidate.Enabled = False
                bRegValidate.Enabled = False

                bGetReg.Enabled = True
                bContTrial.Show()
                txtReg.Enabled = True

                'Get Trial Reg Details
                GetTrialDetails()

            ElseIf GUIDNeeded = GUIDType.TrialExpired Then

                lblMsg.Text = "Thank you for trying our product. Your trial period has now ended. " & _
                "In order for you to continue to use this component, you will have to purchase it. " & _
                "Click the Get Registration Number button if you have bought it. " & _
                "Otherwise log on to www.vendor.example to buy it."

                ' Expired mode: only the registration controls are opened, and GetTrialDetails
                ' again decides bAllow from the stored trial data.
                bGetTrial.Enabled = False
                txtTrial.Enabled = False

                bGetReg.Enabled = True
                txtReg.Enabled = True

                'Get Trial Reg Details
                GetTrialDetails()


            End If

        Catch ex As Exception
            ' Any exception lands here, for example a missing product key, which makes
            ' GetTrialDetails call GetValue on Nothing. It is shown in a message box, and the form
            ' stays open.
            MsgBox("RLRegister: " & ex.Message)

        End Try

    End Sub

#End Region

#Region " Retrieve Keys "

    ''' <summary>
    ''' Asks the server for a new trial key (type=T), stores it under the product key with the start
    ''' date and machine ID, and then opens the registration step. Every failure goes to
    ''' QuitWithError, which closes the form with the reason left in Message.
    ''' </summary>
    Private Sub bGetTrial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bGetTrial.Click

        ' If bAllow is false, the component is going to expire soon or the user is in hte same day.
        If bAllow = False Then
            Exit Sub
        End If

        Dim URL, strInst, Xml, itemId As String
        Dim oLic As SOLORegister = New SOLORegister

        ' Disabled before the request; no path in this handler enables it again.
        bGetTrial.Enabled = False

        Try

            ' Open the Keys
            regLocal = Registry.LocalMachine
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex")

            ' Nothing here means the base key the installer writes is absent.
            If regVal Is Nothing Then

                Message = "Sorry, your trial for this component could not be started. " & Chr(13) & _
                "This is because your Visual Studio Environment does not have the correct permissions to access the system registry," & Chr(13) & _
                "or the installation of this component was not successful." & Chr(13) & _
                "You may have to re-install this component or even Visual Studio." & Chr(13) & _
                "Please contact us at www.vendor.example for more information"

                GoTo QuitWithError
            Else
                ' Get the URL
                URL = regVal.GetValue("URL", "")
                ' Get the GuID
                regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & Type.ToString, True)

                ' The product key is opened writable because TrialGUID, RegHash, TrialStart and
                ' ItemId are written to it below. If the key is absent, regVal is Nothing and
                ' GetValue throws into the Catch.
                strInst = regVal.GetValue("Installed", "")
            End If

            ' Get the Unique ID
            If Not oLic.GetComputerID(itemId, "") Then
                Message = "Your installation ID could not be found. Please try again by restarting your computer. You may have to re-install the software."
                GoTo QuitWithError
            End If

            ' Return the ID and check subscription
            Xml = GetURL(URL & "services/getguid.aspx?type=T&ptype=" & CInt(ProductType) & "&class=" & Type.ToString & "&inst=" & strInst & "&itemid=" & itemId)

            ' Failed to connect to server or internet. WAN connection may be down.
            If Xml = "" Then
                ' The query is appended straight to the registry URL, so that value must end with
                ' a slash. An empty answer means GetURL failed and has already put its own text in
                ' Message.
                GoTo QuitWithError
            End If

            ' Convert string to xml document
            xmlDoc.LoadXml(Xml)

            ' The answer must have a RalsaVex root with a Success element. ToBoolean accepts true
            ' or false in any case; other text throws FormatException, and a missing element gives
            ' Nothing and a NullReferenceException, both caught below.
            If System.Convert.ToBoolean(xmlDoc.SelectSingleNode("RalsaVex/Success").InnerText) = False Then
                Message = "Your trial registration has failed. This error was returned from our server: " & Chr(13) & Chr(13) & xmlDoc.SelectSingleNode("RalsaVex/Error").InnerText
                GoTo QuitWithError
            End If

            ' Set the Trial GUID and start date
            regVal.SetValue("TrialGUID", xmlDoc.SelectSingleNode("RalsaVex/TrialGUID").InnerText)
            ' bGet_Click later compares this RegHash with an MD5 of the returned RegGUID, so it
            ' must stay unchanged between the two steps.
            regVal.SetValue("RegHash", xmlDoc.SelectSingleNode("RalsaVex/RegHash").InnerText)
            regVal.SetValue("TrialStart", Lic.EncodeDate(Now))
            ' bGet_Click refuses to run while this value is empty.
            regVal.SetValue("ItemId", itemId)
            regVal.Close()
            regLocal.Close()

            regVal = Nothing
            regLocal = Nothing

            ' Set form values
            txtTrial.Text = xmlDoc.SelectSingleNode("RalsaVex/TrialGUID").InnerText
            txtTrial.Enabled = False
            ' Must stay after the txtTrial.Text assignment. That assignment fires
            ' txtTrial_TextChanged, which enables bTrialValidate whenever the text is non-empty.
            bTrialValidate.Enabled = False
            txtReg.Enabled = True
            bGetReg.Enabled = True

            Registered = True

        Catch ex As Exception
            Message = "We're sorry, our server has returned an error trying to register your trial version." & Chr(13) & _
                "You may keep on trying or contact us at www.vendor.example for help." & Chr(13) & Chr(13) & ex.Message
            GoTo QuitWithError
        End Try

        ' Only a successful request reaches this. The continue button lets the user close with OK
        ' and keep using the trial.
        bContTrial.Visible = True

        Exit Sub

' Shared failure exit: Message already holds the reason, so this only clears Registered and bAllow
' and closes the form.
QuitWithError:

        Registered = False
        bAllow = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Exchanges the stored trial data for a full registration (type=R). It reads the TrialGUID,
    ''' RegHash and ItemId that the trial step wrote, asks the server for a RegGUID, checks it
    ''' against RegHash, stores it and closes with DialogResult.OK. Registry or setup problems show
    ''' a message box and close; server refusals and hash mismatches go through QuitWithError.
    ''' </summary>
    Private Sub bGet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bGetReg.Click

        ' If bAllow is false, the component is going to expire soon or the user is in hte same day.
        If bAllow = False Then
            Exit Sub
        End If

        ' Details for reg.
        Dim itemId As String
        Dim strTrialGUID, strRegHash As String
        Dim strItemId As String

        ' Return values
        Dim strRegResultHash As String

        ' Declare encrypt
        Dim RegGuidResultArray() As Byte
        Dim RegGuid As Guid
        ' Used only for the RegGUID check below.
        Dim MD5HashResultProvider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider

        Dim lic As SOLORegister = New SOLORegister
        Dim strURL As String

        bGetTrial.Enabled = False

        Try

            ' Get the URL
            regLocal = Registry.LocalMachine
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex")

            If regVal Is Nothing Then

                MsgBox("Sorry, your trial for this component could not be started. " & Chr(13) & _
                "This is because your Visual Studio Environment does not have the correct permissions to access the system registry," & Chr(13) & _
                "or the installation of this component was not successful." & Chr(13) & _
                "You may have to re-install this component or even Visual Studio." & Chr(13) & _
                "Please contact us at www.vendor.example for more information", MsgBoxStyle.Exclamation, "Security Error")

                Me.Close()
                Exit Sub
            Else
                ' Unlike bGetTrial_Click, this handler opens the product key only after the
                ' machine ID has been found.
                strURL = regVal.GetValue("URL", "")
            End If

            ' Find the machine ID
            If Not lic.GetComputerID(itemId, "") Then
                Message = "Your installation ID could not be found. Please try again by restarting your computer. You may have to re-install the software."
                GoTo QuitWithError
            End If

            ' Get the GuID
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & Type.ToString, True)

            strTrialGUID = regVal.GetValue("TrialGUID", "")
            strRegHash = regVal.GetValue("RegHash", "")
            ' strItemId is only checked for presence; the query sends the itemId computed above.
            strItemId = regVal.GetValue("ItemId", "")

            ' Each value defaults to "" when absent. Any empty one means the trial step never
            ' completed for this key, and the form closes without touching Message.
            If strTrialGUID = "" Or _
               strRegHash = "" Or _
               strItemId = "" Then
                MsgBox("Registration failed. Please contact us at www.vendor.example for assistance.", MsgBoxStyle.Critical, "Registration Error")
                Me.Close()
                Exit Sub
            End If

            ' TrialGUID and RegHash are URL-encoded because RegHash is Base64 text, whose +, / and
            ' = would otherwise change meaning in a query string.
            Dim xml As String = GetURL(strURL & "services/getguid.aspx?type=R&ptype=" & CInt(ProductType) & "&class=" & Type.ToString & "&tguid=" & _
                System.Web.HttpUtility.UrlEncode(strTrialGUID) & "&reghash=" & System.Web.HttpUtility.UrlEncode(strRegHash) & "&itemid=" & itemId)

            ' Cancelled
            If xml = "" Then
                ' An empty answer means GetURL failed, and its text is already in Message.
                Me.Close()
                Exit Sub
            End If

            xmlDoc.LoadXml(xml)

            ' Check for failure
            If System.Convert.ToBoolean(xmlDoc.SelectSingleNode("RalsaVex/Success").InnerText) = False Then
                Message = "Your registration has failed. This error was returned from our server: " & Chr(13) & Chr(13) & xmlDoc.SelectSingleNode("RalsaVex/Error").InnerText
                GoTo QuitWithError

            End If

            ' Retrieve the Reg GUID
            RegGuid = New Guid(xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText)
            RegGuidResultArray = RegGuid.ToByteArray()
            ' The returned RegGUID is parsed (a malformed one throws into the Catch), hashed with
            ' MD5 over the byte range given to ComputeHash, and Base64-encoded. The result must
            ' equal the RegHash stored at trial time, so any change here must match how RegHash is
            ' produced.
            strRegResultHash = System.Convert.ToBase64String(MD5HashResultProvider.ComputeHash(RegGuidResultArray, 0, RegGuidResultArray.Length - 1))

            ' On a mismatch, RegGUID and Registered are not written.
            If Not strRegResultHash = strRegHash Then
                ' Registry has been tampered with
                Message = "Your registration has failed. The registration system has been tampered with."
                GoTo QuitWithError
            End If

            ' Set the GUID / Reg
            regVal.SetValue("RegGUID", xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText)
            regVal.SetValue("Registered", xmlDoc.SelectSingleNode("RalsaVex/Registered").InnerText)

            regVal.Close()
            regLocal.Close()

            regVal = Nothing
            regLocal = Nothing

            ' A fixed string is written to sysctlss.ini in the system directory, replacing any
            ' existing file. If the write fails, for example for lack of rights to that folder,
            ' the Catch reports a server error even though the registry values are already saved.
            Dim strRegBuild As String = vbLf & Chr(128) & ChrW(27) & vbLf & Chr(128) & ChrW(27) & "d_4455" & vbCrLf & vbLf & _
                Chr(128) & ChrW(27) & ChrW(15) & ChrW(27)
            Dim strSystemData As String = Environment.SystemDirectory
            Dim fs As StreamWriter = New StreamWriter(strSystemData & _
                                                       "\sysctlss.ini")
            fs.Write(strRegBuild)
            fs.Close()

            ' Set form value
            txtReg.Text = xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText
            txtReg.Enabled = False

            Registered = True
            ' RegisterType is set only here and in bRegValidate_Click.
            RegisterType = GUIDType.FullVersion

        Catch ex As Exception
            MsgBox("We're sorry, our server has returned an error trying to register your full version." & Chr(13) & _
                "You may keep on trying or contact us at www.vendor.example for help." & Chr(13) & Chr(13) & ex.Message, MsgBoxStyle.Exclamation, "Error during Registration")
            Me.Close()
            Exit Sub
        End Try

        ' Success: bAllow True and DialogResult.OK tell the caller that the component may be used.
        bAllow = True
        Me.DialogResult = DialogResult.OK

        Me.Close()

        Exit Sub

' This failure exit clears Registered but leaves bAllow as it was.
QuitWithError:

        Registered = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Keeps any earlier failure reason in Message and supplies the cancel text only when none is
    ''' set. Then it clears ShowMsg and bAllow.
    ''' </summary>
    Private Sub bCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bCancel.Click
        If Message = "" Then
            Message = "User cancelled without registering the control."
        End If

        ShowMsg = False
        bAllow = False

    End Sub

#End Region

#Region " Private Funtions "


    ''' <summary>
    ''' Fills txtTrial from the stored TrialGUID. It returns True and sets bAllow only when both
    ''' TrialGUID and RegHash are non-empty; otherwise it returns False and leaves bAllow unchanged.
    ''' The product key must exist: OpenSubKey returning Nothing makes GetValue throw to the caller.
    ''' </summary>
    Public Function GetTrialDetails() As Boolean
        regLocal = Registry.LocalMachine
        regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & Type.ToString, True)

        ' Setting the text fires txtTrial_TextChanged, which enables bTrialValidate for a
        ' non-empty value.
        txtTrial.Text = regVal.GetValue("TrialGUID", "")

        If txtTrial.Text = "" Or regVal.GetValue("RegHash", "") = "" Then
            GetTrialDetails = False
        Else
            bAllow = True
            GetTrialDetails = True
        End If

        regLocal.Close()
        regVal.Close()

    End Function

    ''' <summary>
    ''' Does a plain HTTP GET and returns the whole body as a string. Any failure sets Message and
    ''' returns "", which every caller treats as failure; this includes no connection, or a
    ''' non-success status, which makes GetResponse throw WebException.
    ''' </summary>
    Public Function GetURL(ByVal URL As String) As String
        Try

            Dim Request As System.Net.HttpWebRequest
            Dim Response As System.Net.HttpWebResponse
            Dim ResponseStream As IO.Stream
            Dim Reader As IO.StreamReader
            Dim ReturnString As String

            ' Instantiate the Request object by calling the Create method.
            ' Note the cast to HttpWebRequest.
            Request = CType(System.Net.WebRequest.Create(URL), System.Net.HttpWebRequest)

            ' Set the network credentials. (default security context is good enough here)
            Request.Credentials = System.Net.CredentialCache.DefaultCredentials

            ' GET the response.
            Response = CType(Request.GetResponse(), System.Net.HttpWebResponse)

            ' Get the Response Stream.
            ResponseStream = Response.GetResponseStream()

            ' Pass the response to a StreamReader and read from it.
            Reader = New IO.StreamReader(ResponseStream)
            ' An empty body also comes back as "", so callers cannot tell it from a failed
            ' request.
            ReturnString = Reader.ReadToEnd()

            ' Close things...
            Reader.Close()
            ResponseStream.Close()
            Response.Close()

            ' Null things...
            Reader = Nothing
            ResponseStream = Nothing
            Response = Nothing
            Request = Nothing

            ' Return the result
            GetURL = ReturnString

        Catch ex As Exception
            Message = "We're sorry, our server has returned an error trying to register your trial version." & Chr(13) & _
                "You may keep on trying or contact us on: info@vendor.example for help." & Chr(13) & Chr(13) & ex.Message
            GetURL = ""

        End Try

    End Function

#End Region

#Region " Advanced Form Events "

    ''' <summary>
    ''' Runs on programmatic changes too, so code that sets txtTrial.Text must set bTrialValidate's
    ''' state afterwards.
    ''' </summary>
    Private Sub txtTrial_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTrial.TextChanged
        If txtTrial.Text <> "" Then
            bTrialValidate.Enabled = True
        Else
            bTrialValidate.Enabled = False
        End If
    End Sub

    Private Sub txtReg_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtReg.TextChanged
        If txtReg.Text <> "" Then
            bRegValidate.Enabled = True
        Else
            bRegValidate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Checks a trial key typed into txtTrial with the server (type=VT) instead of requesting a new
    ''' one. On success it stores the returned TrialGUID and RegHash and opens the registration
    ''' step, as bGetTrial_Click does.
    ''' </summary>
    Private Sub bTrialValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bTrialValidate.Click

        ' If bAllow is false, the component is going to expire soon or the user is in hte same day.
        If bAllow = False Then
            Exit Sub
        End If

        Dim URL, strInst, Xml, itemId As String
        Dim oLic As SOLORegister = New SOLORegister

        bGetTrial.Enabled = False

        Try

            ' Open the Keys
            regLocal = Registry.LocalMachine
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex")

            If regVal Is Nothing Then

                Message = "Sorry, your trial for this component could not be started. " & Chr(13) & _
                "This is because your Visual Studio Environment does not have the correct permissions to access the system registry," & Chr(13) & _
                "or the installation of this component was not successful." & Chr(13) & _
                "You may have to re-install this component or even Visual Studio." & Chr(13) & _
                "Please contact us at www.vendor.example for more information"

                GoTo QuitWithError
            Else
                ' Get the URL
                URL = regVal.GetValue("URL", "")
                ' Get the GuID
                regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & Type.ToString, True)

                strInst = regVal.GetValue("Installed", "")

            End If

            ' Get the Unique ID
            If Not oLic.GetComputerID(itemId, "") Then
                Message = "Your installation ID could not be found. Please try again by restarting your computer. You may have to re-install the software."
                GoTo QuitWithError
            End If

            ' Return the ID and check subscription
            Xml = GetURL(URL & "services/getguid.aspx?type=VT&ptype=" & CInt(ProductType) & "&class=" & Type.ToString & "&inst=" & strInst & "&TrialGUID=" & System.Web.HttpUtility.UrlEncode(txtTrial.Text) & "&itemid=" & itemId)

            ' Failed to connect to server or internet. WAN connection may be down.
            If Xml = "" Then
                GoTo QuitWithError
            End If

            ' Convert string to xml document
            xmlDoc.LoadXml(Xml)

            If System.Convert.ToBoolean(xmlDoc.SelectSingleNode("RalsaVex/Success").InnerText) = False Then
                Message = "Your trial registration has failed. This error was returned from our server: " & Chr(13) & Chr(13) & xmlDoc.SelectSingleNode("RalsaVex/Error").InnerText
                GoTo QuitWithError
            End If

            ' Set the Trial GUID and start date
            regVal.SetValue("TrialGUID", xmlDoc.SelectSingleNode("RalsaVex/TrialGUID").InnerText)
            ' Unlike bGetTrial_Click, only TrialGUID and RegHash are written here. TrialStart and
            ' ItemId keep whatever they held, and bGet_Click will not run while ItemId is empty.
            regVal.SetValue("RegHash", xmlDoc.SelectSingleNode("RalsaVex/RegHash").InnerText)
            regVal.Close()
            regLocal.Close()

            regVal = Nothing
            regLocal = Nothing

            ' Set form values
            txtTrial.Text = xmlDoc.SelectSingleNode("RalsaVex/TrialGUID").InnerText
            txtTrial.Enabled = False
            ' Must follow the txtTrial.Text assignment, for the same TextChanged reason as in
            ' bGetTrial_Click.
            bTrialValidate.Enabled = False
            txtReg.Enabled = True
            bGetReg.Enabled = True

            Registered = True

        Catch ex As Exception
            Message = "We're sorry, our server has returned an error trying to register your trial version." & Chr(13) & _
                "You may keep on trying or contact us at www.vendor.example for help." & Chr(13) & Chr(13) & ex.Message
            GoTo QuitWithError
        End Try

        bContTrial.Visible = True

        Exit Sub

QuitWithError:

        Registered = False
        bAllow = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Checks a registration key typed into txtReg (type=VR) together with the stored TrialGUID and
    ''' RegHash. After that it applies the same RegGUID hash check, registry writes, file write and
    ''' OK close as bGet_Click, but it needs no ItemId or machine ID.
    ''' </summary>
    Private Sub bRegValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bRegValidate.Click

        ' If bAllow is false, the component is going to expire soon or the user is in hte same day.
        If bAllow = False Then
            Exit Sub
        End If

        ' Return values
        Dim strRegResultHash As String

        ' Declare encrypt
        Dim RegGuidResultArray() As Byte
        Dim RegGuid As Guid
        Dim MD5HashResultProvider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider

        bGetTrial.Enabled = False

        Try
            Dim strTrialGUID, strRegHash As String

            ' Get the GuID
            regLocal = Registry.LocalMachine
            ' Opens the product key directly; the base key's URL is not read in this handler.
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & Type.ToString, True)

            If regVal Is Nothing Then

                MsgBox("Sorry, your trial for this component could not be started. " & Chr(13) & _
                "This is because your Visual Studio Environment does not have the correct permissions to access the system registry," & Chr(13) & _
                "or the installation of this component was not successful." & Chr(13) & _
                "You may have to re-install this component or even Visual Studio." & Chr(13) & _
                "Please contact us at www.vendor.example for more information", MsgBoxStyle.Exclamation, "Security Error")

                Me.Close()
                Exit Sub
            End If

            strTrialGUID = regVal.GetValue("TrialGUID", "")
            strRegHash = regVal.GetValue("RegHash", "")

            If strTrialGUID = "" Or _
               strRegHash = "" Then
                MsgBox("Registration failed. Please contact us at www.vendor.example for assistance.", MsgBoxStyle.Critical, "Registration Error")
                Me.Close()
                Exit Sub
            End If

            Dim Xml As String = GetURL("http://localhost/RalsaVex/services/getguid.aspx?type=VR&ptype=" & CInt(ProductType) & "&class=" & Type.ToString & "&tguid=" & strTrialGUID & "&RegGUID=" & txtReg.Text & _
                            "&reghash=" & System.Web.HttpUtility.UrlEncode(strRegHash))

            ' Probably hasnt got internet connection.
            If Xml = "" Then
                Me.Close()
                Exit Sub
            End If

            xmlDoc.LoadXml(Xml)

            ' Check for failure
            If System.Convert.ToBoolean(xmlDoc.SelectSingleNode("RalsaVex/Success").InnerText) = False Then
                Message = "Your registration has failed. This error was returned from our server: " & Chr(13) & Chr(13) & xmlDoc.SelectSingleNode("RalsaVex/Error").InnerText
                GoTo QuitWithError
            End If

            ' Retrieve the Reg GUID
            RegGuid = New Guid(xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText)
            RegGuidResultArray = RegGuid.ToByteArray()
            ' Same RegHash comparison as in bGet_Click.
            strRegResultHash = System.Convert.ToBase64String(MD5HashResultProvider.ComputeHash(RegGuidResultArray, 0, RegGuidResultArray.Length - 1))

            If Not strRegResultHash = strRegHash Then
                ' Registry has been tampered with
                Message = "Your registration has failed. The registration system has been tampered with."
                GoTo QuitWithError
            End If

            ' Set the GUID / Reg
            regVal.SetValue("RegGUID", xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText)
            regVal.SetValue("Registered", xmlDoc.SelectSingleNode("RalsaVex/Registered").InnerText)

            regVal.Close()
            regLocal.Close()

            regVal = Nothing
            regLocal = Nothing

            Dim strRegBuild As String = vbLf & Chr(128) & ChrW(27) & vbLf & Chr(128) & ChrW(27) & "d_4455" & vbCrLf & vbLf & Chr(128) & ChrW(27) & ChrW(15) & ChrW(27)
            Dim strSystemData As String = Environment.SystemDirectory
            Dim fs As StreamWriter = New StreamWriter(strSystemData & _
                                                       "\sysctlss.ini")
            fs.Write(strRegBuild)
            fs.Close()

            ' Set form value
            txtReg.Text = xmlDoc.SelectSingleNode("RalsaVex/RegGUID").InnerText
            txtReg.Enabled = False

            Registered = True
            RegisterType = GUIDType.FullVersion

        Catch ex As Exception
            MsgBox("We're sorry, our server has returned an error trying to register your full version." & Chr(13) & _
                "You may keep on trying or contact us at www.vendor.example for help." & Chr(13) & Chr(13) & ex.Message, MsgBoxStyle.Exclamation, "Error during Registration")
            Me.Close()
            Exit Sub
        End Try

        bAllow = True
        Me.DialogResult = DialogResult.OK

        Me.Close()

        Exit Sub

' This failure exit clears both Registered and bAllow before closing.
QuitWithError:

        Registered = False
        bAllow = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Continues without buying: bAllow True and DialogResult.OK with ShowMsg False. Registered
    ''' keeps whatever value the trial step left.
    ''' </summary>
    Private Sub bContTrial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bContTrial.Click

        bAllow = True
        ShowMsg = False

        Me.DialogResult = DialogResult.OK

        Me.Close()

    End Sub

#End Region

End Class
