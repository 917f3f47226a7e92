' Shared module state: a TitleID array, profiles keyed by string, and a sorted special-item list.
Imports Microsoft.VisualBasic.ApplicationServices.ApplicationBase
Imports ProfilerData.ProData

Friend Module modCommon
    Friend g_List() As TitleID
    Friend g_Dict As Dictionary(Of String, ProfilerData.clsProfile)
    Friend g_SpecialList As New SortedList(Of String, SpecialItem)
End Module
