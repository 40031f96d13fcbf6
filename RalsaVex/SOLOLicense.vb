' Provides licensing for the thumbnail control. LicenseManager consults SOLOLicenseProvider, which
' runs SOLORegister.CheckRegistration only at design time. That check reads the product's registry
' key, compares stored identifiers with this machine's processor ids and a hash, checks a marker
' file in the system directory, and may show the RLRegister dialog to register or start a trial.
' The AppDomain entry "lic" is shared with the designer verb: "True" suppresses repeat dialogs,
' and an empty value brings them back. GetComputerID caches processor ids under "CPUId", so WMI is
' queried only once per domain.
Imports System
Imports System.ComponentModel

Friend Class SOLOLicenseProvider
    Inherits LicenseProvider

    ''' <summary>
    ''' A minimal license handed back to LicenseManager; it holds no resources, and its key is the
    ''' licensed type's full name.
    ''' </summary>
    Private Class SoloLicense
        Inherits License
        Private owner As SOLOLicenseProvider
        Private type As Type

        Public Sub New(ByVal owner As SOLOLicenseProvider, ByVal type As Type)
            Me.owner = owner
            Me.type = type
        End Sub

        Public Overrides Sub Dispose()
            ' Nothing to do
        End Sub

        Public Overrides ReadOnly Property LicenseKey() As String
            Get
                Return type.FullName
            End Get
        End Property
    End Class

    ' Provider members

    Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean) As License
        ' A fresh checker is made per call, and its regChecked flag is seeded from the shared
        ' "lic" entry.
        Dim Registered As New SOLORegister
        Registered.instance = instance
        Try
            If context.UsageMode = LicenseUsageMode.Designtime Then
                ' Any value other than "True", including an absent entry, leaves regChecked False,
                ' so the dialogs may appear.
                If AppDomain.CurrentDomain.GetData("lic") = "True" Then
                    Registered.regChecked = True
                Else
                    Registered.regChecked = False
                End If
                Dim iv As SOLORegister.RegDetails
                iv = Registered.CheckRegistration(type, SOLORegister.prodType.Component)
                If Not (Registered.Allow) Then
                    AppDomain.CurrentDomain.SetData("lic", "")
                    If (allowExceptions) Then
                        ' The Catch below also catches this exception, so the caller gets Nothing
                        ' after a message box instead of the exception.
                        Throw New LicenseException(type, instance)
                    Else
                        Return Nothing
                    End If
                Else    ' Registration details checked, so no need
                    ' Recording success lets later design-time checks in this AppDomain skip the
                    ' registration dialogs.
                    AppDomain.CurrentDomain.SetData("lic", "True")
                End If
            End If
            ' Reached at run time with no check at all, and at design time only after a successful
            ' check.
            Return New SoloLicense(Me, type)
        Catch ex As Exception
            MsgBox(ex.Message & Chr(13) & "A license to use this control has not been granted. The following error has been returned:" & Chr(13) & Chr(13) & Registered.ErrorMsg, MsgBoxStyle.Exclamation, "RalsaVex Licensing")
            Return Nothing
        End Try
    End Function
End Class

