''' <summary>
''' Exposes the executing assembly's metadata through a Visual Basic AssemblyInfo wrapper, building
''' a new wrapper on every read.
''' </summary>
Class Application
    Inherits System.Windows.Application
    <Global.System.Diagnostics.DebuggerHidden()>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
End Class
