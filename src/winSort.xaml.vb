' A dialog that lets the user pick and order the sort columns of a DataGrid as a sort string. On
' load, it adds one ucSortSlat for each visible column. It then parses the incoming string so that
' the named columns are checked, moved to the top in that order and marked descending where
' flagged. On OK, the checked slats are joined in list order into a new string, such as "Title
' ASC, Year DESC", which SortOrder exposes. Cancel leaves the string as it was passed in.
Imports System.Windows
Imports System.Windows.Controls

Public Class winSort

    Private m_Grid As DataGrid
    ''' <summary>
    ''' Holds the incoming sort string until SetNewSort replaces it on OK.
    ''' </summary>
    Private m_SortOrder As String
    Public ReadOnly Property SortOrder As String
        Get
            Return m_SortOrder
        End Get
    End Property

    Sub New(Grid As DataGrid, SortOrder As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_Grid = Grid
        m_SortOrder = SortOrder

    End Sub

    Private Sub winSort_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try

            For Each column As DataGridColumn In m_Grid.Columns
                If column.Visibility = Visibility.Visible Then
                    Dim SortSlat As New ucSortSlat
                    SortSlat.DisplayName = column.Header
                    ' The SortMemberPath is the name that GetCurrentSort matches and SetNewSort
                    ' writes out, while the header is only shown.
                    SortSlat.SortName = column.SortMemberPath
                    lstSorter.Items.Add(SortSlat)
                End If
            Next
            ' This must run after the slats are added, because it reorders items already in the
            ' list.
            GetCurrentSort()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub GetCurrentSort()

        Try

            Dim SortSlat As ucSortSlat
            Dim Items As String()
            Dim SortType As String
            Dim Position As Integer = 0

            ' Brackets are removed and the text is split on commas, so "[Title] DESC, Year" gives
            ' "Title DESC" and " Year". Each part is then trimmed and split on a space into a name
            ' and an optional direction.
            Items = m_SortOrder.Replace("]", "").Replace("[", "").Split(",")
            For Each Item As String In Items
                Dim element As String() = Item.Trim.Split(" ")
                SortType = "ASC"
                ' With no direction given, the column stays ascending; only the exact text "DESC"
                ' makes it descending.
                If element.Length > 1 Then SortType = element(1)
                For index = 0 To lstSorter.Items.Count - 1
                    SortSlat = lstSorter.Items(index)
                    ' The matched slat is moved to Position, so the chosen columns lead the list
                    ' in string order. A name with no visible column is skipped and does not
                    ' advance Position.
                    If SortSlat.SortName = element(0) Then
                        lstSorter.Items.RemoveAt(index)
                        SortSlat.IsChecked = True
                        If SortType = "DESC" Then SortSlat.IsAscending = False
                        lstSorter.Items.Insert(Position, SortSlat)
                        Position += 1
                        Exit For
                    End If
                Next
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub SetNewSort()

        Try

            Dim NewItems As New List(Of String)
            For Each Item As ucSortSlat In lstSorter.Items
                If Item.chkItem.IsChecked Then
                    Dim SortName As String = Item.SortName
                    If Item.IsAscending Then
                        SortName &= " ASC"
                    Else
                        SortName &= " DESC"
                    End If
                    NewItems.Add(SortName)
                End If
            Next
            ' Unchecked slats are left out; if none is checked, the result is an empty string.
            m_SortOrder = String.Join(", ", NewItems.ToArray)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.DialogResult = False

    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        ' This runs before DialogResult is set, so SortOrder already holds the new string when
        ' ShowDialog returns.
        SetNewSort()
        Me.DialogResult = True

    End Sub

End Class
