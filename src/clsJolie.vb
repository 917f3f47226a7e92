Imports System.Net

''' <summary>
''' Talks to DVD Profiler's HTTPJolie plug-in at clsSettings.IpAddress and PortNum with two plain
''' GET requests: /ping answers the plug-in's version as text, and /select?id= shows a profile.
''' </summary>
Public Class clsJolie

    ''' <summary>
    ''' Returns HTTPJolie's version, or 0.0 when nothing answers or the answer is no version.
    ''' </summary>
    Public Shared Function Ping() As Version
        Try
            Return Version.Parse(Request("ping", String.Empty))
        Catch ex As Exception
            Return New Version(0, 0)
        End Try
    End Function

    Public Shared Sub SelectProfile(ID As String)
        Request("select", "id=" & Uri.EscapeDataString(ID))
    End Sub

    Private Shared Function Request(Path As String, Query As String) As String
        Dim Address As New UriBuilder("http", clsSettings.IpAddress, clsSettings.PortNum, Path) With {.Query = Query}
        Using client As New WebClient
            Return client.DownloadString(Address.Uri)
        End Using
    End Function

End Class
