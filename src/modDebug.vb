Public Module modDebug

    ''' <summary>
    ''' Writes a trace line with the time of day to the debug output.
    ''' </summary>
    Public Sub Bugger(message As String)
        Debug.WriteLine(String.Format("{0:HH:mm:ss.fff} {1}", Now, message))
    End Sub

End Module
