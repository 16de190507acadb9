Imports System.IO
Imports System.Net
''' <summary>
''' Sends one web request and returns the response's body, or Nothing when no response came.
''' </summary>
Public Class hswebrequest
    Public Function URLAction(ByVal url As String, ByVal method As String, ByVal data As String, ByVal headers As String, ByVal flag As Boolean) As String
        Try
            Dim req As HttpWebRequest = WebRequest.Create(url)
            req.Method = method
            req.Timeout = 30000
            ' Headers.Add with one string takes a single "Name: value" header; any other form
            ' throws, and the call returns Nothing.
            If headers <> "" Then req.Headers.Add(headers)
            If method = "POST" Then
                req.ContentType = "application/x-www-form-urlencoded"
                Using w As New StreamWriter(req.GetRequestStream())
                    w.Write(data)
                End Using
            End If
            Using resp As WebResponse = req.GetResponse(), r As New StreamReader(resp.GetResponseStream())
                Return r.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using r As New StreamReader(ex.Response.GetResponseStream())
                Return r.ReadToEnd()
            End Using
        Catch ex As Exception
            ' Anything else, such as a timeout after 30 seconds or an unreachable host, gives
            ' Nothing.
            Return Nothing
        End Try
    End Function
End Class
