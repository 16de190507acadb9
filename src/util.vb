Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
''' <summary>
''' Program-wide state and helpers shared by ZwaveAPI, clsRegister, DlgStatus and the main window.
''' </summary>
Module util
    Public zwave1 As New ZwaveAPI
    Public gZwave As FrmMain
    Public gZwaveRemoteCol As New Collection
    Public gStartShutdown As Boolean
    Public gExePath As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
    Public gDebug As Integer
    Public HSCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture

    ''' <summary>
    ''' Writes to the console and, once the main window exists, to its log. Called from ZwaveAPI's
    ''' receive thread too, so the log is reached through BeginInvoke.
    ''' </summary>
    Public Sub WriteMon(ByVal mtype As String, ByVal text As String)
        Dim line As String = Now.ToLongTimeString & " " & mtype & ": " & text
        System.Console.WriteLine(line)
        If gZwave IsNot Nothing AndAlso gZwave.IsHandleCreated Then
            gZwave.BeginInvoke(New Action(Of String)(AddressOf gZwave.AddLog), line)
        End If
    End Sub

    Public Function HexToDec(ByVal text As String) As Integer
        Return Convert.ToInt32(text, 16)
    End Function

    ''' <summary>
    ''' Waits the given seconds while pumping window events.
    ''' </summary>
    Public Sub wait(ByVal seconds As Double)
        Dim dt As DateTime = Now.AddSeconds(seconds)
        Do While Now < dt
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop
    End Sub

    Public Sub SaveConfigSetting(ByVal app As String, ByVal section As String, ByVal key As String, ByVal value As Object, ByVal flag As Boolean)
        SaveSetting(app, section, key, CStr(value))
    End Sub

    Public Sub SerializeObject(ByVal obj As Object, ByRef text As String)
        Using ms As New MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, obj)
            text = Convert.ToBase64String(ms.ToArray)
        End Using
    End Sub

    Public Sub DeSerializeObject(ByVal text As String, ByRef obj As Object)
        Using ms As New MemoryStream(Convert.FromBase64String(text))
            Dim bf As New BinaryFormatter
            obj = bf.Deserialize(ms)
        End Using
    End Sub
End Module
