' Stand-in for the SSO portal's client library getUIDID, which can't be had here:
' checkuser asks the portal by HTTP GET, decode turns its Base64 answer into text.
Public Class getUIDID
    Public Function checkuser(url As String) As String
        Using client As New System.Net.WebClient()
            Return client.DownloadString(url)
        End Using
    End Function

    ' "" when the answer is not Base64
    Public Function decode(text As String) As String
        Try
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(text))
        Catch ex As FormatException
            Return ""
        End Try
    End Function
End Class
