' WPF value converters for data-grid bindings, plus a plain record with a name and a Long count.
' Each converter maps one bound value to a display value: a Visibility from a marker value, a
' SolidColorBrush from a Color, or an image resource path from a flag or a tool code. They keep no
' state and convert one way only. ConvertBack has no body, so it returns Nothing.
Imports VStudioWDLL
Imports System.Windows.Data
Imports System.Windows.Media
Imports VStudioClass

Namespace Global.VStudioWDLL
Public Class DataRecordingProject
    Public Property Name As String
    Public Property Done As Long
End Class
Public Class RectColumnVisibility
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The Object is compared with the five-dash marker text, and only that exact text hides
        ' the element. Hidden keeps the element's layout space, unlike Collapsed. Any other value,
        ' including an empty string or Nothing, stays visible.
        Select Case value
            Case "-----"
                Return System.Windows.Visibility.Hidden
            Case Else
                Return System.Windows.Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function
End Class

Public Class RectColumnFill
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim dummy As Object = value
        Dim dummycolor As Color
        ' A null value becomes the default Color, whose four channels are all zero, so the brush
        ' is fully transparent. Otherwise the Object is converted to Color at run time, and a
        ' value of any other type throws InvalidCastException.
        If value Is Nothing Then Dim emptycolor As New Color : dummycolor = emptycolor Else dummycolor = dummy
        Return New SolidColorBrush(dummycolor)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function

End Class

Public Class HeadMessVisibility
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' Only the number -1000 hides the element, and Hidden keeps its layout space. Any other
        ' value, such as 0 or -999, shows it.
        Select Case value
            Case -1000
                Return System.Windows.Visibility.Hidden
            Case Else
                Return System.Windows.Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function
End Class
Public Class BladeMessVisibility
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The logic is the same as in HeadMessVisibility, but the two are separate types, so
        ' changing one does not change the other.
        Select Case value
            Case -1000
                Return System.Windows.Visibility.Hidden
            Case Else
                Return System.Windows.Visibility.Visible
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function
End Class
Public Class EditColumnSource
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value "F" gives an empty string instead of a path. Any other value, including
        ' Nothing, gives the pencil image's resource path inside the application assembly.
        Select Case value
            Case "F"
                Return ""
            Case Else
                Return "/SmartCut;component/Immagini/pencil24.png"
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function
End Class

Public Class ToolColumnSource
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The tool is looked up by the bound code, and with no match the cell gets an empty
        ' string. Otherwise the path is built from the tool's Icon name: for example, Icon "abc"
        ' gives the path ending in Immagini/abc.ico.
        Dim tt As Tools = GetToolByCode(value)
        If tt Is Nothing Then
            Return ""
        Else
            Return "/SmartCut;component/Immagini/" & tt.Icon & ".ico"
        End If

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

    End Function
End Class
End Namespace
