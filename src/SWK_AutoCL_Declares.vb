' Gives names to numeric error codes and binds native functions from SKCA32.dll, through which
' calling code can ask for license status and registration data and can post counters, strings,
' evaluation data and registration details. Most of the functions take the same server, proxy and
' url strings first. Numeric results come back through ByRef Integer parameters. No state is kept
' here: each call goes straight to the library.
Option Strict Off
Option Explicit On
Module SWK_AutoCL_Declares
	'General
	Public Const SWKERR_NONE As Short = 0 'No Error
	Public Const SWKERR_WINSOCK_STARTUP_ERROR As Short = 1
	Public Const SWKERR_WINSOCK_CANNOT_RESOLVE_HOST As Short = 2
	Public Const SWKERR_WINSOCK_CANNOT_CREATE_SOCKET As Short = 3
	Public Const SWKERR_WINSOCK_CANNOT_CONNECT_TO_SERVER As Short = 4
	Public Const SWKERR_WINSOCK_CANNOT_SEND_DATA As Short = 5
	Public Const SWKERR_WINSOCK_CANNOT_READ_DATA As Short = 6
	Public Const SWKERR_NO_MORE_SOFTWARE_KEYS_AVAILABLE As Short = 7
	Public Const SWKERR_INVALID_SERVER_RESPONSE As Short = 8
	Public Const SWKERR_CANNOT_ALLOCATE_MEMORY As Short = 9
	Public Const SWKERR_WINSOCK_CANNOT_RESOLVE_PROXY As Short = 10

	''' <summary>
	''' This is a Declare statement, so VB marshals its ByVal String arguments so that the library
	''' can write text into the string the caller passes.
	''' </summary>
	Public Declare Sub SK_GetErrorStr Lib "SKCA32.dll" (ByVal number As Integer, ByVal buffer As String)
	''' <summary>
	''' replacedby is the only numeric output. status and licenseupdate are ByVal strings, so any
	''' text results arrive in those strings, not in the return value.
	''' </summary>
	Public Declare Function SK_GetLicenseStatus Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal LicenseID As Integer, ByVal PW As String, ByVal status As String, ByRef replacedby As Integer, ByVal licenseupdate As String) As Integer
	Public Declare Function SK_GetRegData Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal LicenseID As Integer, ByVal PW As String, ByVal companyname As String, ByVal contactname As String, ByVal email As String, ByVal phone As String, ByVal ud1 As String, ByVal ud2 As String, ByVal ud3 As String, ByVal ud4 As String, ByVal ud5 As String) As Integer
	Public Declare Function SK_GetTCData Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal LicenseID As Integer, ByVal PW As String, ByVal cenum As Integer, ByVal compno As Integer, ByRef result1 As Integer, ByRef result2 As Integer, ByVal licenseupd As String) As Integer
	Public Declare Function SK_PostCounters Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal LicenseID As Integer, ByVal counter1 As Integer, ByVal counter2 As Integer, ByVal counter3 As Integer, ByVal counter4 As Integer, ByVal counter5 As Integer, ByVal licenseupd As String) As Integer
	Public Declare Function SK_PostEvalData Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal firstname As String, ByVal lastname As String, ByVal email As String, ByVal phone As String, ByVal ud1 As String, ByVal ud2 As String, ByVal ud3 As String, ByVal ud4 As String, ByVal ud5 As String, ByRef regid As Integer) As Integer
	Public Declare Function SK_PostStrings Lib "SKCA32.dll" (ByVal server As String, ByVal proxy As String, ByVal url As String, ByVal LicenseID As Integer, ByVal string1 As String, ByVal string2 As String, ByVal string3 As String, ByVal string4 As String, ByVal string5 As String, ByVal licenseupd As String) As Integer
	''' <summary>
	''' errorcode is filled by reference, apart from the Integer return value. hwnd takes a window
	''' handle.
	''' </summary>
	Public Declare Function SK_ProcEZTrig1 Lib "SKCA32.dll" (ByVal hwnd As Integer, ByVal filename As String, ByVal password As String, ByVal flags As Integer, ByRef errorcode As Integer) As Integer

	''' <summary>
	''' flags, LicenseID and the return value are Long here, which is 64-bit in VB.NET, where the
	''' other functions use 32-bit Integer. Integer arguments widen to Long implicitly.
	''' </summary>
	Public Declare Function SK_PostRegData Lib "SKCA32.dll" (ByVal l_flags As Long, ByVal s_server As String, ByVal s_proxy As String, ByVal s_url As String, ByVal l_LicenseID As Long, ByVal s_password As String, ByVal s_companyname As String, ByVal s_firstname As String, ByVal s_lastname As String, ByVal s_address1 As String, ByVal s_address2 As String, ByVal s_city As String, ByVal s_state As String, ByVal s_postalcode As String, ByVal s_country As String, ByVal s_phone As String, ByVal s_fax As String, ByVal s_email As String) As Long
End Module
