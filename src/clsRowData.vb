''' <summary>
''' One grid row, read on a worker thread and queued until CheckParallel adds it to the table.
''' ImageType holds the number of MainWindow's ImageType.
''' </summary>
Public Class clsRowData
    Public ID As String
    Public CollNr As Integer
    Public Media As String
    Public Width As Integer
    Public Height As Integer
    Public Size As Integer
    Public Aspect As String
    Public CaseType As String
    Public Title As String
    Public ImageType As Integer
End Class
