Imports System.IO

''' <summary>
''' Keeps named license records in one shared dictionary that is saved as a single encrypted file.
''' Registration and trial state are worked out from the record that GetLicense finds by lower-cased
''' name.
''' </summary>
Friend Class clsRegister
    ''' <summary>
    ''' Record name whose edition field is set from the server or decoded product string during
    ''' registration; GetHSEdition reads the same record.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Const HS_LIC_FILE As String = "hs3" '  THIS IS THE ID/PW file key, NOT the actually HS executable name
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Const HS_LIC_FILE_PRO As String = "hs3pro" ' THIS IS THE ID/PW file key, NOT the actually HS filename

    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Const HSPHONE_LIC_FILE As String = "hsphone" ' THIS IS THE ID/PW file key, NOT the actually HSPhone.exe filename

    ''' <summary>
    ''' These numbers equal the billing-cycle values DoRegisterInternet tests for (28 marks the
    ''' record registered, 29 restarts its trial), though that method compares against the literals.
    ''' </summary>
    Public Enum lic_types
        NORMAL = 28
        TRIAL = 29
    End Enum
    Friend Enum EXPIREMODE
        NONE = 1        ' does not expire
        DEMO = 2        ' features are disabled, but app still runs normally
        PERIODIC = 3    ' app is completely disabled after a certain time period
        SHAREWARE = 4   ' app is fully functional, but the registration screen comes up every once in a while
        EXECUTIONCOUNT = 5 'app completely disabled after the specific number of executions
    End Enum
    Private Enum USERSTRING
        AUTHOR = 2            ' registered version
        PASSWORD = 7      ' stores the password
    End Enum

    Private Enum USERNUMBER_OLD
        ALIAS_FILE_SUFFIX = 1   ' used by homenet alias files
        LICENSE_TYPE = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum
    Private Enum USERNUMBER
        NOT_USED = 1
        REGISTERED_COMPUTER_ID = 2
        LICENSEID = 3
        BIT_FLAGS = 4
        SESSIONCODE = 5
    End Enum

    Friend Enum OperationStatusValue
        OPER_OK = 1
        OPER_FAIL = 2
        OPER_BAD_LIC_FILE = 3
        OPER_WRONG_LIC_FILE = 4
    End Enum

    ''' <summary>
    ''' One license record, serialized inside the dictionary. dateCreated is the trial start used by
    ''' the trial-day checks, and registered = True makes GetRegistrationStatus return
    ''' REG_REGISTERED without looking at dates.
    ''' </summary>
    <Serializable()> <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Class license
        Public licenseName As String = ""
        Public dateCreated As Date = Now
        Public licenseID As Integer
        Public licensePassword As String = ""
        Public registered As Boolean
        Public edition As editions = editions.HS3STANDARD
        Public productName As String = ""
        Public isUserInfoRegistered As Boolean
    End Class

    ''' <summary>
    ''' Keys are always lower-cased license names. The dictionary stays Nothing until GetLicense
    ''' first triggers a load, and it is set back to Nothing for a moment when a load fails.
    ''' </summary>
    Shared allLicenses As Dictionary(Of String, license)

    Shared LicFileLocObj As New Object

    ''' <summary>
    ''' Holds the message of the last failed DoRegisterInternet call so callers can show it after
    ''' getting a non-zero code.
    ''' </summary>
    Friend Shared LastErrorString As String = ""

    ''' <summary>
    ''' Trial length used both by GetRegistrationStatus and by DaysLeftOnTrial.
    ''' </summary>
    Shared defautlTrialLengthDays As Integer = 30

    ''' <summary>
    ''' Writes the whole dictionary at once, so every change to a record reaches disk only when this
    ''' runs. Errors are logged and swallowed, so callers never learn that a save failed.
    ''' </summary>
    Private Shared Sub SaveLicenses()
        Try
            Dim sPath As String
            ' The folder is created only here; RestoreLicenses relies on a failed read to fall
            ' back to defaults.
            If Not Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ZTool") Then
                Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ZTool")
            End If
            sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ZTool\licenses.bin"
            Dim licensesStr As String = ""
            Dim licensesEncrypted As String
            SerializeObject(allLicenses, licensesStr)
            ' The key must be built from the same nine parts in the same order as in
            ' RestoreLicenses, or the saved file cannot be read back.
            licensesEncrypted = CryptoAPI.EncryptData(licensesStr, s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            File.WriteAllText(sPath, licensesEncrypted)
        Catch ex As Exception
            WriteMon("Error", "Saving licenses: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Nine parts joined in order s1 to s9 form the file encryption key. Changing any part or the
    ''' order makes an existing licenses.bin unreadable, and RestoreLicenses then replaces it with a
    ''' default.
    ''' </summary>
    Friend Shared s1 As String = "<key-part-1>"

    Friend Shared s2 As String = "<key-part-2>"

    Friend Shared s3 As String = "<key-part-3>"

    Friend Shared s4 As String = "<key-part-4>"

    Friend Shared s5 As String = "<key-part-5>"

    Friend Shared s6 As String = "<key-part-6>"

    Friend Shared s7 As String = "<key-part-7>"

    Friend Shared s8 As String = "<key-part-8>"

    Friend Shared s9 As String = "<key-part-9>"

    ''' <summary>
    ''' Loads licenses.bin, decrypts it and deserializes it into allLicenses. A missing file, a
    ''' failed decrypt or a failed deserialize all leave allLicenses as Nothing. That triggers a
    ''' fresh dictionary holding one unregistered "ztool" record, which is saved at once and
    ''' overwrites an unreadable file.
    ''' </summary>
    Public Shared Sub RestoreLicenses()
        Dim createDefault As Boolean
        Try
            Dim sPath As String
            sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ZTool\licenses.bin"
            ' A fresh dictionary comes before the read so that DeSerializeObject has a target to
            ' fill.
            allLicenses = New Dictionary(Of String, license)
            Dim licensesStr As String = CryptoAPI.DecryptData(File.ReadAllText(sPath), s1 & s2 & s3 & s4 & s5 & s6 & s7 & s8 & s9, "", "")
            DeSerializeObject(licensesStr, allLicenses)
        Catch ex As Exception
            ' Nothing is used as the failure signal tested just below.
            allLicenses = Nothing
        End Try

        If allLicenses Is Nothing Then createDefault = True
        If createDefault Then
            allLicenses = New Dictionary(Of String, license)
            Dim defaultLicense As New license
            ' Evaluates to 0.
            defaultLicense.licenseID = CInt("00000")
            defaultLicense.licenseName = "ZTool"
            defaultLicense.productName = ""
            defaultLicense.licensePassword = ""
            defaultLicense.registered = False
            defaultLicense.dateCreated = Date.Now
            Try
                allLicenses.Add("ztool", defaultLicense)
            Catch
            End Try
            ' Persists the default at once so the next start reads it and keeps the same
            ' dateCreated as the trial start.
            SaveLicenses()
        End If
    End Sub

    Public Shared Sub InitLicenses()
        RestoreLicenses()
    End Sub

    ''' <summary>
    ''' Returns an empty string when no record exists, so callers cannot tell a missing record from
    ''' a blank password.
    ''' </summary>
    Friend Shared ReadOnly Property GetRegPassword(ByVal licName As String) As String
        Get
            Dim LR As license
            LR = GetLicense(licName)
            If LR Is Nothing Then Return ""
            Return LR.licensePassword
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no record exists, the same value the default "ztool" record carries.
    ''' </summary>
    Friend Shared ReadOnly Property GetLicenseID(ByVal licName As String) As Integer
        Get
            Dim LR As license
            LR = GetLicense(licName)
            If LR Is Nothing Then Return 0
            Return LR.licenseID
        End Get
    End Property

    ''' <summary>
    ''' Posts the license ID, password, version and licName to the registration server and reads a
    ''' pipe-separated reply. Field 0 is "error" or an edition name, field 1 is an error code and
    ''' field 2 is the billing cycle. It returns 0 on success and 501 for no reply. It returns 500
    ''' for a server-error page or any exception, and the server's code for the known error cases.
    ''' </summary>
    Friend Shared Function DoRegisterInternet(ByVal licName As String, ByVal klic As String, ByVal kpw As String, ByVal plugver As String) As Integer
        Dim retVal As Integer
        Try
            Dim happ As New hswebrequest
            Dim pdata As String
            Dim stmp As String
            Dim editionName As String = ""

            pdata = "ZToolver=" & "0.0.0.0" & "&LicenseID=" & klic & "&CustomerPW=" & kpw & "&Version=" & plugver & "&HS3ID=" & licName
            Dim curbillcycle As Integer
            Dim sArray() As String
            stmp = happ.URLAction("https://store.example/reg/checklicense.asp", "POST", pdata, "", True)

            If stmp Is Nothing Then
                LastErrorString = "Server returned nothing"
                Return 501
            End If
            If stmp.ToLower.Contains("server error") Then
                LastErrorString = stmp
                Return 500
            End If

            ' For example "HS3 PRO|x|28" gives edition "HS3 PRO" and billing cycle 28; only fields
            ' 0 and 2 are used on success.
            sArray = stmp.Split("|")

            If sArray(0).ToLower = "error" Then
                Try
                    Select Case sArray(1)
                        Case "2"
                            retVal = 2
                            LastErrorString = klic & " " & editionName & ": Could not connect to server, connected to internet? Contact technical support for assistance."
                        Case "4"
                            retVal = 4
                            LastErrorString = klic & " " & editionName & ": Could not connect to server, firewall issue? Contact technical support for assistance."
                        Case "7"
                            retVal = 7
                            LastErrorString = klic & " " & editionName & ": No more registrations are available for this license. Contact technical support for assistance."
                        Case "8"
                            retVal = 8
                            LastErrorString = klic & " " & editionName & ": Error communicating with the server to get the license.  Contact technical support for assistance."
                        Case "100"
                            retVal = 100
                            LastErrorString = klic & " " & editionName & ": Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Case "200"
                            retVal = 200
                            LastErrorString = klic & " " & editionName & ": Error communicating with the server, cerficate error. Contact technical support if you need assistance."
                        Case Else
                            LastErrorString = klic & " " & editionName & ": Error registering license: " & sArray(1)
                    End Select

                    WriteMon("ERROR", "Registration error(1): " & LastErrorString)
                Catch ex As Exception
                    ' Reached when the error reply has no field 1, so sArray(1) throws.
                    retVal = 502
                End Try
                Return retVal
            End If

            ' A non-numeric field 2 throws here and the outer Catch returns 500.
            curbillcycle = Convert.ToInt32(sArray(2))
            editionName = sArray(0)

            Dim LTd As license = GetLicense(licName)
            If Not LTd Is Nothing Then
                ' Edition mapping applies only to the record whose stored name is exactly
                ' HS_LIC_FILE (a case-sensitive compare). An unrecognised edition string for that
                ' record fails with 100 before anything is changed or saved.
                If LTd.licenseName = HS_LIC_FILE Then
                    If editionName = "HS3 STD" Then
                        LTd.edition = editions.HS3STANDARD
                    ElseIf editionName = "HS3 PRO" Then
                        LTd.edition = editions.HS3PRO
                    ElseIf editionName = "HS3 ZEE" Then
                        LTd.edition = editions.HS3ZEE
                    Else
                        LastErrorString = klic & " " & editionName & ": Invalid License ID/Password combination. Contact technical support if you need assistance."
                        Return 100
                    End If
                End If
                ' A cycle of 28 marks the record registered. A cycle of 29 restarts the trial
                ' clock by resetting dateCreated. Any other value leaves both fields as they were.
                If curbillcycle = 28 Then
                    LTd.registered = True
                ElseIf curbillcycle = 29 Then
                    LTd.dateCreated = Now
                End If
                ' klic is a String assigned to an Integer field, so a non-numeric ID throws and
                ' ends in the outer Catch with 500.
                LTd.licenseID = klic
                LTd.licensePassword = kpw
                LTd.productName = editionName
                SaveLicenses()
            Else
                LTd = New license
                LTd.licenseID = klic
                LTd.licenseName = licName
                LTd.productName = editionName
                LTd.licensePassword = kpw
                LTd.registered = True ' not exactly, but a license ID alone can be used to get addl keys

                Try
                    ' The key is lower-cased to match how GetLicense looks records up; a failed
                    ' Add is ignored.
                    allLicenses.Add(licName.ToLower, LTd)
                Catch
                End Try
                SaveLicenses()
            End If

            WriteMon("Info", "Successfully registered license " & klic)
            Return 0
        Catch ex As Exception
            LastErrorString = "License exception: " & ex.Message & ex.StackTrace
        End Try
        Return 500
    End Function

    Friend Shared Sub SaveLicenseID(ByVal licName As String, ByVal klic As String, ByVal kpw As String)
        Dim svr As license = GetLicense(licName)

        If svr Is Nothing Then
            svr = New license
        End If
        svr.licenseName = licName
        svr.licenseID = klic
        svr.licensePassword = kpw
    End Sub

    ''' <summary>
    ''' Registers offline from a hex code k1 that decrypts to text of the form "licenseID:product".
    ''' The product must equal licName exactly and the ID part must equal licid. Otherwise nothing
    ''' is changed, and only a decrypt failure or a product mismatch is logged.
    ''' </summary>
    Friend Shared Sub DoRegisterManual(ByVal licName As String, ByVal k1 As String, ByVal licid As String, ByVal password As String)
        Dim produ As String = ""
        Dim aes As New AES("<aes-passphrase>")
        Dim sd As String = ""
        Dim sdsplin() As String
        Try
            ' A malformed hex string throws inside this Try and is reported the same way as a
            ' failed decrypt.
            Dim bytes As Byte() = StringToByteArray(k1)
            sd = aes.Decrypt(bytes)
        Catch ex As Exception
            WriteMon("Error", "Unable to validate registration code for license " & licName)
            Exit Sub
        End Try

        sdsplin = sd.Split(":")
        produ = sdsplin(1)
        If licName <> produ Then
            WriteMon("Error", "Unable to register license, wrong License ID/Product combination.")
            Exit Sub
        End If
        Dim svr As license
        ' An ID mismatch exits silently with no log entry and no save.
        If sdsplin(0) = licid Then
            svr = GetLicense(licName)
            If Not svr Is Nothing Then
                ' Unlike DoRegisterInternet, an unknown product here keeps the old edition and
                ' registration still goes ahead.
                If svr.licenseName = HS_LIC_FILE Then
                    If produ = "HS3 STD" Then
                        svr.edition = editions.HS3STANDARD
                    ElseIf produ = "HS3 PRO" Then
                        svr.edition = editions.HS3PRO
                    ElseIf produ = "HS3 ZEE" Then
                        svr.edition = editions.HS3ZEE
                    End If
                End If
                svr.registered = True
                svr.licenseID = licid
                svr.licensePassword = password
                svr.productName = produ
            Else
                svr = New license
                svr.licenseID = licid
                svr.licenseName = licName
                svr.productName = produ
                svr.licensePassword = password
                svr.registered = True ' not exactly, but a license ID alone can be used to get addl keys

                Try
                    allLicenses.Add(licName.ToLower, svr)
                Catch
                End Try
            End If
            ' A single save covers both the updated-record and the new-record paths.
            SaveLicenses()
        End If
    End Sub

    ''' <summary>
    ''' Turns each two-character hex pair into one byte, for example "0AFF" gives {10, 255}. An
    ''' odd-length string throws on its last pair because Substring runs past the end.
    ''' </summary>
    Private Shared Function StringToByteArray(ByVal hex As String) As Byte()
        Dim NumberChars As Integer = hex.Length
        Dim bytes() As Byte = New Byte(NumberChars \ 2 - 1) {}
        For i As Integer = 0 To NumberChars - 1 Step 2
            bytes(i \ 2) = Convert.ToByte(hex.Substring(i, 2), 16)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Returns False when no record exists.
    ''' </summary>
    Friend Shared ReadOnly Property IsUserInfoRegistered(ByVal licName As String) As Boolean
        Get
            Dim licencevalues As license
            licencevalues = GetLicense(licName)
            If licencevalues Is Nothing Then Return False
            Return licencevalues.isUserInfoRegistered
        End Get
    End Property

    ''' <summary>
    ''' Any record counts as started, registered ones included. Because GetRegistrationStatus
    ''' creates a record the first time it is asked, this turns True after that first query.
    ''' </summary>
    Friend Shared ReadOnly Property HasTrialStarted(ByVal licName As String) As Boolean
        Get
            If GetLicense(licName) Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Loads the file on first use, then looks up the lower-cased name. Any exception, such as a
    ''' Nothing name, gives Nothing, the same result as an unknown name.
    ''' </summary>
    Private Shared Function GetLicense(licenseName As String) As license
        Try
            If allLicenses Is Nothing Then
                InitLicenses()
            End If

            If allLicenses.ContainsKey(licenseName.ToLower) Then
                Return allLicenses(licenseName.ToLower)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Falls back to HS3PRO when the HS_LIC_FILE record is absent.
    ''' </summary>
    Friend Shared Function GetHSEdition() As editions
        Dim LR As license
        LR = GetLicense(HS_LIC_FILE)
        If LR Is Nothing Then Return editions.HS3PRO
        Return LR.edition
    End Function

    Enum hardwareType
        WINDOWS_SW = 1
        WINDOWS_HOMETROLLER = 2
        LINUX_SW = 3
        LINUX_HOMETROLLER = 4
    End Enum
    Public Enum REGISTRATION_MODES
        REG_UNKNOWN = 0
        REG_UNREG = 1
        REG_TRIAL = 2
        REG_REGISTERED = 3
        REG_READY_TO_REGISTER = 4
    End Enum

    ''' <summary>
    ''' Asking about an unknown name starts its trial: a record dated now is added and saved, and
    ''' REG_TRIAL is returned. A registered record returns REG_REGISTERED. Otherwise the result
    ''' depends on dateCreated plus the trial length.
    ''' </summary>
    Friend Shared ReadOnly Property GetRegistrationStatus(ByVal licName As String, Optional ConvertToTrial As Boolean = False _
                                                          , Optional ByVal SkipConfigCheck As Boolean = False, Optional ByVal HSOwned As Boolean = False) As REGISTRATION_MODES
        Get
            Dim possMode As REGISTRATION_MODES = REGISTRATION_MODES.REG_UNREG
            Dim licencevalues As license
            licencevalues = GetLicense(licName)

            If licencevalues Is Nothing Then
                licencevalues = New license
                licencevalues.licenseName = licName
                licencevalues.dateCreated = Now
                Try
                    allLicenses.Add(licName.ToLower, licencevalues)
                Catch
                End Try
                SaveLicenses()
                possMode = REGISTRATION_MODES.REG_TRIAL
            Else
                If licencevalues.registered Then
                    Return REGISTRATION_MODES.REG_REGISTERED
                Else
                    ' For example a record created 31 days ago gives a deadline one day in the
                    ' past, so REG_UNREG; one created 29 days ago is still REG_TRIAL.
                    If licencevalues.dateCreated.AddDays(defautlTrialLengthDays) < Now Then
                        possMode = REGISTRATION_MODES.REG_UNREG
                    Else
                        possMode = REGISTRATION_MODES.REG_TRIAL
                    End If
                End If
            End If

            Return possMode
        End Get
    End Property


    ''' <summary>
    ''' Counts only whole elapsed days. A record created 10 days and 5 hours ago gives 30 - 10 = 20.
    ''' The result goes negative once the trial has passed, and a name with no record reports the
    ''' full 30.
    ''' </summary>
    Friend Shared ReadOnly Property DaysLeftOnTrial(ByVal licName As String) As Integer
        Get
            Dim licencevalues As license
            licencevalues = GetLicense(licName)
            If licencevalues Is Nothing Then Return defautlTrialLengthDays
            Dim tspn As TimeSpan
            tspn = Now - licencevalues.dateCreated
            Return defautlTrialLengthDays - tspn.Days
        End Get
    End Property

    ''' <summary>
    ''' True once DaysLeftOnTrial reaches zero or below, for example on day 30 and after. The check
    ''' is never False for a lapsed trial, even if the record is registered.
    ''' </summary>
    Friend Shared ReadOnly Property IsDemo(ByVal licName As String) As Boolean
        Get
            If DaysLeftOnTrial(licName) > 0 Then Return False
            Return True
        End Get
    End Property

    Friend Enum license_type_values
        LIC_TYPE_PLUGIN_OR_HS = 0
        LIC_TYPE_SCRIPT = 1
    End Enum

    Friend Shared ReadOnly Property LicenseType(ByVal licFile As String) As license_type_values
        Get
            Try
            Catch ex As Exception

            End Try
        End Get
    End Property


    ''' <summary>
    ''' Both register methods map only three edition strings, so neither of them sets HS3BASIC.
    ''' </summary>
    <Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> Public Enum editions
        HS3STANDARD = 1
        HS3PRO = 2
        HS3BASIC = 3
        HS3ZEE = 4
    End Enum
End Class
