' Checks a published version list to see whether a newer release of a program exists. Each
' CheckUpdate overload works out a program name and a three-part version, then calls the string
' overload. That overload downloads the list into the shared dictionary, looks up the name, and
' compares versions numerically. An empty string means no update, and so does any failure.
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Net

Public Class clsUpdate

    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile = "http://updates.example/Versions.txt"

    ''' <summary>
    ''' Returns the listed version only when it differs from CurrentVersion and is numerically
    ''' greater; otherwise it returns an empty string.
    ''' </summary>
    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String

        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then
                Return String.Empty
            End If
            If Not BuildDictionary() Then
                Return String.Empty
            End If
            If Not dict.ContainsKey(ProgName) Then
                Return String.Empty
            End If
            ' This exact string match is a quick path; "1.2.3" against "1.02.3" falls through to
            ' the numeric comparison in NewExists.
            If dict.Item(ProgName) = CurrentVersion Then
                Return String.Empty
            End If
            Dim NewVer As String = dict.Item(ProgName)
            If Not NewExists(ProgName, CurrentVersion) Then
                Return String.Empty
            End If
            Return NewVer
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function
    Public Shared Function CheckUpdate(assembly As Reflection.Assembly) As String
        Dim Parts() As String = assembly.FullName.Split(","c)
        Dim ProgName As String = Parts(0)
        Parts = Parts(1).Split("="c)(1).Split("."c)
        Dim CurrentVersion As String = String.Join(".", Parts(0), Parts(1), Parts(2))
        Return CheckUpdate(ProgName, CurrentVersion)
    End Function
    Public Shared Function CheckUpdate() As String
        Dim ver As Version = My.Application.Info.Version
        Dim CurrentVersion = $"{ver.Major}.{ver.Minor}.{ver.Build}"
        ver = Nothing

        Return CheckUpdate(My.Application.Info.ProductName, CurrentVersion)
    End Function
    ''' <summary>
    ''' The dictionary is rebuilt on each call. The result is True only if at least one valid row
    ''' was added.
    ''' </summary>
    Private Shared Function BuildDictionary() As Boolean
        Dim Retval As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Dim client As WebClient = New WebClient()
            Dim sr As IO.Stream
            Try
                client.Headers.Add("User-Agent: Other")
                sr = client.OpenRead(VersionFile)
            Catch e As Exception
                ' A download failure returns False without showing an error.
                Return False
            End Try


            ' Closing the reader closes the response stream and so releases the connection.
            Using reader As New StreamReader(sr)
                While reader.Peek >= 0
                    ' Split with no arguments splits on whitespace, so each usable line is "Name
                    ' Version"; lines with any other field count are skipped.
                    Dim row() As String = reader.ReadLine.Split
                    If row.Count = 2 Then
                        ' A repeated name makes Add throw, which the outer handler reports, and
                        ' rows read before it stay in the dictionary.
                        dict.Add(row(0), row(1))
                        Retval = True
                    End If
                End While
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return Retval
    End Function
    ''' <summary>
    ''' Compares major, then minor, then build; for example, current 1.4.9 against listed 1.5.0 has
    ''' equal majors, then 4 &lt; 5, so the result is True.
    ''' </summary>
    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim CurrArray() As String = CurrentVersion.Split(".")
            Dim NewArray() As String = dict.Item(ProgName).Split(".")
            If CInt(CurrArray(0)) > CInt(NewArray(0)) Then
                Return False
            ElseIf CInt(CurrArray(0)) < CInt(NewArray(0)) Then
                Return True
            End If
            If CInt(CurrArray(1)) > CInt(NewArray(1)) Then
                Return False
            ElseIf CInt(CurrArray(1)) < CInt(NewArray(1)) Then
                Return True
            End If
            If CInt(CurrArray(2)) > CInt(NewArray(2)) Then
                Return False
            ElseIf CInt(CurrArray(2)) < CInt(NewArray(2)) Then
                Return True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        ' Reached when all three parts are equal, or after a non-numeric part or a version with
        ' fewer than three parts throws.
        Return False

    End Function
End Class
