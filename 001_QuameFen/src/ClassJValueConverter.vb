' Three one-way WPF binding converters. The first formats Json.NET JValue tokens for display. The
' other two treat the binding's ConverterParameter as the name of a parameterless public method
' and call it by reflection on the bound object. The third also unwraps the method's JToken
' sequence into the children of its first token. Every ConvertBack throws, so these converters
' suit only OneWay or OneTime bindings.
Imports System.Globalization
Imports System.Windows.Data
Imports Newtonsoft.Json.Linq

Public NotInheritable Class JValueConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim jValue As JValue = TryCast(value, JValue)
        If jValue IsNot Nothing Then
            Select Case jValue.Type
                Case JTokenType.[String]
                    ' A string token whose value is abc displays with the quotes included, so
                    ' strings stand apart from numbers and booleans.
                    Return """" & jValue.Value & """"

                Case JTokenType.[Null]
                    Return "Null"
            End Select
        End If
        ' Other token types, and values that are not a JValue, pass through unchanged.
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException(Me.[GetType]().Name & " can only be used for one way conversion.")
    End Function

End Class

''' <summary>
''' Bind to a method on an object with a string parameter and return the method result
''' </summary>
Public NotInheritable Class MethodToValueConverter : Implements IValueConverter

    Private Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim methodName As String = TryCast(parameter, String)
        If value Is Nothing OrElse methodName Is Nothing Then Return Nothing
        ' Find the parameterless method with matching name
        Dim method As Reflection.MethodInfo = value.[GetType]().GetMethod(methodName, New Type() {})
        ' A missing method yields Nothing rather than an exception, so a mistyped parameter shows
        ' an empty value.
        If method Is Nothing Then Return Nothing

        Return method.Invoke(value, New Object() {})
    End Function

    Private Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException(Me.[GetType]().Name & " can only be used for one way conversion.")
    End Function

End Class

Friend Class ComplexPropertyMethodToValueConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim methodName As String = TryCast(parameter, String)
        If value Is Nothing OrElse methodName Is Nothing Then Return Nothing
        ' Find the parameterless method with matching name
        Dim method As Reflection.MethodInfo = value.[GetType]().GetMethod(methodName, New Type() {})
        If method Is Nothing Then Return Nothing
        ' The method must return an IEnumerable(Of JToken) with at least one item. Otherwise the
        ' cast or First throws.
        Return CType(method.Invoke(value, New Object() {}), IEnumerable(Of JToken)).First().Children()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException(Me.[GetType]().Name & " can only be used for one way conversion.")
    End Function
End Class
