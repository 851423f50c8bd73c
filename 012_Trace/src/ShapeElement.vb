Imports System.Windows
Imports System.Math
Imports VStudioClass
Imports System.Xml.Serialization

''' <summary>
''' Elementary Shape 
''' </summary>
Public Class ShapeElement

    ''' <summary>
    ''' Set the Tag of the ShapeElement
    ''' </summary>
    Public Property Tag() As String

    ''' <summary>
    ''' Geometrical Shape
    ''' </summary>
    Public Property Type() As EnumClass.Modalità

    ''' <summary>
    ''' Number of Linear Nodes 
    ''' </summary>
    Public Property Node() As Integer

    ''' <summary>
    ''' Properties of the ShapeElement
    ''' </summary>
    Public Property Nodes As List(Of Point)

    ''' <summary>
    ''' Identification of the Parent ShapeTag 
    ''' </summary>
    Public Property ParentShapeTag() As String


    Public Property ArcMode As EnumClass.ArcDirection

    Sub New()
        Nodes = New List(Of Point)
        Tag = "NULL"
        Type = EnumClass.Modalità.Null
        ParentShapeTag = ""
        Node = 0
        Nodes = New List(Of Point)
        ArcMode = EnumClass.ArcDirection.CCW
    End Sub


    Sub New(ByVal T As String, ByVal Parent As String, ByVal Ty As String, ByVal Cp As Integer, ByVal Cpts As List(Of Point))
        Nodes = New List(Of Point)
        If T = "" Then
            ' For example, Ty "2" gives a tag like "EL-2-427".
            Tag = "EL-" & Ty & "-" & Now.Millisecond
        Else
            Tag = T
        End If
        ParentShapeTag = Parent
        ' Ty must be a numeric string holding an enum value; text such as "Line" raises
        ' InvalidCastException.
        Type = CInt(Ty)
        Node = Cp
        Nodes = New List(Of Point)
        ' The points are copied into this element's own list, so later changes to the Cpts list do
        ' not reach Nodes.
        Nodes.InsertRange(0, Cpts)
        Build()
    End Sub
    ''' <summary>
    ''' Same as the overload above but also sets ArcMode; that overload leaves ArcMode at the enum's
    ''' zero value, while New() sets CCW.
    ''' </summary>
    Sub New(ByVal T As String, ByVal Parent As String, ByVal Ty As String, ByVal ArcM As EnumClass.ArcDirection, ByVal Cp As Integer, ByVal Cpts As List(Of Point))
        Nodes = New List(Of Point)
        If T = "" Then
            Tag = "EL-" & Ty & "-" & Now.Millisecond
        Else
            Tag = T
        End If
        ParentShapeTag = Parent
        Type = CInt(Ty)
        Node = Cp
        ArcMode = ArcM
        Nodes = New List(Of Point)
        Nodes.InsertRange(0, Cpts)
        Build()
    End Sub

    Sub Build()
        Select Case Type
            Case EnumClass.Modalità.Null
            Case EnumClass.Modalità.Line
            Case EnumClass.Modalità.Spline
            Case EnumClass.Modalità.Arc
            Case EnumClass.Modalità.Ellipse
            Case EnumClass.Modalità.Circle
            Case EnumClass.Modalità.Rectangle
        End Select
    End Sub


    ''' <summary>
    ''' It Empties the ShapeElement and it replaces NULL value in all field 
    ''' </summary>
    Sub Clear()
        ' Resets to the same values New() sets; Nodes is emptied in place, so the same list
        ' instance is kept.
        Tag = "NULL"
        Type = EnumClass.Modalità.Null
        ParentShapeTag = ""
        Node = 0
        ArcMode = EnumClass.ArcDirection.CCW
        Nodes.Clear()
    End Sub

    ''' <summary>
    ''' Check if the ShapeElement is Empty or not 
    ''' </summary>
    Function IsEmpty() As Boolean
        ' Only the "NULL" tag decides emptiness: an element with nodes but that tag counts as
        ' empty.
        If Tag = "NULL" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Create a dubplicate of the Selected ShapeElement and return it
    ''' </summary>
    Function clone() As ShapeElement
        ' The initializer runs New() first, which gives the copy its own Nodes list.
        Dim T As New ShapeElement With {.Tag = Tag, .Type = Type, .Node = Node, .ArcMode = ArcMode}
        T.Nodes.InsertRange(0, Nodes)
        T.ParentShapeTag = ParentShapeTag
        Return T
    End Function

    ''' <summary>
    ''' Calculate the Height of the ShapeElement
    ''' </summary>
    ''' <returns>Height of the ShapeElement</returns>
    Function Height() As Double
        ' Results are right only while coordinates stay within ±100000000; with no nodes this
        ' returns -200000000.
        Dim maxY As Double = -100000000
        Dim minY As Double = 100000000
        For Each Pt As Point In Nodes
            minY = Min(minY, Pt.Y)
            maxY = Max(maxY, Pt.Y)
        Next
        Return Round(maxY - minY, 3)

    End Function

    ''' <summary>
    ''' Calculate the Width of the ShapeElement
    ''' </summary>
    ''' <returns>Width of the ShapeElement</returns>
    Function Width() As Double
        ' Same bounds as Height: with no nodes this returns -200000000.
        Dim maxX As Double = -100000000
        Dim minX As Double = 100000000

        For Each Pt As Point In Nodes
            minX = Min(minX, Pt.X)
            maxX = Max(maxX, Pt.X)

        Next
        Return Round(maxX - minX, 3)
    End Function

End Class
