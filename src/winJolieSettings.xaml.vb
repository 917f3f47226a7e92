' Shows a settings dialog that loads its values from clsSettings when opened and writes them back
' only when OK passes validation. Checking the HTTP option pings clsJolie first. It unlocks the
' address, port and local-IP controls only if the ping returns a nonzero version, and otherwise
' unchecks itself. Clicks on the four filter checkboxes set NeedsRescan, which is exposed to
' callers.
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Media

Public Class winJolieSettings
    Inherits Window

    ''' <summary>
    ''' Reset to False on load and not cleared by Cancel, so it records filter clicks even when
    ''' nothing is saved.
    ''' </summary>
    Friend Property NeedsRescan As Boolean

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        Dim blnWorking As Boolean = False

        Try

            Dim listErrors As New List(Of String)
            Dim dummy As IPAddress = Nothing

            ' Both checks run before anything is saved, so every problem is reported in one
            ' message.
            If Not IPAddress.TryParse(txtIpAddress.Text, dummy) Then listErrors.Add("Invalid IP Address")
            ' IsNumeric also accepts decimals, which CInt then rounds; for example, "80.6" is
            ' saved as 81.
            If Not IsNumeric(txtPortNum.Text) Then listErrors.Add("Port number must be numeric")

            If listErrors.Count = 0 Then

                clsSettings.IpAddress = txtIpAddress.Text
                clsSettings.PortNum = CInt(txtPortNum.Text)
                clsSettings.UseHttpJolie = chkUseJolie.IsChecked.Value
                clsSettings.UseLocalIP = chkUseLocalIP.IsChecked.Value
                clsSettings.IgnoreTV = chkIgnoreTV.IsChecked.Value
                clsSettings.IgnoreSameParent = chkIgnoreSiblings.IsChecked.Value
                clsSettings.NoParents = chkNoParents.IsChecked.Value
                ' Stored as 1 when checked and 0 otherwise; loading maps it back by testing for
                ' exactly 1.
                clsSettings.MaxYearDiff = If(chkYearDiff.IsChecked.GetValueOrDefault, 1, 0)

                blnWorking = True

            Else
                MessageBox.Show($"Error: {String.Join(", ", listErrors.ToArray)}")
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        ' Setting DialogResult closes the window, so it is set only once the settings are saved.
        ' After failed checks or an exception the dialog stays open for the user to correct.
        If blnWorking Then Me.DialogResult = True

    End Sub

    Private Sub chkSettings_Click(sender As Object, e As RoutedEventArgs) Handles chkIgnoreTV.Click, chkIgnoreSiblings.Click, chkNoParents.Click, chkYearDiff.Click
        Me.NeedsRescan = True
    End Sub

    Private Sub chkUseJolie_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Checked
        Try

            ' A returned version of 0.0 counts as failure to reach the service.
            If clsJolie.Ping <> New Version(0, 0) Then
                tbIpAddress.Foreground = Brushes.Black
                tbPortNum.Foreground = Brushes.Black
                txtIpAddress.IsEnabled = True
                txtPortNum.IsEnabled = True
                chkUseLocalIP.IsEnabled = True
            Else
                MessageBox.Show("HTTPJolie cannot be enabled")
                ' Unchecking raises the Unchecked handler, which greys the controls out again.
                chkUseJolie.IsChecked = False
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub chkUseJolie_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUseJolie.Unchecked
        Try
            tbIpAddress.Foreground = Brushes.Gray
            tbPortNum.Foreground = Brushes.Gray
            txtIpAddress.IsEnabled = False
            txtPortNum.IsEnabled = False
            chkUseLocalIP.IsEnabled = False

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub chkUseLocalIP_Checked(sender As Object, e As RoutedEventArgs) Handles chkUseLocalIP.Checked
        txtIpAddress.Text = GetIpAddress()
    End Sub

    Private Shared Function GetIpAddress() As String
        Dim strResult = String.Empty
        Try
            ' With several IPv4 addresses, each one overwrites the last, so the final one returned
            ' wins; the result is empty if there are none or on error.
            For Each i In Dns.GetHostAddresses(Dns.GetHostName)
                If i.AddressFamily = AddressFamily.InterNetwork Then strResult = i.ToString
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return strResult
    End Function

    Private Sub winJolieSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try
            Me.NeedsRescan = False

            ' Setting IsChecked in code fires the Checked handlers, so a saved true value triggers
            ' a ping here. Checking local IP also fills the address, which the next lines
            ' overwrite and then refill.
            chkUseJolie.IsChecked = clsSettings.UseHttpJolie
            chkUseLocalIP.IsChecked = clsSettings.UseLocalIP

            txtIpAddress.Text = clsSettings.IpAddress
            txtPortNum.Text = CStr(clsSettings.PortNum)

            If chkUseLocalIP.IsChecked.GetValueOrDefault Then txtIpAddress.Text = GetIpAddress()

            ' Assigning IsChecked does not raise Click, so loading leaves NeedsRescan False.
            chkIgnoreTV.IsChecked = clsSettings.IgnoreTV
            chkIgnoreSiblings.IsChecked = clsSettings.IgnoreSameParent
            chkYearDiff.IsChecked = clsSettings.MaxYearDiff = 1
            chkNoParents.IsChecked = clsSettings.NoParents

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
