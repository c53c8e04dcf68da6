''' <summary>
''' Represents a single AB PLC tag for export/import
''' </summary>
Public Class AB_Tag
    ''' <summary>
    ''' Plain data holder: all three values are strings with no validation.
    ''' </summary>
    Property TagName As String
    Property TagAddress As String
    Property TagDataType As String
End Class
