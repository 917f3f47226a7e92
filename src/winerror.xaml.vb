' Shows an exception passed to the constructor. On load it fills in the program name, version,
' current time, OS name and a trimmed stack trace. The email button packs those fields into a
' mailto link opened through the shell, and the window closes afterwards whether or not that
' worked.
Option Explicit On

Imports System.Text
Imports System.Windows

Public Class winError
    Private m_Ex As Exception

    Public Sub New(ByVal ex As Exception)
        MyBase.New()

        InitializeComponent()
        m_Ex = ex
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        With My.Application.Info
            txtProgram.Text = .ProductName
            txtVersion.Text = $"{ .Version.Major}.{ .Version.Minor}.{ .Version.Build}"
        End With
        txtTime.Text = Now.ToShortDateString & " " & Now.ToLongTimeString
        txtOS.Text = My.Computer.Info.OSFullName

        txtError.Text = FilterErrorText(m_Ex.ToString)
    End Sub

    ''' <summary>
    ''' Keeps the first line, the exception type and message, plus only the trace lines that carry a
    ''' .vb: file location. Because the text is split on CR, each kept line still begins with its
    ''' LF.
    ''' </summary>
    Private Function FilterErrorText(ByVal ErrorText As String) As String
        ' Filter out DoubleDips rows

        Dim lines() As String
        Dim text As New System.Text.StringBuilder

        lines = ErrorText.Split(vbCr)

        text.Append(lines(0))
        For Each line As String In lines
            If (line.Contains(".vb:")) Then text.Append(line)
        Next
        Return text.ToString
    End Function

    Private Sub btnEmail_Click(sender As Object, e As RoutedEventArgs) Handles btnEmail.Click
        Try

            Dim strEmail As String = "errors@developer.example"
            Dim strSubject As String = $"Error in {txtProgram.Text}"
            ' %0D%0A is the URL-encoded CR LF, so the body keeps its line breaks in the mailto
            ' link. The filtered error text separates its lines with bare LFs.
            Dim strBody As String = $"{txtProgram.Text} ver. {txtVersion.Text}%0D%0ATime: {txtTime.Text}%0D%0AOS: {txtOS.Text}%0D%0A%0D%0A{txtError.Text.Replace(vbLf, "%0D%0A")}"

            Process.Start($"mailto:{strEmail}?subject={strSubject}&body={strBody}")
        Catch ex As Exception
            ' A failure while building or launching the link gets only this plain message instead
            ' of clsError, and Finally still closes the window.
            MessageBox.Show("Unable to create email")
        Finally
            Me.Close()
        End Try
    End Sub

End Class
