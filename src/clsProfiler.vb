Public Class clsProfiler

    ''' <summary>
    ''' Has the DVD Profiler on this PC select the profile, through its COM automation object,
    ''' late bound.
    ''' </summary>
    Public Shared Sub SelectProfile(ID As String)
        Dim Profiler As Object = CreateObject("DVDProfiler.Application")
        Profiler.SelectDVDByProfileID(ID)
    End Sub

End Class
