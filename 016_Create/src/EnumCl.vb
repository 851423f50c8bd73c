''' <summary>
''' Groups enumerations; CreateClip reads FrameJointType, drawing Butt as rectangles and any other
''' value as miters.
''' </summary>
Public Class EnumCl
    Enum LayerProcessType
        Cut
        Drop
        Pen
        Debossing
        VGroove
        RevCut
        Creasing
        Perforating
    End Enum

    Enum FrameJointType
        Miter
        Butt
    End Enum
End Class
