''' <summary>
''' Holds one tag's name, address, data type, source and driver settings as plain properties, with
''' PollRate starting at 1.
''' </summary>
Public Class FENREVEL_Tag
    Public Property TagName As String
    Public Property TagAddress As String
    Public Property TagDataType As String
    Public Property FENREVELTagName As String
    Public Property FENREVELDataType As String

    Public Property Source As String
    Public Property DriverInterface As String

    Public Property AB_DataType As Object

    'Startup properties
    Public Property PollRate() As Double = 1

End Class
