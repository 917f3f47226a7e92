' Finds profiles that look like the same title owned more than once and lists them in a grid
' grouped by title. Run builds the table. A background worker then compares every pair in
' g_SpecialList by title, original title and year, and collects candidate ID pairs. When it
' completes, a second worker looks each pair up in g_Dict, drops pairs by the box-set settings and
' adds both profiles to m_MainTable, skipping IDs already present. Grouping compares each added
' profile with the one added before it, so pair order decides group numbers and the alternating
' color flag; the final handler binds the table, sets column visibility, shows counts and raises
' ScanComplete.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports ProfilerData
Imports DoubleDips.clsProfiler
Imports DoubleDips.clsError
Imports Syncfusion.UI.Xaml.Grid
Imports Syncfusion.UI.Xaml.Grid.Utility
Imports Microsoft.Win32
Imports System.IO

Public Class ucResult

    ''' <summary>
    ''' Raised after the result table is bound and the counts are shown, and also by ReScan when no
    ''' table exists yet, so a listener hears of the end even when no scan runs.
    ''' </summary>
    Public Event ScanComplete()

    ''' <summary>
    ''' Mirrors the order in which InitiateMainTable adds its columns; rows are indexed with these
    ''' values and the double-tap handler compares a column index with them, so adding or moving a
    ''' column means changing both together.
    ''' </summary>
    Private Enum eColumns
        FirstInGroup
        ColorCheck
        GroupNum
        [Select]
        ID
        CollNr
        Title
        Media
        Child
        OriginalTitle
        Edition
        System
        Runtime
        ProdYear
        Released
        Purchased
        Locality
        Regions
        Aspect
        Audio
        Subtitles
    End Enum

    ''' <summary>
    ''' One candidate pair from the first scan; PrimaryID always comes from the earlier item in
    ''' g_SpecialList, and both IDs are later looked up in g_Dict.
    ''' </summary>
    Private Structure PossibleMatch
        Public PrimaryID As String
        Public SecondaryID As String
    End Structure

    Private m_columnList As New List(Of DataColumn)
    ''' <summary>
    ''' Counts groups, that is distinct titles, as rows are added; NewGroupCheck raises it and the
    ''' completion handler subtracts it from the row count.
    ''' </summary>
    Private m_DoubleDippedTitles As Integer
    ''' <summary>
    ''' Group number written into each row; AddRow raises it whenever the color flag from
    ''' NewGroupCheck flips.
    ''' </summary>
    Private m_GroupNum As Integer
    Private m_MainTable As DataTable
    ''' <summary>
    ''' The m_old fields hold the last profile added and the last color flag, so NewGroupCheck can
    ''' compare neighbors; ListDoubleDips resets them before each listing.
    ''' </summary>
    Private m_oldOriginal As String
    Private m_oldProdYear As String
    Private m_oldResult As Boolean
    Private m_oldTitle As String
    Private m_PossibleIDs As List(Of PossibleMatch)
    ''' <summary>
    ''' Color flag of the current group as AddRow last saw it; a flag that differs marks the first
    ''' row of a new group.
    ''' </summary>
    Private m_SavedGroupCheck As Boolean

#Region "Context menu events"

    Private Sub cmnuCheckAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCheckAll.Click
        Try

            ' Sets Select on every table row, including rows the hide-unchecked filter is hiding
            ' at the moment.
            For i As Integer = 0 To m_MainTable.Rows.Count - 1
                m_MainTable.Rows(i)("Select") = True
            Next

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuCheckDVDs_Click(sender As Object, e As RoutedEventArgs) Handles cmnuCheckDVDs.Click
        Try

            For i As Integer = 0 To m_MainTable.Rows.Count - 1
                With m_MainTable.Rows(i)
                    ' Media holds the joined media list, so only a row whose sole media type is
                    ' exactly DVD gets checked; every other row is unchecked rather than left as
                    ' it was.
                    .Item("Select") = (.Item("Media") = "DVD")
                End With
            Next

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuHideUnchecked_Click(sender As Object, e As RoutedEventArgs) Handles cmnuHideUnchecked.Click
        Try

            Dim dv As DataView
            dv = m_MainTable.DefaultView

            ' The filter works on the table's DefaultView, the same view a finished scan binds;
            ' clearing it shows all rows again.
            If cmnuHideUnchecked.IsChecked Then
                dv.RowFilter = "Select = True"
            Else
                dv.RowFilter = String.Empty
            End If

            grdResult.ItemsSource = dv

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub


    Private Sub cmnuPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPrint.Click
        Try
            ' A fresh PrintSettings each time: all rows are scaled onto one page and columns keep
            ' their widths instead of being stretched to the page.
            grdResult.PrintSettings = New PrintSettings
            grdResult.PrintSettings.PrintScaleOption = PrintScaleOptions.FitAllRowsonOnePage
            grdResult.PrintSettings.AllowColumnWidthFitToPrintPage = False

            grdResult.ShowPrintPreview()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuUncheckAll_Click(sender As Object, e As RoutedEventArgs) Handles cmnuUncheckAll.Click
        Try

            For i As Integer = 0 To m_MainTable.Rows.Count - 1
                m_MainTable.Rows(i)("Select") = False
            Next

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region

    Private Sub grdResult_CellDoubleTapped(sender As Object, e As GridCellDoubleTappedEventArgs) Handles grdResult.CellDoubleTapped
        Try
            ' A double tap on the Select column only toggles its checkbox and does not open the
            ' profile.
            If e.RowColumnIndex.ColumnIndex = eColumns.Select Then Return
            ' The ID comes from the grid's selected record, not from the row of the tapped cell.
            SelectProfile(CType(grdResult.View.Records(grdResult.SelectedIndex).Data, DataRowView)("ID"))
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub


    Private Sub grdResult_CurrentCellValueChanged(sender As Object, e As CurrentCellValueChangedEventArgs) Handles grdResult.CurrentCellValueChanged
        Try
            Dim g As SfDataGrid = CType(sender, SfDataGrid)

            ' The grid's row index counts header rows; ResolveToRecordIndex turns it into an index
            ' into View.Records.
            Dim rowIndex As Integer = GridIndexResolver.ResolveToRecordIndex(g, e.RowColumnIndex.RowIndex)

            Dim Row As DataRow = CType(g.View.Records(rowIndex).Data, DataRowView).Row

            ' A null Select becomes False so that SaveFlagSet's CBool and the "Select = True"
            ' filter see a real Boolean.
            If TypeOf Row(eColumns.Select) Is DBNull Then
                Row(eColumns.Select) = False
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub InitiateMainTable()
        Try
            ' The schema is built only once; later scans reuse the table and only its rows are
            ' cleared.
            If m_MainTable Is Nothing Then
                m_MainTable = New DataTable("DoubleDips")

                ' Typed columns (Boolean, Int32, DateTime) hold values of that type; the untyped
                ' ones hold strings.
                Dim dcFirstInGroup As New DataColumn("FirstInGroup", Type.GetType("System.Boolean"))
                Dim dcColorCheck As New DataColumn("ColorCheck", Type.GetType("System.Boolean"))
                Dim dcGroupNum As New DataColumn("GroupNum", Type.GetType("System.Int32"))
                Dim dcCheck As New DataColumn("Select", Type.GetType("System.Boolean"))

                Dim dcID As New DataColumn("ID")
                Dim dcCollNr As New DataColumn("CollNr", Type.GetType("System.Int32"))
                Dim dcTitle As New DataColumn("Title")
                Dim dcMedia As New DataColumn("Media")
                Dim dcChild As New DataColumn("Child", Type.GetType("System.Boolean"))

                Dim dcOriginalTitle As New DataColumn("OriginalTitle")
                Dim dcEdition As New DataColumn("Edition")
                Dim dcSystem As New DataColumn("System")

                Dim dcRunTime As New DataColumn("Runtime")
                Dim dcProdYear As New DataColumn("ProdYear")
                Dim dcReleased As New DataColumn("Released")
                Dim dcPurchased As New DataColumn("Purchased", Type.GetType("System.DateTime"))
                Dim dcLocality As New DataColumn("Locality")

                Dim dcRegions As New DataColumn("Regions")
                Dim dcAspect As New DataColumn("Aspect")
                Dim dcAudio As New DataColumn("Audio")
                Dim dcSubtitles As New DataColumn("Subtitles")

                ' The add order fixes the column positions that eColumns mirrors.
                m_MainTable.Columns.Add(dcFirstInGroup)
                m_MainTable.Columns.Add(dcColorCheck)
                m_MainTable.Columns.Add(dcGroupNum)
                m_MainTable.Columns.Add(dcCheck)
                m_MainTable.Columns.Add(dcID)
                m_MainTable.Columns.Add(dcCollNr)
                m_MainTable.Columns.Add(dcTitle)
                m_MainTable.Columns.Add(dcMedia)
                m_MainTable.Columns.Add(dcChild)
                m_MainTable.Columns.Add(dcOriginalTitle)
                m_MainTable.Columns.Add(dcEdition)
                m_MainTable.Columns.Add(dcSystem)
                m_MainTable.Columns.Add(dcRunTime)
                m_MainTable.Columns.Add(dcProdYear)
                m_MainTable.Columns.Add(dcReleased)
                m_MainTable.Columns.Add(dcPurchased)
                m_MainTable.Columns.Add(dcLocality)
                m_MainTable.Columns.Add(dcRegions)
                m_MainTable.Columns.Add(dcAspect)
                m_MainTable.Columns.Add(dcAudio)
                m_MainTable.Columns.Add(dcSubtitles)

                ' SelectColumns shows or hides grid columns by their header text against the
                ' chosen set.
                SelectColumns()

            End If


        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Looks from StartIndex onward for a record whose title or original title contains Searched;
    ''' only the row values are lowered here, so Searched must already be lower case. The first hit
    ''' is selected and scrolled into view.
    ''' </summary>
    Private Function Search(Searched As String, StartIndex As Integer) As Integer
        Dim i As Integer
        Try
            Dim blnFound As Boolean = False

            ' The rows are walked as the grid shows them, so i is the grid's index.
            Dim Records = grdResult.View.Records
            For i = StartIndex To Records.Count - 1
                With CType(Records(i).Data, DataRowView)
                    Dim Title As String = CStr(.Item("Title")).ToLower
                    Dim OriginalTitle As String = CStr(.Item("OriginalTitle")).ToLower
                    If Title.Contains(Searched) Or OriginalTitle.Contains(Searched) Then
                        blnFound = True
                        grdResult.SelectedIndex = i

                        Dim rcIndex As Syncfusion.UI.Xaml.ScrollAxis.RowColumnIndex
                        ' The grid row index is one more than the record index i, stepping past
                        ' the header row.
                        rcIndex = New Syncfusion.UI.Xaml.ScrollAxis.RowColumnIndex(i + 1, 1)
                        grdResult.ScrollInView(rcIndex)
                        Exit For
                    End If
                End With
            Next

            If Not blnFound Then
                txtSearch.Background = Brushes.Pink
                i = -1
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try

        ' Returns the position just after the hit, so the next Enter finds the following match. A
        ' miss turns the box pink and returns 0, so the next Enter starts again at the first row.
        Return i + 1
    End Function


    ''' <summary>
    ''' Handles PreviewKeyUp; every key first resets a pink miss color to white.
    ''' </summary>
    Private Sub txtSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles txtSearch.PreviewKeyUp
        Try
            txtSearch.Background = Brushes.White
            If e.Key = Key.Return AndAlso txtSearch.Text.Trim <> String.Empty Then

                ' Static, so it is set only on the first Enter for this control, from the
                ' selection at that moment; later Enters continue from Search's return value, even
                ' if another row was selected meanwhile.
                Static NewStart As Integer = grdResult.SelectedIndex + 1

                ' Wraps to the top: with 10 records, a hit at index 9 returns 10, which becomes 0
                ' here.
                If NewStart = grdResult.View.Records.Count Then NewStart = 0

                ' The lowered text matches the lowered titles inside Search.
                NewStart = Search(txtSearch.Text.ToLower, NewStart)

            ElseIf e.Key = Key.Escape Then
                txtSearch.Text = String.Empty
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#Region "Get possible items"

    Private WithEvents m_BgwPossible As BackgroundWorker

    ''' <summary>
    ''' Maximum is Count - 1 because the worker reports the item index, not a percentage: 200 items
    ''' report 0 to 199. Green marks this pass; the listing pass uses blue.
    ''' </summary>
    Private Sub GetPossibleDoubles()
        Try
            txtResult.Text = "Scanning ..."
            m_PossibleIDs = New List(Of PossibleMatch)
            pbarPrimary.Maximum = g_SpecialList.Count - 1
            pbarPrimary.Value = 0
            pbarPrimary.Foreground = Brushes.LightGreen

            m_BgwPossible = New BackgroundWorker() With {
                .WorkerReportsProgress = True
            }

            ' Returns at once; m_BgwPossible_RunWorkerCompleted continues with ListDoubleDips.
            m_BgwPossible.RunWorkerAsync()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares each unordered pair exactly once, since j starts at i + 1, so n items take n(n-1)/2
    ''' comparisons: 100 items give 4,950.
    ''' </summary>
    Private Sub m_BgwPossible_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwPossible.DoWork

        Try
            Dim TelevisionMatch As Boolean

            Dim psi, psj As ProData.SpecialItem

            For i As Integer = 0 To g_SpecialList.Count - 1
                m_BgwPossible.ReportProgress(i)
                psi = g_SpecialList.Values(i)

                For j As Integer = i + 1 To g_SpecialList.Count - 1

                    psj = g_SpecialList.Values(j)
                    TelevisionMatch = psi.IsTelevision Or psj.IsTelevision
                    Dim blnMatch As Boolean = False

                    ' Any one of four tests makes a candidate: same title, same non-empty original
                    ' title, or either item's title equal to the other's original title.
                    If psi.Title = psj.Title Then
                        blnMatch = True
                    End If

                    If psi.OriginalTitle <> String.Empty Then
                        If psi.OriginalTitle = psj.OriginalTitle Then
                            blnMatch = True
                        End If
                    End If

                    If psi.Title = psj.OriginalTitle Then
                        blnMatch = True
                    End If

                    If psi.OriginalTitle = psj.Title Then
                        blnMatch = True
                    End If

                    ' The later tests only veto: a shared non-empty ParentID when IgnoreSameParent
                    ' is set, either item being TV when IgnoreTV is set, or a year gap above
                    ' MaxYearDiff. With MaxYearDiff 5, 1979 against 1986 gives a gap of 7, so even
                    ' an exact title match is dropped.
                    If clsSettings.IgnoreSameParent Then
                        If psi.ParentID <> String.Empty Then
                            If psi.ParentID = psj.ParentID Then blnMatch = False
                        End If
                    End If

                    If TelevisionMatch AndAlso clsSettings.IgnoreTV Then
                        blnMatch = False
                    End If

                    If Math.Abs(psi.ProdYear - psj.ProdYear) > clsSettings.MaxYearDiff Then blnMatch = False


                    If blnMatch Then
                        Dim pm As PossibleMatch
                        pm = New PossibleMatch With {.PrimaryID = psi.ID, .SecondaryID = psj.ID}
                        m_PossibleIDs.Add(pm)
                    End If

                Next
            Next

        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub

    Private Sub m_BgwPossible_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_BgwPossible.ProgressChanged
        ' The value is the item index, matching the Maximum set before the worker started.
        pbarPrimary.Value = e.ProgressPercentage
    End Sub

    Private Sub m_BgwPossible_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwPossible.RunWorkerCompleted
        ' The listing pass starts here unless an exception escaped DoWork.
        If e.Error Is Nothing Then
            ListDoubleDips()
        Else
            ShowError(e.Error)
        End If
    End Sub

#End Region

#Region "List doubles"

    Private Structure m_ListItem
        Public BoxSetStatus As String
        Public ID As String
        Public IsTelevision As Boolean
        Public Title As String
        Public OriginalTitle As String
        Public ParentID As String
        Public ProdYear As Integer
    End Structure

    Private WithEvents m_BgwList As BackgroundWorker

    ''' <summary>
    ''' Adds a profile at most once: single quotes in the ID are doubled for the Select filter
    ''' expression, and a profile already listed from an earlier pair is skipped entirely, so
    ''' NewGroupCheck never sees it.
    ''' </summary>
    Private Sub AddRow(Profile As clsProfile)
        Try
            If m_MainTable.Select($"ID = '{Replace(Profile.ID, "'", "''")}'").Length = 0 Then
                Dim dr As DataRow = m_MainTable.NewRow

                With Profile

                    Dim Regions As String = String.Empty
                    Dim Audio As String = String.Empty
                    Dim Subtitles As String = String.Empty

                    If .Regions.Length > 0 Then
                        Regions = String.Join(",", .Regions)
                    Else
                        ' A profile with no regions is shown as "Free".
                        Regions = "Free"
                    End If

                    Dim lstAudio As New List(Of String)
                    For Each ai In .Audio
                        lstAudio.Add(ai.AudioContent)
                        Audio = String.Join(", ", lstAudio.ToArray)
                    Next

                    Dim lstSubTitles As New List(Of String)
                    For Each st In .SubTitles
                        lstSubTitles.Add(st)
                    Next
                    Subtitles = String.Join(", ", lstSubTitles.ToArray)

                    Dim boolisFirst As Boolean
                    ' The return value is the alternating color flag, not a new-group answer; a
                    ' change from the saved flag marks the first row and raises m_GroupNum. Flags
                    ' True, True, False give groups 1, 1, 2, with FirstInGroup on the first and
                    ' third rows.
                    Dim boolColorCheck As Boolean = NewGroupCheck(Profile)

                    If boolColorCheck <> m_SavedGroupCheck Then
                        m_SavedGroupCheck = boolColorCheck
                        m_GroupNum += 1
                        boolisFirst = True
                    Else
                        boolisFirst = False
                    End If

                    Dim VideoStandard As String = String.Empty

                    ' Only the first media type decides; the video standard is filled in for DVD
                    ' profiles only.
                    If .MediaTypes(0) = "DVD" Then
                        VideoStandard = .Format.FormatVideoStandard
                    End If

                    Dim RunningTime As Integer = .RunningTime

                    Dim Runtime = RunningTime.ToString
                    If VideoStandard = "PAL" Then
                        ' Scaled by 25/24 and shown beside the listed time: 100 minutes gives
                        ' 104.17, stored as 104, shown as "100 (104)".
                        Dim PalRunTime As Integer = RunningTime * 25 / 24
                        Runtime = String.Format("{0} ({1})", RunningTime, PalRunTime)
                    End If

                    dr("FirstInGroup") = boolisFirst

                    ' Fill in the data row
                    dr("Select") = False
                    dr("ColorCheck") = boolColorCheck
                    dr("GroupNum") = m_GroupNum

                    dr("ID") = .ID
                    dr("CollNr") = .CollectionNumber
                    dr("Title") = .Title
                    dr("OriginalTitle") = .OriginalTitle
                    dr("Edition") = .DistTrait
                    dr("System") = VideoStandard
                    dr("Media") = String.Join(", ", .MediaTypes)
                    dr("Child") = .IsBoxSetChild
                    dr("Runtime") = Runtime
                    dr("ProdYear") = .ProductionYear
                    ' Released is stored as a short date string in the current culture, while
                    ' Purchased keeps its DateTime.
                    dr("Released") = .Released.ToShortDateString
                    dr("Purchased") = .PurchaseInfo.PurchaseDate

                    dr("Locality") = .ID_LocalityDesc
                    dr("Regions") = Regions
                    dr("Aspect") = .Format.FormatAspectRatio
                    dr("Audio") = Audio
                    dr("Subtitles") = Subtitles

                End With

                m_MainTable.Rows.Add(dr)
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub ListDoubleDips()
        Try
            ' Each listing starts at group 0 with the color flag False; m_oldProdYear is a string
            ' field, so the 0 is stored as "0".
            m_GroupNum = 0
            m_SavedGroupCheck = False
            m_oldOriginal = String.Empty
            m_oldTitle = String.Empty
            m_oldProdYear = 0
            m_oldResult = False
            pbarPrimary.Value = 0
            ' Maximum follows the pair count, since the list worker reports the pair index.
            pbarPrimary.Maximum = m_PossibleIDs.Count - 1
            pbarPrimary.Foreground = Brushes.LightBlue

            m_BgwList = New BackgroundWorker() With {
                .WorkerReportsProgress = True
            }
            m_BgwList.RunWorkerAsync()

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rows are appended in the order the pairs were found, and grouping compares only neighboring
    ''' rows.
    ''' </summary>
    Private Sub m_BgwList_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_BgwList.DoWork
        m_DoubleDippedTitles = 0

        For i As Integer = 0 To m_PossibleIDs.Count - 1

            m_BgwList.ReportProgress(i)
            Dim IsMatch As Boolean = True
            Dim pm As PossibleMatch = m_PossibleIDs(i)

            Dim ProfilePrimary As clsProfile = g_Dict(pm.PrimaryID)

            Dim ProfileSecondary As clsProfile = g_Dict(pm.SecondaryID)

            Dim strSet1 As String = ProfilePrimary.BoxSetParent
            Dim strSet2 As String = ProfileSecondary.BoxSetParent

            Dim blnNoBoxSets As Boolean
            blnNoBoxSets = strSet1 = String.Empty AndAlso strSet2 = String.Empty

            ' True only when both profiles have the same non-empty box-set parent; with
            ' IgnoreSameParent such a pair is dropped.
            If Not (strSet1 <> strSet2 OrElse blnNoBoxSets) Then
                If clsSettings.IgnoreSameParent Then IsMatch = False
            End If

            ' With NoParents, a pair is dropped if either profile is itself a box-set parent.
            If clsSettings.NoParents Then
                If ProfilePrimary.IsBoxSetParent OrElse ProfileSecondary.IsBoxSetParent Then IsMatch = False
            End If

            ' Both profiles are added, primary first; AddRow skips any already listed.
            If IsMatch Then
                AddRow(ProfilePrimary)
                AddRow(ProfileSecondary)
            End If

        Next

    End Sub

    Private Sub m_BgwList_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles m_BgwList.ProgressChanged
        pbarPrimary.Value = e.ProgressPercentage
    End Sub

    Private Sub m_BgwList_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_BgwList.RunWorkerCompleted
        Try
            If Not e.Error Is Nothing Then
                ShowError(e.Error)
            Else
                pbarPrimary.Value = 0
                pbarPrimary.Visibility = Visibility.Hidden

                ' Clearing ItemsSource before assigning the default view makes the grid bind anew,
                ' even when a rescan assigns the same view object.
                grdResult.ItemsSource = Nothing
                grdResult.ItemsSource = m_MainTable.DefaultView

                For i As Integer = 0 To m_MainTable.Columns.Count - 1
                    Dim strColumnName As String = m_MainTable.Columns(i).ColumnName
                    ' Visibility follows the column names in SelectedColumns; the three helper
                    ' columns are then hidden regardless, and Select is made editable so its
                    ' checkbox can be toggled.
                    grdResult.Columns(strColumnName).IsHidden = Not clsSettings.SelectedColumns.Contains(strColumnName)
                Next

                grdResult.Columns("FirstInGroup").IsHidden = True
                grdResult.Columns("ColorCheck").IsHidden = True
                grdResult.Columns("GroupNum").IsHidden = True
                grdResult.Columns("Select").AllowEditing = True

                ' Profiles beyond the first of each group: 5 rows in 2 groups give 2 titles and 3
                ' profiles.
                Dim c As Integer = m_MainTable.Rows.Count - m_DoubleDippedTitles

                txtResult.Text = $"DoubleDipped titles: {m_DoubleDippedTitles}. DoubleDip profiles: {c} "

                RaiseEvent ScanComplete()

                txtSearch.IsEnabled = True

            End If

        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Decides whether a profile starts a new group by comparing it with the previously added one:
    ''' any title or original-title match keeps the group, except that two empty original titles do
    ''' not count as a match. Returns the color flag, which flips on each new group.
    ''' </summary>
    Private Function NewGroupCheck(Profile As clsProfile) As Boolean
        NewGroupCheck = True
        Try
            If Profile.Title = m_oldTitle Then NewGroupCheck = False
            If Profile.Title = m_oldOriginal Then NewGroupCheck = False
            If Profile.OriginalTitle = m_oldTitle Then NewGroupCheck = False
            If Profile.OriginalTitle = m_oldOriginal Then
                If Profile.OriginalTitle <> String.Empty Then NewGroupCheck = False
            End If
            ' A year gap above MaxYearDiff starts a new group even when titles match: "Heat" 1995
            ' then "Heat" 1986 with MaxYearDiff 5 gives a gap of 9. On the first row the previous
            ' year is 0, so the gap is the production year itself.
            If Math.Abs(Profile.ProductionYear - CDbl(m_oldProdYear)) > clsSettings.MaxYearDiff Then NewGroupCheck = True

            ' Stored after the comparison, so the next profile is compared with this one.
            m_oldTitle = Profile.Title
            m_oldOriginal = Profile.OriginalTitle
            m_oldProdYear = Profile.ProductionYear

            ' Each new group flips the flag and counts one more title.
            If NewGroupCheck Then
                m_oldResult = Not m_oldResult
                m_DoubleDippedTitles += 1
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try

        Return m_oldResult
    End Function

#Region "Public"

    ''' <summary>
    ''' Only the rows are removed; the schema stays for the next scan.
    ''' </summary>
    Public Sub Clear()
        Try
            If Not m_MainTable Is Nothing Then
                m_MainTable.Rows.Clear()
                grdResult.ItemsSource = Nothing
            End If

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the search panel; opening it clears the text and puts focus in the box.
    ''' </summary>
    Public Sub EnableSearch()
        Try
            If spSearch.Visibility = Visibility.Visible Then
                spSearch.Visibility = Visibility.Hidden
            Else
                spSearch.Visibility = Visibility.Visible
                txtSearch.Text = String.Empty
                txtSearch.Focus()
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub ReScan()
        Try
            ' A table exists only after Run, so this repeats the scan with the same schema;
            ' otherwise only the event is raised.
            If Not m_MainTable Is Nothing Then
                Clear()
                pbarPrimary.Visibility = Visibility.Visible
                GetPossibleDoubles()
            Else
                RaiseEvent ScanComplete()
            End If
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The table must exist before the scan, because the list pass adds rows to it; the context
    ''' menu becomes available only here, since Loaded removes it.
    ''' </summary>
    Public Sub Run()

        InitiateMainTable()
        GetPossibleDoubles()

        ' Hier ContextMenu aktivieren
        grdResult.ContextMenu = cmnuContext

    End Sub

    Public Sub SaveColumnOrder()
        Try
            ' Keyed by current position, so the values are the mapping names in display order;
            ' Loaded applies them again.
            Dim scColumns As New SortedList(Of Integer, String)

            For i As Integer = 0 To grdResult.Columns.Count - 1
                Dim strName As String = grdResult.Columns(i).MappingName
                scColumns.Add(i, strName)
            Next

            clsSettings.ColumnOrder = scColumns.Values.ToArray

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Public Sub SaveFlagSet()
        Try
            Dim lstSelection As New List(Of String)

            For i As Integer = 0 To m_MainTable.Rows.Count - 1
                With m_MainTable.Rows(i)
                    ' Rows start with Select False in AddRow, so CBool receives a Boolean.
                    If CBool(.Item("Select")) Then lstSelection.Add(.Item("ID"))
                End With
            Next

            If lstSelection.Count = 0 Then
                MessageBox.Show("No items checked!")
                ' Exit Try leaves before the dialog opens.
                Exit Try
            End If

            ' Folder read from a current-user registry value and used only as the dialog's
            ' starting folder.
            Dim strpathFlagSets As String = CStr(Registry.CurrentUser.OpenSubKey("Software\Invelos Software\DVD Profiler").GetValue("PathFlagSets"))

            Dim sdlg As New SaveFileDialog With {
                .DefaultExt = ".lst",
                .Filter = "Flag sets|*.lst",
                .InitialDirectory = strpathFlagSets,
                .Title = "Save selected as flag set"
            }

            ' ShowDialog returns a nullable Boolean; the file is written only when it is True.
            If sdlg.ShowDialog Then
                Using sw As New StreamWriter(sdlg.FileName, False)
                    ' IDs are written one per line, joined with CRLF and with no trailing line
                    ' break; False overwrites an existing file.
                    sw.Write(String.Join(vbCrLf, lstSelection.ToArray))
                End Using
            End If
            sdlg = Nothing

        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

#End Region


    Public Sub SelectColumns()
        Try
            For ic As Integer = 0 To grdResult.Columns.Count - 1
                Dim gc As GridColumn
                gc = grdResult.Columns(ic)
                ' Matches by header text, whereas the scan's completion handler matches by column
                ' name.
                If clsSettings.SelectedColumns.Contains(gc.HeaderText) Then
                    gc.IsHidden = False
                Else
                    gc.IsHidden = True
                End If
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Sub ucResult_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Kontextüberschreibung
        grdResult.ContextMenu = Nothing
        Try
            ' The columns take the saved order; names the grid lacks are skipped, and columns the
            ' order does not name stay after the others.
            Dim Position As Integer = 0
            For Each Name As String In clsSettings.ColumnOrder
                Dim gc As GridColumn = grdResult.Columns(Name)
                If gc IsNot Nothing Then
                    grdResult.Columns.Move(grdResult.Columns.IndexOf(gc), Position)
                    Position += 1
                End If
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

End Class
