Imports ProfilerData
Imports ProfilerData.ProData

''' <summary>
''' Loads a collection export into the program-wide lists, and shows profiles in DVD Profiler.
''' </summary>
Public Class clsProfiler

    ''' <summary>
    ''' Fills g_List, g_Dict and g_SpecialList from the export at Path, replacing what they held.
    ''' g_SpecialList is keyed by title, then ID, so the scan meets the profiles in title order.
    ''' </summary>
    Public Shared Sub LoadCollection(Path As String)
        Dim Profiles As List(Of clsProfile) = clsProfile.ReadCollection(Path)
        g_List = Profiles.Select(Function(p) New TitleID With {.ID = p.ID, .Title = p.Title}).ToArray
        g_Dict = Profiles.ToDictionary(Function(p) p.ID)
        g_SpecialList.Clear()
        For Each p In Profiles
            g_SpecialList.Add($"{p.Title}|{p.ID}", New SpecialItem With {
                .ID = p.ID,
                .Title = p.Title,
                .OriginalTitle = p.OriginalTitle,
                .IsTelevision = p.Genres.Contains("Television"),
                .ParentID = p.BoxSetParent,
                .ProdYear = p.ProductionYear})
        Next
    End Sub

    ''' <summary>
    ''' With HTTPJolie in use, asks it to show the profile in DVD Profiler.
    ''' </summary>
    Public Shared Sub SelectProfile(ID As String)
        If clsSettings.UseHttpJolie Then clsJolie.SelectProfile(ID)
    End Sub

End Class
