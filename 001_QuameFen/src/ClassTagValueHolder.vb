''' <summary>
''' Holds the tag value along with a timestamp and quality
''' </summary>
Friend Class ClassTagValueHolder

    ''' <summary>
    ''' Creates a new class and assigns the tag name
    ''' </summary>
    ''' <param name="NewTagName">The name of the tag</param>
    Friend Sub New(NewTagName As String)
        ' Only the name is set here; value and timestamp stay "?" and quality stays OFFLINE until
        ' the first update. Nothing or an empty name is stored unchecked.
        TagName = NewTagName
    End Sub

    ''' <summary>
    ''' Gets the tag name so that a lookup is not needed.
    ''' </summary>
    Friend Property TagName As String

    ''' <summary>
    ''' The value of the tag to store
    ''' </summary>
    Public Property TagValue As String = "?"

    ''' <summary>
    ''' The quality of the tag to store
    ''' </summary>
    Public Property Quality As QuameFen.TagStatus.TagState = TagStatus.TagState.OFFLINE

    ''' <summary>
    ''' The timestamp of when the tag was updated
    ''' </summary>
    Public Property TimeStamp As String = "?"

End Class
