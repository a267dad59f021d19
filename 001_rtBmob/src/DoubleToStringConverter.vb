''' <summary>
''' Shows the slider's value in its thumb tool tip.
''' </summary>
Public Class DoubleToStringConverter
    Implements Windows.UI.Xaml.Data.IValueConverter

    ''' <summary>
    ''' Formats with exactly one decimal place, so 2.46 shows as "2.5" and 3 as "3.0". A Nothing
    ''' value converts to 0 and shows "0.0".
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, language As String) As Object Implements Windows.UI.Xaml.Data.IValueConverter.Convert
        Return CDbl(value).ToString("0.0")
    End Function

    ''' <summary>
    ''' Turns the shown text back into a Double, so "2.5" gives 2.5.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, language As String) As Object Implements Windows.UI.Xaml.Data.IValueConverter.ConvertBack
        Return CDbl(value)
    End Function
End Class
