' Data holders with bindable properties, plus four WPF value converters that turn bound values
' into images, brushes and culture-formatted numbers. The converters are independent of each
' other. toolToImage is the only one that reads shared state, namely ParametriMacchina.listaTools.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
''' <summary>
''' One named size preset. The public fields hold the data, and the wrapper properties expose them
''' to WPF bindings, which resolve properties but not fields.
''' </summary>
Public Class DefaultSizes
    Public Description As String
    Public SizeX As Double
    Public SizeY As Double
    Public Um As String
    Public IsDefault As String
    Sub New()
    End Sub
    ''' <summary>
    ''' Sizes arrive as strings and are converted implicitly to Double using the current culture.
    ''' For example, "2,5" reads as 2.5 only where the comma is the decimal separator, and a
    ''' non-numeric string raises InvalidCastException.
    ''' </summary>
    Sub New(DescVal As String, SizeXval As String, SizeYVal As String, umVal As String, IsDefautltVal As String)
        Description = DescVal
        SizeX = SizeXval
        SizeY = SizeYVal
        Um = umVal
        IsDefault = IsDefautltVal
    End Sub
    Public Property DescritpionProperty As String
        Get
            Return Description
        End Get
        Set(value As String)
            Description = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the Double as a string in both directions, so a binding round trip uses the same
    ''' culture-dependent conversion as the constructor.
    ''' </summary>
    Public Property SizeXProperty As String
        Get
            Return SizeX
        End Get
        Set(value As String)
            SizeX = value
        End Set
    End Property
    Public Property SizeYProperty As String
        Get
            Return SizeY
        End Get
        Set(value As String)
            SizeY = value
        End Set
    End Property
    Public Property UmProperty As String
        Get
            Return Um
        End Get
        Set(value As String)
            Um = value
        End Set
    End Property
    Public Property IsDefaultPropety As String
        Get
            Return IsDefault
        End Get
        Set(value As String)
            IsDefault = value
        End Set
    End Property
End Class
Public Class MatCode
    Private _MatCode As String
    Public Property MaterialCode As String
        Get
            Return _MatCode
        End Get
        Set(value As String)
            _MatCode = value
        End Set
    End Property
End Class

Public Class SideToImage
    Implements IValueConverter

    ''' <summary>
    ''' Turns the bound string into a relative image URI; for example, Top loads /images/Top.png.
    ''' ConvertBack has no body and returns Nothing.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim input As String = CStr(value)
        Return New System.Windows.Media.Imaging.BitmapImage(New Uri("/images/" & input & ".png", UriKind.Relative))
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

    End Function

End Class

Public Class toolToImage
    Implements IValueConverter

    ''' <summary>
    ''' Returns the icon /Images/&lt;Icon&gt;.ico of the first tool in ParametriMacchina.listaTools
    ''' whose ToolCode equals the bound string. The members are resolved late-bound on Object, and
    ''' when no tool matches, the function returns Nothing.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim input As String = CStr(value)
        Dim Percorso As String

        For Each element As Object In ParametriMacchina.listaTools
            If element.ToolCode = input Then
                Percorso = "/Images/" & element.Icon & ".ico"
                Return New System.Windows.Media.Imaging.BitmapImage(New Uri(Percorso, UriKind.Relative))
            End If
        Next

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

    End Function

End Class

Public Class RectColumnFill
    Implements IValueConverter

    ''' <summary>
    ''' Wraps the bound Color in a SolidColorBrush. Nothing becomes a default Color with every
    ''' channel at zero, which is fully transparent, and a value that is not a Color raises
    ''' InvalidCastException.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim fillColor As Object
        fillColor = value
        Dim result As System.Windows.Media.Color
        If value Is Nothing Then
            Dim c As New Color
            result = c
        Else
            result = CType(fillColor, System.Windows.Media.Color)
        End If
        Return New System.Windows.Media.SolidColorBrush(result)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack

    End Function
End Class

Public NotInheritable Class CurrentCultureDoubleConverter
    Implements IValueConverter

    ''' <summary>
    ''' Checks the current culture, not the culture argument. With a dot separator the value passes
    ''' through unchanged; otherwise dots in its text become commas, so "12.5" becomes "12,5". That
    ''' branch calls ToString, so value must not be Nothing there.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." Then
            Return value
        Else
            Return value.ToString.Replace(".", ",")
        End If
    End Function

    ''' <summary>
    ''' Parses with the current culture and NumberStyles.Number, which accepts group separators, so
    ''' "1.234,5" gives 1234.5 under a comma culture. Non-string input or text that fails to parse
    ''' returns Nothing.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim id As Double
        If Double.TryParse(TryCast(value, String), NumberStyles.Number, CultureInfo.CurrentCulture, id) Then
            Return id
        End If
    End Function
End Class
