' Lets the user load a collection XML export, check each profile's front or back cover image on
' disk, and list its pixel size, file size, aspect and size class in a grid that can be filtered
' and sorted. A BackgroundWorker does the loading: it reads the file into the shared profile list,
' and when it completes, cover selection is turned on. Choosing front or back covers clears the
' table and starts the parallel check. That check reads profiles on worker threads into a
' concurrent queue, then the UI thread moves them into the DataTable whose DefaultView feeds the
' grid. SetFilter rebuilds the view's RowFilter whenever the media or size options change, and
' settings are loaded when the window opens and saved when it closes.
Imports System.Collections.Concurrent
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows.Interop
Imports System.Xml

Public Class MainWindow

    ''' <summary>
    ''' Values are stored as integers in the ImageClass column and compared by number in SetFilter,
    ''' so the order from Unidentified up to Large matters.
    ''' </summary>
    Private Enum ImageType
        Unidentified = 0
        Small = 1
        Suspect = 2
        Normal = 3
        Large = 4
    End Enum
    ''' <summary>
    ''' Set together with m_DVDonly by the menu handlers, so at most one of the two is True; when
    ''' both are False, SetFilter shows every media type.
    ''' </summary>
    Private m_BlurayOnly As Boolean = False
    ''' <summary>
    ''' Created in MainWindow_Loaded and kept for the window's whole life. ClearTable only removes
    ''' its rows, so the columns added at load stay in place.
    ''' </summary>
    Public m_DataTable As DataTable
    Private m_DVDonly As Boolean = False
    ''' <summary>
    ''' Set by mnuLoad_Click before the worker starts, then read by DoWork on the worker thread and
    ''' by the completion handler.
    ''' </summary>
    Private m_FileName As String
    Private m_LessMax As Boolean = False
    Private m_NumberOfProfiles As Integer
    Private WithEvents m_bgwLoad As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Filled by the load worker and read later by CheckParallel, which can only run once the load
    ''' has enabled cover selection.
    ''' </summary>
    Private m_Profiles As XmlNodeList
    ''' <summary>
    ''' The Title, ID and CaseType constants are also used as XML child element names in
    ''' CheckParallel, so renaming them changes what is read from each profile.
    ''' </summary>
    Private Const cCol_ID As String = "ID"
    Private Const cCol_CollNr As String = "CollNr"
    Private Const cCol_Media As String = "Media"
    Private Const cCol_Width As String = "Width"
    Private Const cCol_Height As String = "Height"
    Private Const cCol_Size As String = "Size_kB"
    Private Const cCol_Case As String = "CaseType"
    Private Const cCol_Title = "Title"
    Private Const cCol_Aspect As String = "Aspect"
    Private Const cCol_Type As String = "ImageClass"


    Private Sub ClearTable()
        Try
            'Clear out results dataGridView and associated datatable
            Me.m_DataTable.Clear()
            ' With no items source the grid shows nothing until SetFilter or the check assigns the
            ' view again.
            Me.grdResult.ItemsSource = Nothing

            ' Filters stay off until a check finishes and turns them back on.
            Me.mnuFilters.IsEnabled = False
            Me.txtNumSelected.Text = String.Empty
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts a cover into a size class from its pixel dimensions. DVD covers are judged on both
    ''' width and height, while any other media is judged mainly on width. The checks run in order,
    ''' so the first one that matches wins. On an exception the result stays Unidentified.
    ''' </summary>
    Private Function ComputeImageType(img As System.Windows.Media.Imaging.BitmapImage, Media As String) As ImageType
        Dim ImgType As ImageType = ImageType.Unidentified
        Dim Wid As Integer
        Dim Hi As Integer

        Try
            Wid = img.PixelWidth
            Hi = img.PixelHeight
            ' With a DvdMinHeight of 650, a 500x680 cover is Normal and a 500x600 cover is
            ' Suspect. A 500x650 cover matches nothing, because the Normal test needs strictly
            ' greater and the Suspect test strictly less, so it falls to Small. A 520x690 cover is
            ' not Large, since its height is not over 700, and so it also ends up Small.
            If Media = "DVD" Then
                If (Wid > 500) And (Hi > 700) Then
                    ImgType = ImageType.Large
                ElseIf (Wid = 500) And (Hi > clsSettings.DvdMinHeight) Then
                    ImgType = ImageType.Normal
                ElseIf (Hi = 700) And (Wid > clsSettings.DvdMinWidth) Then
                    ImgType = ImageType.Normal
                ElseIf (Wid >= 500) And (Hi < clsSettings.DvdMinHeight) Then
                    ImgType = ImageType.Suspect
                ElseIf (Hi >= 700) And (Wid < clsSettings.DvdMinWidth) Then
                    ImgType = ImageType.Suspect
                Else
                    ImgType = ImageType.Small
                End If
            Else
                ' Blu-ray
                If Wid > 500 Then
                    ImgType = ImageType.Large
                ElseIf (Wid = 500) And (Hi > clsSettings.BdMinHeight) Then
                    ImgType = ImageType.Normal
                ElseIf (Wid = 500) Then
                    ImgType = ImageType.Suspect
                Else
                    ImgType = ImageType.Small
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return ImgType
    End Function

    Private Sub grdResult_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles grdResult.MouseDoubleClick
        Try
            If Me.grdResult.SelectedItem IsNot Nothing Then
                ' The ID column holds the profile's ID element, which is passed on to select that
                ' profile.
                Dim DVDId As String = CStr(CType(Me.grdResult.SelectedItem, DataRowView).Row(cCol_ID))
                If clsSettings.UseHttpJolie Then
                    clsJolie.SelectProfile(DVDId)
                Else
                    clsProfiler.SelectProfile(DVDId)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs whenever the window closes, whether by the Exit menu or otherwise.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            'Save user settings
            clsSettings.Save()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim dc As DataColumnCollection
        Try
            'Let settings know about dgv style
            clsSettings.StandardRowStyle = Me.grdResult.RowStyle
            'Load user settings
            clsSettings.Load()
            Me.grdResult.RowStyle = clsSettings.RowStyle
            'setup the table to contain the results (to be viewed in the DataGrid)
            Me.m_DataTable = New DataTable("Result")
            'add the columns to the datatable
            With Me.m_DataTable
                dc = .Columns
                dc.Add(New DataColumn(cCol_ID, Type.GetType("System.String")))
                dc.Add(New DataColumn(cCol_CollNr, Type.GetType("System.Int32")))
                dc.Add(New DataColumn(cCol_Media, Type.GetType("System.String")))
                dc.Add(New DataColumn(cCol_Width, Type.GetType("System.Int32")))
                dc.Add(New DataColumn(cCol_Height, Type.GetType("System.Int32")))
                dc.Add(New DataColumn(cCol_Size, Type.GetType("System.Int32")))
                dc.Add(New DataColumn(cCol_Aspect, Type.GetType("System.String")))
                dc.Add(New DataColumn(cCol_Case, Type.GetType("System.String")))
                dc.Add(New DataColumn(cCol_Title, Type.GetType("System.String")))
                dc.Add(New DataColumn(cCol_Type, Type.GetType("System.Int32")))
            End With
            ' Applies the starting filter to the empty table, so the view already has a RowFilter
            ' before any data arrives.
            SetFilter()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuAbout.Click
        Try
            Dim dlg As New winAbout
            dlg.ShowDialog()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecking the DVD item also fires its Unchecked handler. Both flags are still set here so
    ''' the two choices stay exclusive whatever order the handlers run in.
    ''' </summary>
    Private Sub mnuBluray_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuBluray.Checked
        Me.mnuDVD.IsChecked = False
        m_DVDonly = False
        m_BlurayOnly = True
        SetFilter()
    End Sub

    Private Sub mnuBluray_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuBluray.Unchecked
        m_BlurayOnly = False
        SetFilter()
    End Sub

    Private Sub mnuDVD_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuDVD.Checked
        Me.mnuBluray.IsChecked = False
        m_DVDonly = True
        m_BlurayOnly = False
        SetFilter()
    End Sub

    Private Sub mnuDVD_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuDVD.Unchecked
        m_DVDonly = False
        SetFilter()

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuExit.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' One handler serves both menu items, and the sender decides the suffix. The image file name
    ''' is built as ImagePath, then the profile ID, then the suffix, so ID 123 with the front item
    ''' gives ImagePath &amp; "123f.jpg".
    ''' </summary>
    Private Sub mnuFrontBack_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuBack.Click, mnuFront.Click
        Try
            ' Rows from an earlier check are removed first, so the table only ever holds one cover
            ' type.
            ClearTable()
            Dim Suffix As String = "f.jpg"
            txtCoverType.Text = "Front covers"

            If sender Is mnuBack Then
                Suffix = "b.jpg"
                txtCoverType.Text = "Back covers"
            End If
            txtStatus.Text = String.Empty
            txtStatus.Background = System.Windows.Media.Brushes.White
            ' CheckParallel is an Async Sub and returns at its first Await, so the next line
            ' enables sorting while the check is still running.
            CheckParallel(Suffix)
            mnuSort.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuHelp.Click
        Try
            System.Diagnostics.Process.Start(IO.Path.Combine(My.Application.Info.DirectoryPath, "CoverInfo.chm"))
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuLessMax_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuLessMax.Click
        ' Reads the menu item's checked state after the click has toggled it.
        m_LessMax = mnuLessMax.IsChecked
        SetFilter()
    End Sub

    Private Sub mnuLoad_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuLoad.Click
        Try
            Me.mnuCoverSelection.IsEnabled = False
            Me.txtFile.Text = String.Empty
            Me.txtCoverType.Text = String.Empty
            ' Cover selection is turned off and the table cleared before the dialog opens, so a
            ' cancelled dialog also leaves nothing selectable from the previous file.
            Me.ClearTable()

            Dim fDia As New OpenFileDialog
            fDia.CheckFileExists = True
            fDia.Filter = "xml files|*.xml"
            fDia.FilterIndex = 0
            If clsSettings.FilePath <> String.Empty Then
                fDia.InitialDirectory = clsSettings.FilePath
            End If
            If fDia.ShowDialog Then
                m_FileName = fDia.FileName
                ' Remembers the folder so the next dialog opens there.
                clsSettings.FilePath = System.IO.Path.GetDirectoryName(m_FileName)
                txtStatus.Text = "Loading xml file. Please wait!"
                txtStatus.Background = System.Windows.Media.Brushes.LightPink
                ' A new worker is made for each load. Because the field is WithEvents, assigning
                ' it hooks up the DoWork and completion handlers to the new instance.
                m_bgwLoad = New System.ComponentModel.BackgroundWorker
                m_bgwLoad.RunWorkerAsync()
            End If
            fDia = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuSettings.Click
        ' The dialog is told whether any rows are loaded.
        Dim dlg As New winSettings(m_DataTable.Rows.Count > 0)
        If dlg.ShowDialog Then
            Me.grdResult.RowStyle = clsSettings.RowStyle
            ' The size limits or other settings may have changed, so the filter and the profile
            ' count are rebuilt.
            SetFilter()
        End If
    End Sub

    Private Sub mnuSort_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuSort.Click
        ' The view's current Sort string is passed in so the dialog can start from the active
        ' order.
        Dim dlg As New winSort(Me.grdResult, m_DataTable.DefaultView.Sort)
        dlg.Owner = Me
        If dlg.ShowDialog Then
            ' The grid's own sort from header clicks is cleared before the dialog's order is set
            ' on the DataView.
            ' After a load, or while covers are checked, the grid has no items source and no view.
            If grdResult.ItemsSource IsNot Nothing Then System.Windows.Data.CollectionViewSource.GetDefaultView(grdResult.ItemsSource).SortDescriptions.Clear()
            m_DataTable.DefaultView.Sort = dlg.SortOrder
            ' Assigning the view again makes the grid show the new order.
            grdResult.ItemsSource = m_DataTable.DefaultView
        End If
    End Sub

    Private Sub m_bgwLoad_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles m_bgwLoad.DoWork
        Try
            Dim xmlD As New XmlDocument
            xmlD.Load(Me.m_FileName)
            ' The XPath is relative to the document, so the root element has to be named
            ' Collection, otherwise the load counts as invalid.
            Dim xmlCollection As XmlNode = xmlD.SelectSingleNode("Collection")
            If xmlCollection Is Nothing Then Throw New Exception("Not a valid DVD Profiler export file!")
            ' Each DVD child of the root becomes one profile for the later check. A file with none
            ' loads fine and then produces an empty table.
            Me.m_Profiles = xmlCollection.SelectNodes("DVD")
            Me.m_NumberOfProfiles = Me.m_Profiles.Count
        Catch ex As Exception
            clsError.ShowError(ex)
            ' Completion then reports the failure and leaves cover selection off.
            e.Cancel = True
        End Try
    End Sub

    Private Sub m_bgwLoad_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bgwLoad.RunWorkerCompleted
        'Setup to select desired set of covers
        Try
            ' A failed load leaves the status background pink from the start of the load.
            If e.Cancelled Then
                txtStatus.Text = "Xml file not loaded"
                Exit Sub
            End If
            txtStatus.Text = "Xml file loaded - select front or back covers"
            txtStatus.Background = System.Windows.Media.Brushes.LightGreen

            ' The file name is shown only after a successful load.
            Me.txtFile.Text = m_FileName

            Me.mnuCoverSelection.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the RowFilter from the media flags, the less-than-Normal option and the size limits
    ''' in settings. With DVD only, that option on, and limits of 10 and 500, the result is "(Media
    ''' = 'DVD') and (ImageClass &lt; 3) and (Size_kB &gt;= 10) and (Size_kB &lt;= 500)".
    ''' </summary>
    Private Sub SetFilter()
        Try
            Dim fltr As String = String.Empty

            ' Add DVD/BD/All film
            If m_DVDonly Then
                fltr = "(Media = 'DVD')"
            ElseIf m_BlurayOnly Then
                ' Blu-ray only means anything that is not DVD, so 4K and HDDVD rows pass as well.
                fltr = "(Media <> 'DVD')"
            End If

            ' Add max size
            If m_LessMax Then
                If fltr <> String.Empty Then fltr &= " and "
                ' ImageClass holds the ImageType number, so below Normal keeps Unidentified, Small
                ' and Suspect and drops Normal and Large.
                fltr &= String.Format("({0} < {1})", cCol_Type, CInt(ImageType.Normal))
            End If

            ' The size range is always added, so the filter is never empty and rows outside the
            ' limits are always hidden.
            If fltr <> String.Empty Then fltr &= " and "
            fltr &= String.Format("({0} >= {1})", cCol_Size, clsSettings.MinSize) &
                    String.Format(" and ({0} <= {1})", cCol_Size, clsSettings.MaxSize)

            m_DataTable.DefaultView.RowFilter = fltr
            SetItemsSource(Me.m_DataTable.DefaultView)
            ' The count comes from the grid's items, so it reflects the filtered rows and not the
            ' full table.
            Me.txtNumSelected.Text = String.Format("{0} profiles", grdResult.Items.Count)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub SetItemsSource(Source As DataView)
        Try
            Me.grdResult.ItemsSource = Source
            ' Index 5 is the sixth column, Size_kB in the table's column order, so this depends on
            ' the grid's columns following that order.
            Me.grdResult.Columns(5).Header = "Size kB"
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one worker per profile, up to MaxTasks at a time. Profiles whose image file is missing
    ''' are skipped. Finished rows go into a concurrent queue because the DataTable is only filled
    ''' later, on the UI thread after the Await. An exception in any profile, such as a missing
    ''' element, ends the whole run at the Await and jumps to the catch, so no rows are added.
    ''' </summary>
    Private Async Sub CheckParallel(suffix As String)
        Try
            txtStatus.Text = "Working ..."
            Bugger("Check starting")
            Dim rowQueue As New ConcurrentQueue(Of clsRowData)
            Dim parameters As New ParallelOptions With {.MaxDegreeOfParallelism = clsSettings.MaxTasks}
            Await Task.Run(Sub() Parallel.ForEach(m_Profiles.Cast(Of XmlNode), parameters, Sub(ProfileNode)
                                                                                               Dim Title As String
                                                                                               Dim ID As String
                                                                                               Dim Media As String
                                                                                               Dim Nr As Integer
                                                                                               Dim Case_Type As String
                                                                                               Dim FNam As String
                                                                                               Dim Siz As Integer
                                                                                               Dim Aspect As Double
                                                                                               Dim row_data As clsRowData

                                                                                               Title = ProfileNode.SelectSingleNode(cCol_Title).InnerText
                                                                                               ID = ProfileNode.SelectSingleNode(cCol_ID).InnerText
                                                                                               ' Val reads the leading number, so "12abc" gives 12
                                                                                               ' and text with no digits gives 0.
                                                                                               Nr = Val(ProfileNode.SelectSingleNode("CollectionNumber").InnerText)
                                                                                               Case_Type = ProfileNode.SelectSingleNode(cCol_Case).InnerText
                                                                                               If clsSettings.UseSlipCover Then
                                                                                                   If ProfileNode.SelectSingleNode("CaseSlipCover") IsNot Nothing Then
                                                                                                       ' With slip covers enabled, a "Keep Case" profile
                                                                                                       ' that has a CaseSlipCover element is listed as
                                                                                                       ' "SlipCover(Keep Case)".
                                                                                                       Case_Type = String.Format("SlipCover({0})", Case_Type)
                                                                                                   End If
                                                                                               End If

                                                                                               Media = "DVD"
                                                                                               Dim xMediaTypes As XmlNode = ProfileNode.SelectSingleNode("MediaTypes")
                                                                                               ' The tests run in order UltraHD, BluRay, HDDVD, so
                                                                                               ' a profile flagged both UltraHD and BluRay is
                                                                                               ' listed as 4K. A profile with none of them flagged
                                                                                               ' stays DVD.
                                                                                               If xMediaTypes.SelectSingleNode("UltraHD").InnerText = "true" Then
                                                                                                   Media = "4K"
                                                                                               ElseIf xMediaTypes.SelectSingleNode("BluRay").InnerText = "true" Then
                                                                                                   Media = "BD"
                                                                                               ElseIf xMediaTypes.SelectSingleNode("HDDVD").InnerText = "true" Then
                                                                                                   Media = "HDDVD"
                                                                                               End If

                                                                                               FNam = clsSettings.ImagePath & ID & suffix
                                                                                               If File.Exists(FNam) Then
                                                                                                   Dim img As New Windows.Media.Imaging.BitmapImage(New Uri(FNam))
                                                                                                   ' Integer division by 1024 gives whole kilobytes, so
                                                                                                   ' a 153,600-byte file is recorded as 150.
                                                                                                   Siz = New FileInfo(FNam).Length \ 1024

                                                                                                   ' Height divided by width, so a 500x700 cover gives
                                                                                                   ' 1.4, stored as the text "1.40".
                                                                                                   Aspect = img.Height / img.Width

                                                                                                   row_data = New clsRowData
                                                                                                   row_data.ID = ID
                                                                                                   row_data.CollNr = Nr
                                                                                                   row_data.Media = Media
                                                                                                   row_data.Width = img.PixelWidth
                                                                                                   row_data.Size = Siz
                                                                                                   row_data.Height = img.PixelHeight
                                                                                                   row_data.Aspect = Format(Aspect, "0.00")
                                                                                                   row_data.CaseType = Case_Type
                                                                                                   row_data.Title = Title
                                                                                                   row_data.ImageType = ComputeImageType(img, Media)
                                                                                                   rowQueue.Enqueue(row_data)
                                                                                               End If
                                                                                           End Sub))
            Bugger("rowQueue filled")
            Dim row As clsRowData = Nothing
            Dim nuRow As DataRow
            ' By this point every worker has finished, so the loop simply empties the queue. Rows
            ' are added in the order the workers finished, which need not be file order.
            Do
                If rowQueue.TryDequeue(row) Then
                    nuRow = Me.m_DataTable.NewRow
                    nuRow(cCol_ID) = row.ID
                    nuRow(cCol_CollNr) = row.CollNr
                    nuRow(cCol_Media) = row.Media
                    nuRow(cCol_Width) = row.Width
                    nuRow(cCol_Size) = row.Size
                    nuRow(cCol_Height) = row.Height
                    nuRow(cCol_Aspect) = row.Aspect
                    nuRow(cCol_Case) = row.CaseType
                    nuRow(cCol_Title) = row.Title
                    nuRow(cCol_Type) = row.ImageType
                    Me.m_DataTable.Rows.Add(nuRow)
                    row = Nothing
                ElseIf rowQueue.IsEmpty Then
                    Exit Do
                Else
                    Threading.Thread.Sleep(1)
                End If
            Loop
            ' Shows the new rows through the view, so the existing RowFilter and Sort apply to
            ' them.
            SetItemsSource(Me.m_DataTable.DefaultView)
            txtStatus.Text = String.Empty
            Me.txtNumSelected.Text = String.Format("{0} profiles", grdResult.Items.Count)
            ' Filters are turned back on only after a check completes without an error.
            Me.mnuFilters.IsEnabled = True
            Bugger("All done")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
