Imports System.ComponentModel
Imports System.Windows
Imports Microsoft.Win32

''' <summary>
''' The main window: the result list and a menu that reaches every job. The menu is off while a
''' scan runs.
''' </summary>
Public Class winMain

    ''' <summary>
    ''' Set when the first scan starts. It chooses between Run and ReScan, and it is what lets
    ''' ucrResult_ScanComplete turn on mnuSaveFlagSet.
    ''' </summary>
    Private m_Scanned As Boolean

    Public Sub New()
        ' The settings are read before anything reads them, the result control included.
        clsSettings.Load()
        InitializeComponent()
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        Try
            Dim odlg As New OpenFileDialog With {
                .Filter = "Collection export|*.xml",
                .FileName = clsSettings.ExportPath,
                .Title = "Open collection export"
            }
            If odlg.ShowDialog(Me) Then
                clsSettings.ExportPath = odlg.FileName
                ' The new path is stored before loading, so a load that throws still leaves it in
                ' the settings. Because the menu is only disabled after this line, a failed load
                ' also leaves the menu usable.
                clsProfiler.LoadCollection(clsSettings.ExportPath)
                ' The menu stays off until ucrResult raises ScanComplete. Nothing in this window
                ' turns it back on if the scan never completes.
                mnuMain.IsEnabled = False
                ' Run builds the table once; later scans clear it through ReScan.
                If m_Scanned Then
                    ucrResult.ReScan()
                Else
                    m_Scanned = True
                    ucrResult.Run()
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ucrResult_ScanComplete() Handles ucrResult.ScanComplete
        mnuMain.IsEnabled = True
        ' A rescan started from the settings dialog before any collection was opened also ends
        ' here. In that case m_Scanned is still False, so Save flag set stays off.
        mnuSaveFlagSet.IsEnabled = m_Scanned
    End Sub

    Private Sub mnuSaveFlagSet_Click(sender As Object, e As RoutedEventArgs) Handles mnuSaveFlagSet.Click
        ucrResult.SaveFlagSet()
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuSearch_Click(sender As Object, e As RoutedEventArgs) Handles mnuSearch.Click
        ucrResult.EnableSearch()
    End Sub

    Private Sub mnuColumns_Click(sender As Object, e As RoutedEventArgs) Handles mnuColumns.Click
        Try
            Dim win As New winColumnSelect With {.Owner = Me}
            If win.ShowDialog Then ucrResult.SelectColumns()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Try
            Dim win As New winJolieSettings With {.Owner = Me}
            ' Rescans only when the dialog is confirmed and it reports that the change needs one.
            ' Otherwise the current results stay as they are.
            If win.ShowDialog AndAlso win.NeedsRescan Then
                mnuMain.IsEnabled = False
                ucrResult.ReScan()
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Try
            Dim win As New winAbout With {.Owner = Me}
            win.ShowDialog()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The column order is taken before clsSettings.Save writes the settings out.
    ''' </summary>
    Private Sub winMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ucrResult.SaveColumnOrder()
        clsSettings.Save()
    End Sub

End Class
