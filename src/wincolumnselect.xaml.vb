' Lets the user pick which grid columns are shown. On load, lstColumns gets one checkbox per fixed
' column name, checked when clsSettings.SelectedColumns already holds that name. OK rebuilds
' SelectedColumns from the checked boxes and sets DialogResult True. Cancel sets False and leaves
' the settings unchanged. The context menu checks or unchecks every box at once.
Imports System.Windows

Public Class winColumnSelect
    ''' <summary>
    ''' These strings are both the checkbox captions and the values stored in SelectedColumns, so a
    ''' renamed entry no longer matches names saved earlier.
    ''' </summary>
    Private ColumnNames() As String = {
            "Select",
            "ID",
            "CollNr",
            "Title",
            "Media",
            "Child",
            "OriginalTitle",
            "Edition",
            "System",
            "Runtime",
            "ProdYear",
            "Released",
            "Purchased",
            "Locality",
            "Regions",
            "Aspect",
            "Audio",
            "Subtitles"
        }
    Private RegKey As Microsoft.Win32.RegistryKey

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim Col As System.Windows.Controls.CheckBox

            ' Clearing first removes unchecked columns, and the saved order follows this array,
            ' not the earlier selection.
            clsSettings.SelectedColumns.Clear()
            For intColumn As Integer = 0 To lstColumns.Items.Count - 1
                Col = CType(lstColumns.Items(intColumn), Controls.CheckBox)
                If (Col.IsChecked) Then clsSettings.SelectedColumns.Add(CStr(Col.Content))
            Next
            Me.DialogResult = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub cmnuSelect_Click(sender As Object, e As RoutedEventArgs) Handles cmnuSelectAll.Click, cmnuSelectNone.Click
        Try
            ' One handler serves both menu items, and the sender decides whether the boxes get
            ' checked or cleared.
            Dim blnValue As Boolean = (sender Is cmnuSelectAll)
            For intColumn As Integer = 0 To lstColumns.Items.Count - 1
                CType(lstColumns.Items(intColumn), Controls.CheckBox).IsChecked = blnValue
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winColumnSelect_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Dim Col As System.Windows.Controls.CheckBox

            For intColumn As Integer = 0 To ColumnNames.Count - 1
                Dim name As String = ColumnNames(intColumn)

                Col = New Windows.Controls.CheckBox

                Col.Content = name
                Col.IsChecked = clsSettings.SelectedColumns.Contains(name)

                lstColumns.Items.Add(Col)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
