Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary


''' <summary>
''' Turns a list of values into one byte array with BinaryFormatter and back; FromByte returns the
''' values only when the bytes hold a serialized Object array.
''' </summary>
Public Class ClassByteConvert

    '//Convert a object array to byte array
    Public Shared Function ToByte(ByVal ParamArray ValuesArray As Object()) As Byte()
        ' A Nothing array gives Nothing. Any value that cannot be serialized makes Serialize
        ' throw, and the exception is passed on to the caller.
        If ValuesArray Is Nothing Then
            Return Nothing
        End If

        Try
            Dim binaryFormatter As New BinaryFormatter()
            Dim memoryStream As New MemoryStream()
            ' The whole array is written as one object, so ToByte(1, "a") yields a stream holding
            ' a two-element Object array.
            binaryFormatter.Serialize(memoryStream, ValuesArray)
            Return memoryStream.ToArray()
        Catch
            Throw
        End Try
    End Function

    '// Convert a byte array to the object array.
    Public Shared Function FromByte(ByVal data As Byte()) As Object()
        If data Is Nothing Then
            Return Nothing
        End If

        Try
            Dim binaryFormatter As New BinaryFormatter()
            Dim memoryStream As New MemoryStream(data)

            memoryStream.Position = 0
            ' TryCast gives Nothing when the stream decodes to anything other than an Object
            ' array.
            Return TryCast(binaryFormatter.Deserialize(memoryStream), Object())
        Catch ex As Exception
            Dim ErrorMessage As String = ex.Message
            ' Truncated or unreadable bytes also give Nothing, so a caller sees the same result as
            ' for a Nothing input.
            Return Nothing
        End Try
    End Function

End Class
