Imports Xunit

Public Class CollectionTests

    ''' <summary>
    ''' Writes the given DVD elements under a Collection root to a new temporary file. It returns
    ''' that file's path for LoadCollection.
    ''' </summary>
    Private Shared Function Export(ParamArray DVDs() As XElement) As String
        Dim Path As String = IO.Path.GetTempFileName
        Dim Doc As New XDocument(New XElement("Collection", DVDs))
        Doc.Save(Path)
        Return Path
    End Function

    <Fact>
    Public Sub LoadFillsTheListsInTitleOrder()
        ' The five profiles cover a television genre, a fully filled profile, a second "Alien"
        ' whose elements are empty or absent, a box-set child and its parent.
        clsProfiler.LoadCollection(Export(
            <DVD><ID>T1</ID><Title>Twin Peaks</Title><ProductionYear>1990</ProductionYear>
                <MediaTypes><DVD>true</DVD></MediaTypes>
                <Genres><Genre>Drama</Genre><Genre>Television</Genre></Genres></DVD>,
            <DVD><ID>A1</ID><Title>Alien</Title><OriginalTitle>Alien (1979)</OriginalTitle>
                <CollectionNumber>12</CollectionNumber><DistTrait>Director's Cut</DistTrait>
                <ID_LocalityDesc>United Kingdom</ID_LocalityDesc><ProductionYear>1979</ProductionYear>
                <RunningTime>117</RunningTime><Released>2004-01-10</Released>
                <MediaTypes><DVD>true</DVD><HDDVD>false</HDDVD><BluRay>true</BluRay><UltraHD>false</UltraHD></MediaTypes>
                <Regions><Region>2</Region><Region>4</Region></Regions>
                <Audio><AudioTrack><AudioContent>English</AudioContent></AudioTrack></Audio>
                <Subtitles><Subtitle>Danish</Subtitle></Subtitles>
                <Format><FormatAspectRatio>2.35</FormatAspectRatio><FormatVideoStandard>PAL</FormatVideoStandard></Format>
                <PurchaseInfo><PurchaseDate>2005-12-24</PurchaseDate></PurchaseInfo>
                <Genres><Genre>Horror</Genre></Genres></DVD>,
            <DVD><ID>A2</ID><Title>Alien</Title><CollectionNumber/><ProductionYear>1979</ProductionYear><Released/>
                <MediaTypes><BluRay>true</BluRay></MediaTypes></DVD>,
            <DVD><ID>C1</ID><Title>Casablanca</Title><BoxSet><Parent>B0</Parent><Contents/></BoxSet></DVD>,
            <DVD><ID>B0</ID><Title>Box Set</Title><BoxSet><Parent/><Contents><Content>C1</Content></Contents></BoxSet></DVD>))

        ' g_List keeps the export's file order.
        Assert.Equal({"T1", "A1", "A2", "C1", "B0"}, g_List.Select(Function(t) t.ID))
        Assert.Equal("Twin Peaks", g_List(0).Title)
        ' Sorted by the "Title|ID" keys: "Alien|A1" < "Alien|A2" < "Box Set|B0" < "Casablanca|C1"
        ' < "Twin Peaks|T1". So A1 and A2, which share a title, are ordered by ID.
        Assert.Equal({"A1", "A2", "B0", "C1", "T1"}, g_SpecialList.Values.Select(Function(s) s.ID))

        Dim Special = g_SpecialList.Values.ToDictionary(Function(s) s.ID)
        Assert.True(Special("T1").IsTelevision)
        Assert.False(Special("A1").IsTelevision)
        Assert.Equal("B0", Special("C1").ParentID)
        ' A1 has no BoxSet element, so the missing Parent reads as empty text.
        Assert.Equal(String.Empty, Special("A1").ParentID)
        Assert.Equal(1979, Special("A1").ProdYear)
        Assert.Equal("Alien (1979)", Special("A1").OriginalTitle)

        With g_Dict("A1")
            Assert.Equal("Alien", .Title)
            Assert.Equal(12, .CollectionNumber)
            Assert.Equal("Director's Cut", .DistTrait)
            Assert.Equal("United Kingdom", .ID_LocalityDesc)
            Assert.Equal(117, .RunningTime)
            ' "2004-01-10" is parsed with the invariant culture, so the date does not depend on
            ' the machine's settings.
            Assert.Equal(#1/10/2004#, .Released)
            ' Only the media elements that are "true" are kept, named and ordered as in
            ' MediaElements: DVD before Blu-ray.
            Assert.Equal("DVD, Blu-ray", String.Join(", ", .MediaTypes))
            Assert.Equal({"2", "4"}, .Regions)
            Assert.Equal("English", .Audio.Single.AudioContent)
            Assert.Equal({"Danish"}, .SubTitles)
            Assert.Equal("PAL", .Format.FormatVideoStandard)
            Assert.Equal("2.35", .Format.FormatAspectRatio)
            Assert.Equal(#12/24/2005#, .PurchaseInfo.PurchaseDate)
            Assert.False(.IsBoxSetParent Or .IsBoxSetChild)
        End With
        With g_Dict("A2")
            ' The empty CollectionNumber and Released elements read as 0 and as no date.
            Assert.Equal(0, .CollectionNumber)
            Assert.Equal(Nothing, .Released)
            ' Only BluRay is present, so the other media types are simply absent rather than
            ' false.
            Assert.Equal({"Blu-ray"}, .MediaTypes)
            Assert.Empty(.Regions)
        End With
        Assert.True(g_Dict("B0").IsBoxSetParent)
        ' B0's Parent element is empty, so it is not a child, but its Content makes it a parent.
        Assert.False(g_Dict("B0").IsBoxSetChild)
        Assert.True(g_Dict("C1").IsBoxSetChild)
        Assert.Equal("B0", g_Dict("C1").BoxSetParent)
        ' C1's Contents element has no Content children, so C1 is not a parent.
        Assert.False(g_Dict("C1").IsBoxSetParent)

        ' Loading again replaces what was there.
        clsProfiler.LoadCollection(Export(<DVD><ID>X1</ID><Title>Xanadu</Title></DVD>))
        ' The second load holds one profile, so all three lists must have dropped the five
        ' profiles from the first load.
        Assert.Equal({"X1"}, g_SpecialList.Values.Select(Function(s) s.ID))
        Assert.Equal(1, g_Dict.Count)
        Assert.Single(g_List)
    End Sub

End Class