''' <summary>
''' Registry values live under HKLM\SOFTWARE\RalsaVex\&lt;product type&gt;\&lt;type full
''' name&gt;. Callers read Allow, and on failure ErrorMsg.
''' </summary>
Friend Class SOLORegister
    ''' <summary>
    ''' Only the fields read from the registry below are filled; OrderNo and ProductId keep their
    ''' defaults.
    ''' </summary>
    Structure RegDetails
        Dim OrderNo As String
        Dim Installed As String
        Dim ProductId As Integer
        Dim TrialGUID As String
        Dim RegHash As String
        Dim RegGUID As String
        Dim Registered As String
        Dim Version As String
        Dim ItemId As String
    End Structure
    Public Enum prodType
        Component
        Software
        Other
    End Enum
    Private regLocal As Microsoft.Win32.RegistryKey
    Private regVal As Microsoft.Win32.RegistryKey
    Private prodTypeName As String
    Private regDet As New RegDetails
    Public ErrorMsg As String
    Public Allow As Boolean
    Public instance As Object
    ''' <summary>
    ''' When True, the dialogs are skipped, and an expired trial then fails without setting an error
    ''' message of its own.
    ''' </summary>
    Public regChecked As Boolean

    ''' <summary>
    ''' Runs checks in a fixed order and ends at one of two labels: Allowed sets Allow and returns
    ''' the details, ReturnError clears Allow and returns Nothing. A non-empty RegGUID means a full
    ''' registration. A TrialGUID together with RegHash means a trial. Empty TrialGUID, RegHash and
    ''' ItemId means first use, which opens the trial dialog. Any other mix of values falls through
    ''' to error (10).
    ''' </summary>
    Public Function CheckRegistration(ByVal type As Type, ByVal ProductType As prodType) As RegDetails
        Dim daysLeft As Integer
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Try
            Select Case ProductType
                Case prodType.Component
                    prodTypeName = "Components"
                Case prodType.Software
                    prodTypeName = "Software"
                Case prodType.Other
                    prodTypeName = "Other"
            End Select

            regLocal = Microsoft.Win32.Registry.LocalMachine
            ' The key is opened writable. A missing key is reported as missing installation data
            ' rather than raised as an exception.
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & type.ToString, True)
            If regVal Is Nothing Then
                ErrorMsg = "Unable to find the installation data, please try again or re-install the software if the problem continues."
                GoTo ReturnError
            End If
            ' The empty-string defaults make absent values read as "" in the tests below.
            regDet.TrialGUID = regVal.GetValue("TrialGUID", "")
            regDet.RegGUID = regVal.GetValue("RegGUID", "")
            regDet.RegHash = regVal.GetValue("RegHash", "")
            regDet.Installed = regVal.GetValue("Installed", "")
            regDet.Registered = regVal.GetValue("Registered", "")
            regDet.Version = regVal.GetValue("Version", "")
            regDet.ItemId = regVal.GetValue("ItemId", "")

            Dim ComputerId As String
            ' The stored ItemId must equal this id exactly on both the registered path and the
            ' trial path.
            If Not (GetComputerID(ComputerId)) Then
                ErrorMsg = "Could not check the installation Id."
                GoTo ReturnError
            End If

            If regDet.RegGUID <> "" And regDet.RegHash = "" Then
                ErrorMsg = "Registration GUID has been tampered with"
                GoTo ReturnError
            End If

            If regDet.RegGUID <> "" Then
                ' A malformed GUID throws FormatException, which the outer handler reports as a
                ' "System error".
                Dim givenByRegFile As New Guid(regDet.RegGUID)
                Dim byteARR() As Byte = givenByRegFile.ToByteArray()
                Dim hashResult As String

                ' The count argument is Length - 1, so the hash covers the first 15 of the GUID's
                ' 16 bytes. The Base64 of that MD5 digest must equal the stored RegHash.
                hashResult = Convert.ToBase64String(MD5.ComputeHash(byteARR, 0, byteARR.Length - 1))
                If hashResult <> regDet.RegHash Then
                    ErrorMsg = "Registration GUID does not match"
                    GoTo ReturnError
                End If

                If regDet.ItemId = "" Or regDet.ItemId <> ComputerId Then
                    ErrorMsg = "Installation has been tampered with"
                    GoTo ReturnError
                End If

                ' The marker file must exist and have Chr(27) as its third character (Mid is
                ' 1-based). The same test is repeated on every path that reaches Allowed.
                If Not System.IO.File.Exists(System.Environment.SystemDirectory & "\" & "sysctlss.ini") Then
                    ErrorMsg = "(1) Registration system has been tampered with"
                    GoTo ReturnError
                End If

                Dim f As New System.IO.StreamReader(System.Environment.SystemDirectory & "\" & "sysctlss.ini")
                Dim fileContents As String

                fileContents = f.ReadToEnd()
                f.Close()
                If Mid(fileContents, 3, 1) <> Chr(27) Then
                    ErrorMsg = "(2) Registration system has been tampered with"
                    GoTo ReturnError
                End If
                GoTo Allowed
            End If

            If regDet.TrialGUID <> "" And regDet.RegHash <> "" Then

                ' Check install id
                If regDet.ItemId = "" Or regDet.ItemId <> ComputerId Then
                    ErrorMsg = "Installation has been tampered with"
                    GoTo ReturnError
                End If

                ' A False result with daysLeft at the sentinel -100000 means the trial start is
                ' missing, unreadable or before the cutoff, not just expired.
                If Not (CheckTrialValid(type, daysLeft)) Then   ' Indicates that the trial license has expired or GUID is invalid

                    If daysLeft = -100000 Then      ' GUID invalid
                        ErrorMsg = "(3) Registration system has been tampered with"
                        GoTo ReturnError
                    End If

                    If Not System.IO.File.Exists(System.Environment.SystemDirectory & "\" & "sysctlss.ini") Then
                        ErrorMsg = "(4) Registration system has been tampered with"
                        GoTo ReturnError
                    End If

                    Dim f As New System.IO.StreamReader(System.Environment.SystemDirectory & "\" & "sysctlss.ini")
                    Dim fileContents As String

                    fileContents = f.ReadToEnd()
                    f.Close()
                    If Mid(fileContents, 3, 1) <> Chr(27) Then
                        ErrorMsg = "(5) Registration system has been tampered with"
                        GoTo ReturnError
                    End If

                    ' An expired trial is rescued only by a full-version registration through the
                    ' dialog; any other outcome fails with the dialog's message.
                    If Not regChecked Then                          ' Stops the message box appearing twice.
                        Dim trialSys As New RLRegister
                        trialSys.Title = "Solo Registration - " & type.ToString
                        trialSys.Type = type
                        trialSys.ProductType = ProductType
                        trialSys.GUIDNeeded = RLRegister.GUIDType.TrialExpired
                        trialSys.daysLeft = daysLeft

                        If (trialSys.ShowDialog() = DialogResult.OK) Then
                            If (trialSys.Registered And trialSys.RegisterType = RLRegister.GUIDType.FullVersion) Then
                                GoTo Allowed
                            Else
                                ErrorMsg = trialSys.Message
                                GoTo ReturnError
                            End If
                        Else
                            ErrorMsg = trialSys.Message
                            GoTo ReturnError
                        End If
                    Else
                        GoTo ReturnError
                    End If
                Else                                        ' Valid trial
                    If Not System.IO.File.Exists(System.Environment.SystemDirectory & "\" & "sysctlss.ini") Then
                        ErrorMsg = "(6) Registration system has been tampered with"
                        GoTo ReturnError
                    End If

                    Dim f As New System.IO.StreamReader(System.Environment.SystemDirectory & "\" & "sysctlss.ini")
                    Dim fileContents As String

                    fileContents = f.ReadToEnd()
                    f.Close()


                    If Mid(fileContents, 3, 1) <> Chr(27) Then
                        ErrorMsg = "(7) Registration system has been tampered with"
                        GoTo ReturnError
                    End If
                    ' During a valid trial the dialog offers full registration, but use is allowed
                    ' whatever the user chooses.
                    If Not regChecked Then                          ' Stops the message box appearing twice.
                        Dim trialSys As New RLRegister
                        trialSys.Title = "Solo Registration - " & type.ToString
                        trialSys.Type = type
                        trialSys.ProductType = ProductType
                        trialSys.GUIDNeeded = RLRegister.GUIDType.FullVersion
                        trialSys.daysLeft = daysLeft
                        trialSys.ShowDialog()
                        If Not (trialSys.Registered) And trialSys.ShowMsg Then
                            MsgBox(trialSys.Message & Chr(13) & Chr(13) & "You may continue to use this component because you are still within the valid trial period.", MsgBoxStyle.Information, "RalsaVex")
                        End If
                    End If
                    GoTo Allowed
                End If
            End If

            ' First use: nothing is stored yet, so the dialog must record a trial or full
            ' registration before the marker check can allow use.
            If regDet.TrialGUID = "" And regDet.RegHash = "" And regDet.ItemId = "" Then
                Dim regSys As New RLRegister
                regSys.Title = "Solo Registration (Trial) - " & type.ToString
                regSys.Type = type
                regSys.ProductType = ProductType
                regSys.GUIDNeeded = RLRegister.GUIDType.TrialVersion
                ' daysLeft is still 0 here because CheckTrialValid has not run on this path.
                regSys.daysLeft = daysLeft

                If regSys.ShowDialog() = DialogResult.OK Then
                    If (regSys.Registered And (regSys.RegisterType = RLRegister.GUIDType.TrialVersion Or regSys.RegisterType = RLRegister.GUIDType.FullVersion)) Then
                        If Not System.IO.File.Exists(System.Environment.SystemDirectory & "\" & "sysctlss.ini") Then
                            ErrorMsg = "(8) Registration system has been tampered with"
                            GoTo ReturnError
                        End If

                        Dim f As New System.IO.StreamReader(System.Environment.SystemDirectory & "\" & "sysctlss.ini")
                        Dim fileContents As String

                        fileContents = f.ReadToEnd()
                        f.Close()

                        If Mid(fileContents, 3, 1) <> Chr(27) Then
                            ErrorMsg = "(9) Registration system has been tampered with"
                            GoTo ReturnError
                        End If
                        GoTo Allowed
                    Else
                        ErrorMsg = regSys.Message
                        GoTo ReturnError
                    End If
                Else
                    ErrorMsg = regSys.Message & Chr(13) & Chr(13) & "You have not registered this component for a Trial."
                    GoTo ReturnError
                End If
            End If

            ' Reached when the stored values match none of the cases above, for example an ItemId
            ' with no TrialGUID or RegHash.
            ErrorMsg = "(10) Registration system has been tampered with"

        Catch ex As Exception
            ' Any exception, including one thrown by a dialog or a file read, ends as an error
            ' carrying the exception text.
            ErrorMsg = "System error: " & ex.Message
        End Try
        GoTo ReturnError

Allowed:
        Allow = True
        Return regDet
ReturnError:
        Allow = False
        Return Nothing
    End Function

    ''' <summary>
    ''' Decodes TrialStart and rejects a missing or too-early date with the sentinel -100000.
    ''' Otherwise it returns True when at most 30 whole days have passed, leaving the remaining days
    ''' in daysLeft. Example: a start 12 days ago gives DateDiff 12, True and daysLeft 18; a start
    ''' 31 days ago gives False and daysLeft -1.
    ''' </summary>
    Public Function CheckTrialValid(ByVal type As Type, ByRef daysLeft As Integer) As Boolean
        Try
            Dim trialStart As Date

            regLocal = Microsoft.Win32.Registry.LocalMachine
            ' Depends on prodTypeName, which CheckRegistration sets. A missing key makes GetValue
            ' throw, and the handler turns that into the sentinel.
            regVal = regLocal.OpenSubKey("SOFTWARE\RalsaVex\" & prodTypeName & "\" & type.ToString, True)
            trialStart = Convert.ToDateTime(DecodeDate(regVal.GetValue("TrialStart", "")))

            ' Comparing with Nothing tests for Date's default value, which DecodeDate returns for
            ' an empty string.
            If trialStart = Nothing Or trialStart < Convert.ToDateTime("01/10/2005") Then
                daysLeft = -100000
                Return False
            End If

            daysLeft = DateDiff(DateInterval.Day, trialStart, Now())
            If daysLeft > 30 Then
                CheckTrialValid = False
            Else
                CheckTrialValid = True
            End If
            daysLeft = 30 - daysLeft
            regLocal.Close()
            regVal.Close()

        Catch ex As Exception
            daysLeft = -100000
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses EncodeDate: it divides the stored number by 367 with rounding and adds that many
    ''' seconds to the fixed base time. For example, "3670" decodes to 10 seconds after the base.
    ''' </summary>
    Public Function DecodeDate(ByVal s As String) As Date
        If s = "" Then
            Return Nothing
        End If
        Dim dateAsNumber As Long
        ' Non-numeric text makes Convert.ToInt64 throw; inside CheckTrialValid that becomes the
        ' sentinel.
        dateAsNumber = CLng(Convert.ToInt64(s) / 367)
        Return Convert.ToDateTime("13 May 1942 20:38:47").AddSeconds(dateAsNumber)
    End Function

    ''' <summary>
    ''' Takes the whole seconds from the fixed base time to d, multiplies by 367 and returns decimal
    ''' text. For example, 10 seconds after the base encodes as "3670", which DecodeDate maps back
    ''' exactly.
    ''' </summary>
    Public Function EncodeDate(ByVal d As Date) As String
        Dim dateAsNumber As Long
        dateAsNumber = DateDiff(DateInterval.Second, Convert.ToDateTime("13 May 1942 20:38:47"), d)
        dateAsNumber = dateAsNumber * 367
        Return dateAsNumber.ToString
    End Function

    ''' <summary>
    ''' Builds a comma-joined list of processor ids from WMI and caches it in the "CPUId" AppDomain
    ''' entry, so later calls return the cached string. The macAddresses argument is only ever
    ''' cleared, on failure.
    ''' </summary>
    Public Function GetComputerID(ByRef CPUId As String, Optional ByRef macAddresses As String = "") As Boolean
        Try
            ' Concatenating with "" turns an absent entry into an empty string.
            CPUId = "" & AppDomain.CurrentDomain.GetData("CPUId")
            If CPUId <> "" Then
                Return True
            End If
            Dim mo As System.Management.ManagementObject
            Dim mbsList As System.Management.ManagementObjectSearcher
            mbsList = New System.Management.ManagementObjectSearcher("SELECT * FROM Win32_Processor")
            Dim mbList As System.Management.ManagementObjectCollection = mbsList.Get()
            For Each mo In mbList
                CPUId = CPUId + (mo("ProcessorId") & ",")
            Next
            ' If WMI returns no processors, the length here is -2, Mid throws, and the method
            ' returns False.
            CPUId = Mid(CPUId, 1, CPUId.Length - 2)
            AppDomain.CurrentDomain.SetData("CPUId", CPUId)
        Catch ex As Exception
            CPUId = ""
            macAddresses = ""
            Return False
        End Try

        Return True
    End Function
End Class
