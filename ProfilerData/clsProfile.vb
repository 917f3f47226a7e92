Imports System.Globalization

''' <summary>
''' One profile of a DVD Profiler collection, read from the collection's XML export (root
''' Collection, one DVD element a profile). Missing text reads as empty, an empty number as 0 and
''' an empty date as no date.
''' </summary>
Public Class clsProfile

    Public Class AudioTrack
        Public AudioContent As String
    End Class

    Public Class FormatInfo
        Public FormatVideoStandard As String
        Public FormatAspectRatio As String
    End Class

    Public Class PurchaseData
        Public PurchaseDate As Date
    End Class

    ''' <summary>
    ''' The export's media type elements and the names shown for them, in the order shown.
    ''' </summary>
    Private Shared ReadOnly MediaElements() As String = {"DVD", "HDDVD", "BluRay", "UltraHD"}
    Private Shared ReadOnly MediaNames() As String = {"DVD", "HD DVD", "Blu-ray", "Ultra HD"}

    Public ID As String
    Public Title As String
    Public OriginalTitle As String
    Public CollectionNumber As Integer
    Public DistTrait As String
    Public ID_LocalityDesc As String
    Public ProductionYear As Integer
    Public RunningTime As Integer
    Public Released As Date
    Public MediaTypes() As String
    Public Regions() As String
    Public Audio() As AudioTrack
    Public SubTitles() As String
    Public Genres() As String
    Public Format As New FormatInfo
    Public PurchaseInfo As New PurchaseData
    ''' <summary>
    ''' The parent profile's ID, empty when the profile is in no box set.
    ''' </summary>
    Public BoxSetParent As String
    Public IsBoxSetParent As Boolean
    Public IsBoxSetChild As Boolean

    Public Sub New(DVD As XElement)
        ID = Text(DVD, "ID")
        Title = Text(DVD, "Title")
        OriginalTitle = Text(DVD, "OriginalTitle")
        CollectionNumber = Number(DVD, "CollectionNumber")
        DistTrait = Text(DVD, "DistTrait")
        ID_LocalityDesc = Text(DVD, "ID_LocalityDesc")
        ProductionYear = Number(DVD, "ProductionYear")
        RunningTime = Number(DVD, "RunningTime")
        Released = ReadDate(DVD, "Released")

        Dim Media As XElement = DVD.Element("MediaTypes")
        MediaTypes = Enumerable.Range(0, MediaElements.Length).
            Where(Function(i) String.Equals(Text(Media, MediaElements(i)), "true", StringComparison.OrdinalIgnoreCase)).
            Select(Function(i) MediaNames(i)).ToArray

        Regions = DVD.Elements("Regions").Elements("Region").Select(Function(e) e.Value).ToArray
        Audio = DVD.Elements("Audio").Elements("AudioTrack").Select(Function(e) New AudioTrack With {.AudioContent = Text(e, "AudioContent")}).ToArray
        SubTitles = DVD.Elements("Subtitles").Elements("Subtitle").Select(Function(e) e.Value).ToArray
        Genres = DVD.Elements("Genres").Elements("Genre").Select(Function(e) e.Value).ToArray

        Format.FormatVideoStandard = Text(DVD.Element("Format"), "FormatVideoStandard")
        Format.FormatAspectRatio = Text(DVD.Element("Format"), "FormatAspectRatio")
        PurchaseInfo.PurchaseDate = ReadDate(DVD.Element("PurchaseInfo"), "PurchaseDate")

        BoxSetParent = Text(DVD.Element("BoxSet"), "Parent")
        IsBoxSetChild = BoxSetParent <> String.Empty
        IsBoxSetParent = DVD.Elements("BoxSet").Elements("Contents").Elements("Content").Any
    End Sub

    ''' <summary>
    ''' Reads every profile of the collection export at Path, in file order.
    ''' </summary>
    Public Shared Function ReadCollection(Path As String) As List(Of clsProfile)
        Return XDocument.Load(Path).Root.Elements("DVD").Select(Function(e) New clsProfile(e)).ToList
    End Function

    Private Shared Function Text(Parent As XElement, Name As String) As String
        Return If(Parent?.Element(Name)?.Value, String.Empty)
    End Function

    Private Shared Function Number(Parent As XElement, Name As String) As Integer
        Dim Value As String = Text(Parent, Name)
        Return If(Value = String.Empty, 0, Integer.Parse(Value, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function ReadDate(Parent As XElement, Name As String) As Date
        Dim Value As String = Text(Parent, Name)
        Return If(Value = String.Empty, Nothing, Date.Parse(Value, CultureInfo.InvariantCulture))
    End Function

End Class
