Imports System.IO
Imports System.Reflection
Imports System.Windows

Public Class winAbout

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub hlink_RequestNavigate(sender As Object, e As Navigation.RequestNavigateEventArgs) Handles hlink.RequestNavigate
        Try
            Dim process As New Process
            process.StartInfo = New ProcessStartInfo(e.Uri.AbsoluteUri)
            process.Start()
            e.Handled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Get version
            Dim fi As FileInfo = New FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' The build date shown is the file's last write time, so rewriting the executable
            ' changes it.
            Dim BuildDate As Date = fi.LastWriteTime

            txtProgram.Text = My.Application.Info.ProductName

            Dim ver = My.Application.Info.Version
            txtVersion.Text = $"Version {ver.Major}.{ver.Minor}.{ver.Build} {BuildDate.ToShortDateString}"
            ver = Nothing

            txtCopyright.Text = My.Application.Info.Copyright

            ' Check for newer version
            Dim strNewVersion As String = clsUpdate.CheckUpdate
            ' An empty result means there is no newer version, and only the brdCurrent border is
            ' made visible.
            If (strNewVersion = String.Empty) Then
                brdCurrent.Visibility = Windows.Visibility.Visible
            Else
                brdNewVersion.Visibility = Windows.Visibility.Visible
                txtNewVer.Text = $"Version {strNewVersion} is available."
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
