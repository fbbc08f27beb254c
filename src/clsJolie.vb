Imports System.Net

Public Class clsJolie

    ''' <summary>
    ''' Has DVD Profiler select the profile through its HTTP Jolie plugin. An HTTP error, such as
    ''' 404 for an ID that the collection lacks, or a server that does not answer throws a
    ''' WebException to the caller.
    ''' </summary>
    Public Shared Sub SelectProfile(ID As String)
        Using client As New WebClient
            client.DownloadString(String.Format("http://{0}:{1}/selectprofile?id={2}",
                                                clsSettings.JolieServer, clsSettings.JoliePort, Uri.EscapeDataString(ID)))
        End Using
    End Sub

End Class
