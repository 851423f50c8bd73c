Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass
Imports VStudioWDLL

Partial Public Class Application

    Private Sub App_Startup(sender As Object, e As StartupEventArgs)
        Dim wndCut As New frmCutting() ' Before initialize and create the main window
        If System.Diagnostics.Debugger.IsAttached Then
            LavorazioneShared.PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            LavorazioneShared.PathSettings &= "\VirtualApplicationPath"
        Else
            LavorazioneShared.PathSettings = My.Application.Info.DirectoryPath
        End If
        Try
            LavorazioneShared.VSettings = New Setting(LavorazioneShared.PathSettings & "\settings\settings.xml")
            If LavorazioneShared.VSettings.SmartCutOnlyPadMode Then
                Dim l = My.Computer.Screen.Bounds
                wndCut.Top = l.Height - 300
                wndCut.grdPrincipale.RowDefinitions(0).Height = GridLength.Auto
                wndCut.MinHeight = 0
                wndCut.Height = 165
                wndCut.txtL1Bis.Text = LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.SmartCut, 1)
                wndCut.ResizeMode = ResizeMode.NoResize
                wndCut.WindowState = WindowState.Normal
            Else
                'più grande di così non scherza, uno schermo ha questo spessore massimo
                If LavorazioneShared.VSettings.SmartCutMaximized Then
                    wndCut.Width = My.Computer.Screen.Bounds.Width
                    wndCut.Height = SystemParameters.MaximizedPrimaryScreenHeight - SystemParameters.WindowCaptionHeight + (SystemParameters.FixedFrameHorizontalBorderHeight * 2)
                    wndCut.Left = 0
                    wndCut.Top = 0
                End If
            End If
        Catch ex As Exception

        End Try

        '(so spontaneamente che va messo prima dello show.. la spiegazione di frmCutting è troppo lunga è in fondo al modulo comune).
        DoEvents(wndCut.Dispatcher) 'provi a spostare qui il doevents, così lasci il tempo per tutti gli eventi (da controllare con tempi lunghi)
        wndCut.ShowActivated = True
        wndCut.Show()
        DoEvents(wndCut.Dispatcher) 'provo a vedere se riesco a far renderizzare il tutto, ( dovrebbe accadere spontaneamente in una app ed attendere 300msec senza render..)

        'Don't try to defer rendering again you will lose time the deferring is done with the end user in mind 
        'so that if he/she is only going to interact with the top of a dialog in needs to rendere only that part the rest can be done while they are fiddleling with 
        'the controlf at the top.

        wndCut.UpdateLayout()
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        If e.Exception.GetType().Name = "CNCException" Then
            e.Handled = True
            Return
        End If
        'in base alla versione di .Net, posso anche interrompere l'uscita dal programma
        IO.File.WriteAllText("c:\selnovel\vstudio\lastUnhandledException.log", e.Exception.ToString())
        MsgBox("Unhandled Exception: " _
                     & e.Exception.Message _
                     & " - " _
                     & e.Exception.StackTrace _
                     & vbCrLf _
                     & If(e.Exception.InnerException IsNot Nothing, e.Exception.InnerException.Message, ""))
        e.Handled = True
    End Sub

    <System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
