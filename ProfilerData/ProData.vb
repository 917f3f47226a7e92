''' <summary>
''' The short records that the program keeps of each profile of a collection.
''' </summary>
Public Class ProData

    Public Structure TitleID
        Public ID As String
        Public Title As String
    End Structure

    ''' <summary>
    ''' What the double-dip scan compares. ParentID is the box-set parent's ID, empty when none.
    ''' </summary>
    Public Structure SpecialItem
        Public ID As String
        Public Title As String
        Public OriginalTitle As String
        Public IsTelevision As Boolean
        Public ParentID As String
        Public ProdYear As Integer
    End Structure

End Class
