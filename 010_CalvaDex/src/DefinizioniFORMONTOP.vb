' DefinizioniFORMONTOP: keeps a form above the other windows (FormOnTop) and tells whether the program runs
' minimized (Minimized): started with MINIMIZED (as 011 starts cam\webcam.exe for a cutting cycle) or the form last
' put on top is minimized. Used by Form1 here and by 026_WebCam's frmMain/frmMainR.
Module DefinizioniFORMONTOP

    Private FormInPrimoPiano As Form

    Public Sub FormOnTop(ByVal frm As Form, ByVal OnTop As Boolean)
        FormInPrimoPiano = frm
        frm.TopMost = OnTop
    End Sub

    Public ReadOnly Property Minimized As Boolean
        Get
            If My.Application.CommandLineArgs.Contains("MINIMIZED") Then Return True
            Return FormInPrimoPiano IsNot Nothing AndAlso FormInPrimoPiano.WindowState = FormWindowState.Minimized
        End Get
    End Property

End Module
