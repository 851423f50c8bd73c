' Stand-in for one member of Visual Basic's run-time library, Interaction.MsgBox, which fails where
' there is no interactive desktop (Mono without a display throws from the Windows Forms start-up).
' The library's messages (licence and dongle errors) then go to the trace and the call goes on as
' if the user had pressed OK; with a desktop the real MsgBox is shown.
Friend Module MsgBoxSenzaDesktop

    Friend Function MsgBox(Prompt As Object, Optional Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional Title As Object = Nothing) As MsgBoxResult
        If Environment.UserInteractive Then Return Interaction.MsgBox(Prompt, Buttons, Title)
        Trace.WriteLine(Prompt, "OC-Library")
        Return MsgBoxResult.Ok
    End Function

End Module
