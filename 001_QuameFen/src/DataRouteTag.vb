''' <summary>
''' Holds one route entry: a destination tag, a UseSourceTag flag, a source tag, a source data type,
''' a source value and a delay time. The parameterless constructor leaves these at their defaults;
''' the other assigns each of its six arguments to the matching property.
''' </summary>
Public Class DataRouteTag

    Public Property DestinationTag As String

    Public Property UseSourceTag As Boolean

    Public Property SourceTag As String

    Public Property SourceDataType As String

    Public Property SourceValue As String

    Public Property DelayTime As Double


    Public Sub New()

    End Sub

    Public Sub New(ByVal NewDestinationTag As String, ByVal NewUseSourceTag As Boolean, ByVal NewSourceTag As String, ByVal NewSourceDataType As String, ByVal NewSourceValue As String, ByVal NewDelayTime As Double)
        DestinationTag = NewDestinationTag
        UseSourceTag = NewUseSourceTag
        SourceTag = NewSourceTag
        SourceDataType = NewSourceDataType
        SourceValue = NewSourceValue
        DelayTime = NewDelayTime
    End Sub

End Class
