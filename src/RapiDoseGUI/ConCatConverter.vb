''' <summary>
''' Joins the ToString text of each bound value, using the converter parameter as the separator, and
''' trims the result. Nothing values count as empty, so {"A", Nothing, "B"} with parameter "-" gives
''' "A--B". The parameter is read only between values, so a single value needs none. ConvertBack
''' returns Nothing.
''' </summary>
Public Class ConcatConverter : Implements System.Windows.Data.IMultiValueConverter
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim strConCat As String = ""
        For i As Integer = 0 To values.Count - 1
            strConCat += If(values(i) Is Nothing, "", values(i).ToString)
            If i <> values.Count - 1 Then
                strConCat += parameter.ToString
            End If
        Next
        Return strConCat.Trim
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
