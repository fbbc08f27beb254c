''' <summary>
''' Wraps a check box and a pair of ascending and descending radio buttons as one sort entry, and
''' exposes their state as plain properties beside SortName.
''' </summary>
Public Class ucSortSlat

    ''' <summary>
    ''' The column's sort path, as it is written into the DataView's Sort.
    ''' </summary>
    Public Property SortName As String

    Public Property DisplayName As String
        Get
            Return chkItem.Content
        End Get
        Set(value As String)
            chkItem.Content = value
        End Set
    End Property

    Public Property IsChecked As Boolean
        Get
            Return chkItem.IsChecked
        End Get
        Set(value As Boolean)
            chkItem.IsChecked = value
        End Set
    End Property

    Public Property IsAscending As Boolean
        Get
            Return rdoAscending.IsChecked
        End Get
        Set(value As Boolean)
            ' Setting both radios keeps exactly one of them checked after each assignment.
            rdoAscending.IsChecked = value
            rdoDescending.IsChecked = Not value
        End Set
    End Property

End Class
