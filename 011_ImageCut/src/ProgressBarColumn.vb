' Three value converters for WPF bindings. ProgressBarColumnVal and ProgressBarColumnMax pass the
' bound value through unchanged, and RectColumnFill turns a Color into a SolidColorBrush. Each
' ConvertBack has an empty body, so it returns Nothing, and values go in one direction only.
Imports System.Text
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ProgressBarColumnVal
    Implements IValueConverter


    ''' <summary>
    ''' The value comes back as the same object, with no type change, so the binding target must
    ''' already accept the source's type.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'output è il valore inserito nella prima colonna 
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    End Function
End Class


Public Class ProgressBarColumnMax
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        'output è il valore inserito nella prima colonna 
        Return value
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    End Function
End Class


Public Class RectColumnFill
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' A value that isn't a boxed Color makes this cast throw.
        Dim c As Color = CType(value, Color)
        ' A new brush is built on every conversion, so each bound row gets its own brush instance.
        Return New SolidColorBrush(c)
    End Function

    ''' <summary>
    ''' With no body this returns Nothing, so a two-way binding writes nothing usable back.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    End Function
End Class
