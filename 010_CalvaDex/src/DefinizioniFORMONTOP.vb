' DefinizioniFORMONTOP: keeps a form above the other windows (FormOnTop) and tells whether the form last
' put on top is minimized (Minimized). Used by Form1 here and by 026_WebCam's frmMain/frmMainR.
Module DefinizioniFORMONTOP

    Private FormInPrimoPiano As Form

    Public Sub FormOnTop(ByVal frm As Form, ByVal OnTop As Boolean)
        FormInPrimoPiano = frm
        frm.TopMost = OnTop
    End Sub

    Public ReadOnly Property Minimized As Boolean
        Get
            Return FormInPrimoPiano IsNot Nothing AndAlso FormInPrimoPiano.WindowState = FormWindowState.Minimized
        End Get
    End Property

End Module
