' Gives WPF code the same My.Computer, My.User, My.Log, My.Application and My.Windows shortcuts
' that other Visual Basic project types get, as properties of a module that HideModuleName lets
' callers reach as My.X. Computer, User, Log and the MyWindows object each come from their own
' ThreadSafeObjectProvider, which creates its object on first use and hands that object back on
' later calls from the same thread. MyWindows keeps one default instance per window type in a
' public field. Reading a window property creates the window through Create__Instance__ if the
' field is Nothing; assigning Nothing clears the field through Dispose__Instance__; assigning any
' other value throws.
Option Strict Off
Option Explicit On

Namespace My
    '''<summary>
    ''' Module provided to achieve parity with My.Application, My.User, My.Computer, My.Resources and My.Settings in WPF applications. 
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' None of the four providers creates its object when the module loads; the object is built
        ''' on the first GetInstance call made through the matching property below.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' The provider keeps a separate object for each thread, so every MyWindows field, and
        ''' every window cached in it, belongs to the thread that read it. A second thread reading
        ''' My.Windows gets its own MyWindows with all fields still Nothing.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

#If _MyType <> "WindowsFormsWithCustomSubMain" Then
        ''' <summary>
        ''' Provides access to WPF application-object properties and methods.
        ''' </summary>
        Friend ReadOnly Property Application() As Application
            Get
                ' Application.Current is the running WPF application object. The CType throws
                ' InvalidCastException when that object is not of this Application type, and
                ' yields Nothing when no application object exists. The property is compiled only
                ' when _MyType is not "WindowsFormsWithCustomSubMain".
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
#End If

        ''' <summary>
        ''' Provides access to WPF related computer information.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Nothing is cached here; every read goes through the provider, which supplies the
                ' Computer object already held for the calling thread.
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF related user information.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                ' Nothing is cached here either; each read asks s_User's provider, so repeated
                ' reads on one thread share a single User object.
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Provides access to WPF application-log object
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Reads on the same thread return the same Log object, so whatever one caller sets
                ' on it applies to later callers on that thread.
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns collection of directly created windows within WPF application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
         Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' DebuggerHidden makes the debugger step over this getter, so stepping into
                ' My.Windows.X lands in the window property itself. The MyWindows object returned
                ' is the one all window properties below read and write.
                Return s_Windows.GetInstance()
            End Get
        End Property


        ''' <summary>
        ''' Provides access to objects contained in the collection obtained by the My.Windows property.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
         <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
         Friend NotInheritable Class MyWindows

#Region " Code to support default instances of windows "
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, and on a new thread it starts as
            ''' Nothing. While a window is being built, the table holds that window's type as a key.
            ''' Between creations it is empty but is not reset to Nothing.
            ''' </summary>
            <Global.System.ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable
            ''' <summary>
            ''' Returns Instance unchanged when it is not Nothing; otherwise builds a new T with its
            ''' parameterless constructor. The argument is ByVal, so the function cannot fill the
            ''' caller's field itself: each getter stores the result back. The constraints accept
            ''' only Window subclasses with a public parameterless constructor, so a window type
            ''' lacking one cannot be given a property here.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal Instance As T) As T
                ' This Nothing test is the whole laziness rule. An empty field triggers
                ' construction; a filled field is passed straight through.
                If Instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' Guards against re-entry. If the MainWindow constructor reads
                        ' My.Windows.MainWindow, the getter still finds m_MainWindow Nothing,
                        ' because the assignment waits for the constructor to finish. It calls
                        ' back in here, finds GetType(MainWindow) already in the table and throws.
                        ' Without the check, the calls would recurse until the stack overflowed.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            ' Only the same type counts. A constructor for frmWait that reads
                            ' My.Windows.frmPrint is allowed: both keys sit in the table together
                            ' until the inner creation ends.
                            Throw New Global.System.InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is created the first time any window is built on this thread
                        ' and is reused for later creations.
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' The stored value is Nothing because only the presence of the key matters.
                    ' Hashtable.Add would throw on a duplicate key, but the ContainsKey check
                    ' above rules that out.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The Return sits inside Try, so the Finally below runs before the new
                        ' window reaches the getter that stores it.
                        Return New T()
                    Finally
                        ' Removing the key in Finally also covers a constructor that throws. The
                        ' exception still reaches the caller and the field stays Nothing, and the
                        ' next read tries construction again instead of being treated as re-entry.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' The window's state is not inspected, so the same object comes back on every
                    ' read until the property is set to Nothing.
                    Return Instance
                End If
            End Function

            ''' <summary>
            ''' Takes the field ByRef, so assigning Nothing clears the caller's backing field
            ''' itself. The window gets no Close or other call; only the reference held by MyWindows
            ''' is dropped, and the next read of the property builds a new window.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' The public parameterless constructor is what lets s_Windows's provider create the
            ''' object. EditorBrowsable Never keeps it out of IntelliSense, since code is meant to
            ''' go through My.Windows.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                ' Nothing else is set up, so every window field starts as Nothing and each window
                ' is created only on its first read.
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Kept only to attach EditorBrowsable Never so it stays out of IntelliSense; behaviour
            ''' is Object's reference equality.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                ' Two MyWindows references are equal only when they are the same object, for
                ' example two reads of My.Windows on one thread.
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                ' Object's hash code, consistent with the reference-based Equals above.
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Overloads hides Object.GetType from callers of MyWindows and is marked
            ''' never-browsable. Because the class is NotInheritable, the constant it returns always
            ''' matches the object's runtime type.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                ' Object.ToString, which gives the type's full name; overridden only to carry the
                ' attribute.
                Return MyBase.ToString
            End Function

#End Region

            ''' <summary>
            ''' The field is public, so code can test m_frmBarCode IsNot Nothing to see whether the
            ''' window exists without the getter creating one as a side effect.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmBarCode As frmBarCode

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmBarCode
            ''' </summary>
            Public Property frmBarCode() As frmBarCode
                Get
                    ' First read: m_frmBarCode is Nothing, so Create__Instance__ builds a
                    ' frmBarCode and the assignment stores it. Second read: the stored window is
                    ' passed back and stored again unchanged, and no constructor runs.
                    m_frmBarCode = Create__Instance__(m_frmBarCode)
                    Return m_frmBarCode
                End Get
                Set(ByVal value As frmBarCode)
                    ' IsNot compares references. Assigning the window already held, or Nothing
                    ' while the field is already Nothing, skips the whole block and changes
                    ' nothing.
                    If value IsNot m_frmBarCode Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmBarCode)(m_frmBarCode)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Holds the default frmBatchFU2Converter for this MyWindows object, and so for the
            ''' thread that owns it. Windows made elsewhere with New frmBatchFU2Converter are never
            ''' stored here.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmBatchFU2Converter As frmBatchFU2Converter

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmBatchFU2Converter
            ''' </summary>
            Public Property frmBatchFU2Converter() As frmBatchFU2Converter
                Get
                    m_frmBatchFU2Converter = Create__Instance__(m_frmBatchFU2Converter)
                    Return m_frmBatchFU2Converter
                End Get
                Set(ByVal value As frmBatchFU2Converter)
                    If value IsNot m_frmBatchFU2Converter Then
                        If value IsNot Nothing Then
                            ' For example, My.Windows.frmBatchFU2Converter = New
                            ' frmBatchFU2Converter() reaches this line and throws
                            ' ArgumentException, so the default instance can only be replaced by
                            ' clearing it and reading again.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmBatchFU2Converter)(m_frmBatchFU2Converter)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmChangeLayer As frmChangeLayer

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmChangeLayer
            ''' </summary>
            Public Property frmChangeLayer() As frmChangeLayer
                Get
                    ' The assignment back is required because Create__Instance__ receives the
                    ' field ByVal; without it, every read of frmChangeLayer would construct
                    ' another window.
                    m_frmChangeLayer = Create__Instance__(m_frmChangeLayer)
                    Return m_frmChangeLayer
                End Get
                Set(ByVal value As frmChangeLayer)
                    If value IsNot m_frmChangeLayer Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Passing the field ByRef lets the helper set m_frmChangeLayer itself to
                        ' Nothing; the window object remains as it was, and other references to it
                        ' stay valid.
                        Me.Dispose__Instance__(Of frmChangeLayer)(m_frmChangeLayer)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmChangeLayerClipArt As frmChangeLayerClipArt

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmChangeLayerClipArt
            ''' </summary>
            Public Property frmChangeLayerClipArt() As frmChangeLayerClipArt
                Get
                    ' If the frmChangeLayerClipArt constructor throws, the exception leaves the
                    ' getter before the assignment, so the field stays Nothing and a later read
                    ' retries.
                    m_frmChangeLayerClipArt = Create__Instance__(m_frmChangeLayerClipArt)
                    Return m_frmChangeLayerClipArt
                End Get
                Set(ByVal value As frmChangeLayerClipArt)
                    If value IsNot m_frmChangeLayerClipArt Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After this line, the next read of frmChangeLayerClipArt builds a fresh
                        ' window rather than handing back the one just released.
                        Me.Dispose__Instance__(Of frmChangeLayerClipArt)(m_frmChangeLayerClipArt)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmChangeLayerTesto As frmChangeLayerTesto

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmChangeLayerTesto
            ''' </summary>
            Public Property frmChangeLayerTesto() As frmChangeLayerTesto
                Get
                    ' The same frmChangeLayerTesto object comes back on every read from this
                    ' thread until the property is set to Nothing.
                    m_frmChangeLayerTesto = Create__Instance__(m_frmChangeLayerTesto)
                    Return m_frmChangeLayerTesto
                End Get
                Set(ByVal value As frmChangeLayerTesto)
                    ' Only Nothing may be assigned. A different frmChangeLayerTesto is rejected
                    ' just below, and the same object is ignored here.
                    If value IsNot m_frmChangeLayerTesto Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmChangeLayerTesto)(m_frmChangeLayerTesto)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmChangeSize As frmChangeSize

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmChangeSize
            ''' </summary>
            Public Property frmChangeSize() As frmChangeSize
                Get
                    ' Reading frmChangeSize from inside the frmChangeSize constructor throws
                    ' InvalidOperationException, because its type is still in the creation table
                    ' when the second read arrives.
                    m_frmChangeSize = Create__Instance__(m_frmChangeSize)
                    Return m_frmChangeSize
                End Get
                Set(ByVal value As frmChangeSize)
                    If value IsNot m_frmChangeSize Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Me is needed because Dispose__Instance__ is an instance method, unlike
                        ' the Shared Create__Instance__ used by the getter.
                        Me.Dispose__Instance__(Of frmChangeSize)(m_frmChangeSize)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Being a public field, m_frmChevron can also be set directly to any frmChevron,
            ''' bypassing the Nothing-only rule the property setter applies.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmChevron As frmChevron

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmChevron
            ''' </summary>
            Public Property frmChevron() As frmChevron
                Get
                    ' Construction goes through the parameterless frmChevron constructor only; a
                    ' window that needs arguments has to be created with New and kept elsewhere.
                    m_frmChevron = Create__Instance__(m_frmChevron)
                    Return m_frmChevron
                End Get
                Set(ByVal value As frmChevron)
                    If value IsNot m_frmChevron Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing m_frmChevron when another frmChevron is already held drops that
                        ' reference; the earlier window is not shut by this code.
                        Me.Dispose__Instance__(Of frmChevron)(m_frmChevron)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmCoveBox As frmCoveBox

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmCoveBox
            ''' </summary>
            Public Property frmCoveBox() As frmCoveBox
                Get
                    ' Reading frmCoveBox on another thread goes through that thread's MyWindows,
                    ' whose m_frmCoveBox is separate, so a second window is created there.
                    m_frmCoveBox = Create__Instance__(m_frmCoveBox)
                    Return m_frmCoveBox
                End Get
                Set(ByVal value As frmCoveBox)
                    If value IsNot m_frmCoveBox Then
                        ' The outer test already ruled out the held instance, so any non-Nothing
                        ' value that reaches here is a different frmCoveBox and is refused.
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmCoveBox)(m_frmCoveBox)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmCutPropertyMulti As frmCutPropertyMulti

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmCutPropertyMulti
            ''' </summary>
            Public Property frmCutPropertyMulti() As frmCutPropertyMulti
                Get
                    ' The getter has no side effect beyond the first read; once
                    ' m_frmCutPropertyMulti is set, reading it only returns the stored reference.
                    m_frmCutPropertyMulti = Create__Instance__(m_frmCutPropertyMulti)
                    Return m_frmCutPropertyMulti
                End Get
                Set(ByVal value As frmCutPropertyMulti)
                    If value IsNot m_frmCutPropertyMulti Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Setting the property to Nothing while m_frmCutPropertyMulti holds a
                        ' window ends here; setting Nothing when it is already Nothing never
                        ' reaches this line.
                        Me.Dispose__Instance__(Of frmCutPropertyMulti)(m_frmCutPropertyMulti)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmDFTemplate As frmDFTemplate

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmDFTemplate
            ''' </summary>
            Public Property frmDFTemplate() As frmDFTemplate
                Get
                    ' Reading frmDFTemplate inside the constructor of a different window type is
                    ' allowed, because only the type being built is checked against the creation
                    ' table.
                    m_frmDFTemplate = Create__Instance__(m_frmDFTemplate)
                    Return m_frmDFTemplate
                End Get
                Set(ByVal value As frmDFTemplate)
                    If value IsNot m_frmDFTemplate Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Once cleared, m_frmDFTemplate reads as Nothing to any code that tests
                        ' the field directly, until the property getter is read again.
                        Me.Dispose__Instance__(Of frmDFTemplate)(m_frmDFTemplate)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmDocumentFrame As frmDocumentFrame

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmDocumentFrame
            ''' </summary>
            Public Property frmDocumentFrame() As frmDocumentFrame
                Get
                    ' Trace for two reads: read one finds m_frmDocumentFrame Nothing and
                    ' constructs; read two finds it set and returns it, so the two results are the
                    ' same object.
                    m_frmDocumentFrame = Create__Instance__(m_frmDocumentFrame)
                    Return m_frmDocumentFrame
                End Get
                Set(ByVal value As frmDocumentFrame)
                    If value IsNot m_frmDocumentFrame Then
                        If value IsNot Nothing Then
                            ' The message names the only value the setter accepts; it is raised
                            ' before the field is touched, so the held frmDocumentFrame is kept.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmDocumentFrame)(m_frmDocumentFrame)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmDXFLayer As frmDXFLayer

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmDXFLayer
            ''' </summary>
            Public Property frmDXFLayer() As frmDXFLayer
                Get
                    ' If m_frmDXFLayer was filled directly through the public field, this read
                    ' returns that object as is, without constructing anything.
                    m_frmDXFLayer = Create__Instance__(m_frmDXFLayer)
                    Return m_frmDXFLayer
                End Get
                Set(ByVal value As frmDXFLayer)
                    ' Assigning the held frmDXFLayer back to the property is a no-op rather than
                    ' an error, because the references match.
                    If value IsNot m_frmDXFLayer Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmDXFLayer)(m_frmDXFLayer)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmEditFloat As frmEditFloat

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmEditFloat
            ''' </summary>
            Public Property frmEditFloat() As frmEditFloat
                Get
                    ' frmEditFloat is created on the calling thread, which for a WPF window
                    ' becomes the thread the window belongs to.
                    m_frmEditFloat = Create__Instance__(m_frmEditFloat)
                    Return m_frmEditFloat
                End Get
                Set(ByVal value As frmEditFloat)
                    If value IsNot m_frmEditFloat Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' This clears the cached frmEditFloat only; windows made by New
                        ' frmEditFloat elsewhere are unaffected.
                        Me.Dispose__Instance__(Of frmEditFloat)(m_frmEditFloat)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmExportPlt As frmExportPlt

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmExportPlt
            ''' </summary>
            Public Property frmExportPlt() As frmExportPlt
                Get
                    ' Any exception raised while constructing frmExportPlt reaches the code that
                    ' read the property, with the key removed and the field still empty.
                    m_frmExportPlt = Create__Instance__(m_frmExportPlt)
                    Return m_frmExportPlt
                End Get
                Set(ByVal value As frmExportPlt)
                    If value IsNot m_frmExportPlt Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Resetting lets the next read of frmExportPlt run its constructor again,
                        ' starting that window's state over.
                        Me.Dispose__Instance__(Of frmExportPlt)(m_frmExportPlt)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmExportTemplate As frmExportTemplate

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmExportTemplate
            ''' </summary>
            Public Property frmExportTemplate() As frmExportTemplate
                Get
                    ' The first read of frmExportTemplate on this thread pays the construction
                    ' cost; later reads cost one Nothing test.
                    m_frmExportTemplate = Create__Instance__(m_frmExportTemplate)
                    Return m_frmExportTemplate
                End Get
                Set(ByVal value As frmExportTemplate)
                    If value IsNot m_frmExportTemplate Then
                        ' Because this check comes after the reference test, assigning the current
                        ' frmExportTemplate object does not throw.
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmExportTemplate)(m_frmExportTemplate)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmFloatMats As frmFloatMats

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmFloatMats
            ''' </summary>
            Public Property frmFloatMats() As frmFloatMats
                Get
                    ' frmFloatMats must keep a public parameterless constructor and derive from
                    ' Window, or this call no longer compiles under Create__Instance__'s
                    ' constraints.
                    m_frmFloatMats = Create__Instance__(m_frmFloatMats)
                    Return m_frmFloatMats
                End Get
                Set(ByVal value As frmFloatMats)
                    If value IsNot m_frmFloatMats Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' The helper's type argument matches the field type exactly, as a ByRef
                        ' argument requires.
                        Me.Dispose__Instance__(Of frmFloatMats)(m_frmFloatMats)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmFresaturaPiano As frmFresaturaPiano

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmFresaturaPiano
            ''' </summary>
            Public Property frmFresaturaPiano() As frmFresaturaPiano
                Get
                    ' The field is filled only after the frmFresaturaPiano constructor has
                    ' returned, so code running in that constructor still sees m_frmFresaturaPiano
                    ' as Nothing.
                    m_frmFresaturaPiano = Create__Instance__(m_frmFresaturaPiano)
                    Return m_frmFresaturaPiano
                End Get
                Set(ByVal value As frmFresaturaPiano)
                    If value IsNot m_frmFresaturaPiano Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After clearing, testing m_frmFresaturaPiano IsNot Nothing gives False
                        ' until the getter runs again.
                        Me.Dispose__Instance__(Of frmFresaturaPiano)(m_frmFresaturaPiano)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmGuideLine As frmGuideLine

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmGuideLine
            ''' </summary>
            Public Property frmGuideLine() As frmGuideLine
                Get
                    ' frmGuideLine may be created while another window's constructor is running;
                    ' the creation table then briefly holds both types.
                    m_frmGuideLine = Create__Instance__(m_frmGuideLine)
                    Return m_frmGuideLine
                End Get
                Set(ByVal value As frmGuideLine)
                    If value IsNot m_frmGuideLine Then
                        If value IsNot Nothing Then
                            ' Replacing the default frmGuideLine takes two steps: set the property
                            ' to Nothing, then read it to build a new one.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmGuideLine)(m_frmGuideLine)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmImportXml As frmImportXml

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmImportXml
            ''' </summary>
            Public Property frmImportXml() As frmImportXml
                Get
                    ' Repeated reads of frmImportXml on one thread never build a second window
                    ' while the field holds one.
                    m_frmImportXml = Create__Instance__(m_frmImportXml)
                    Return m_frmImportXml
                End Get
                Set(ByVal value As frmImportXml)
                    If value IsNot m_frmImportXml Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' The released frmImportXml stays in memory for as long as any other code
                        ' still holds a reference to it.
                        Me.Dispose__Instance__(Of frmImportXml)(m_frmImportXml)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmInfoParametri As frmInfoParametri

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmInfoParametri
            ''' </summary>
            Public Property frmInfoParametri() As frmInfoParametri
                Get
                    ' Creating frmInfoParametri adds its type to the thread's creation table and
                    ' removes it again before the getter assigns the field.
                    m_frmInfoParametri = Create__Instance__(m_frmInfoParametri)
                    Return m_frmInfoParametri
                End Get
                Set(ByVal value As frmInfoParametri)
                    ' Reference comparison only: an equal-looking but distinct frmInfoParametri
                    ' counts as a different value and goes on to the Nothing check.
                    If value IsNot m_frmInfoParametri Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmInfoParametri)(m_frmInfoParametri)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmLabel As frmLabel

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmLabel
            ''' </summary>
            Public Property frmLabel() As frmLabel
                Get
                    ' One frmLabel per thread is cached here, whichever code first reads it.
                    m_frmLabel = Create__Instance__(m_frmLabel)
                    Return m_frmLabel
                End Get
                Set(ByVal value As frmLabel)
                    If value IsNot m_frmLabel Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Only the field is changed; event handlers or owners set up on the old
                        ' frmLabel are left as they were.
                        Me.Dispose__Instance__(Of frmLabel)(m_frmLabel)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmLarveVgroove As frmLarveVgroove

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmLarveVgroove
            ''' </summary>
            Public Property frmLarveVgroove() As frmLarveVgroove
                Get
                    ' Reading frmLarveVgroove from within its own constructor, even indirectly
                    ' through a method it calls, hits the re-entry check in Create__Instance__.
                    m_frmLarveVgroove = Create__Instance__(m_frmLarveVgroove)
                    Return m_frmLarveVgroove
                End Get
                Set(ByVal value As frmLarveVgroove)
                    If value IsNot m_frmLarveVgroove Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' The next frmLarveVgroove read after this line constructs a new window,
                        ' which the getter stores.
                        Me.Dispose__Instance__(Of frmLarveVgroove)(m_frmLarveVgroove)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmLifeSaver As frmLifeSaver

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmLifeSaver
            ''' </summary>
            Public Property frmLifeSaver() As frmLifeSaver
                Get
                    ' Whether frmLifeSaver already exists shows only in m_frmLifeSaver; reading
                    ' this property always leaves it non-Nothing unless construction throws.
                    m_frmLifeSaver = Create__Instance__(m_frmLifeSaver)
                    Return m_frmLifeSaver
                End Get
                Set(ByVal value As frmLifeSaver)
                    If value IsNot m_frmLifeSaver Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing an unset field cannot happen here, because the outer check
                        ' already skips Nothing-to-Nothing assignments.
                        Me.Dispose__Instance__(Of frmLifeSaver)(m_frmLifeSaver)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmLVGTemplate As frmLVGTemplate

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmLVGTemplate
            ''' </summary>
            Public Property frmLVGTemplate() As frmLVGTemplate
                Get
                    ' A failed construction of frmLVGTemplate leaves no partial entry behind:
                    ' neither the field nor the creation table keeps anything.
                    m_frmLVGTemplate = Create__Instance__(m_frmLVGTemplate)
                    Return m_frmLVGTemplate
                End Get
                Set(ByVal value As frmLVGTemplate)
                    If value IsNot m_frmLVGTemplate Then
                        If value IsNot Nothing Then
                            ' The exception leaves m_frmLVGTemplate as it was, so callers that
                            ' catch it still see the previous window.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmLVGTemplate)(m_frmLVGTemplate)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmMatDB As frmMatDB

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmMatDB
            ''' </summary>
            Public Property frmMatDB() As frmMatDB
                Get
                    ' frmMatDB follows the same lazy rule: constructed on the first read, then
                    ' served from m_frmMatDB.
                    m_frmMatDB = Create__Instance__(m_frmMatDB)
                    Return m_frmMatDB
                End Get
                Set(ByVal value As frmMatDB)
                    If value IsNot m_frmMatDB Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After clearing, a frmMatDB window still on screen is no longer reachable
                        ' through My.Windows.
                        Me.Dispose__Instance__(Of frmMatDB)(m_frmMatDB)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmMaxiMAt As frmMaxiMAt

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmMaxiMAt
            ''' </summary>
            Public Property frmMaxiMAt() As frmMaxiMAt
                Get
                    ' The stored frmMaxiMAt is returned even if the window was hidden or closed,
                    ' because the getter checks only for Nothing.
                    m_frmMaxiMAt = Create__Instance__(m_frmMaxiMAt)
                    Return m_frmMaxiMAt
                End Get
                Set(ByVal value As frmMaxiMAt)
                    ' Writing the current frmMaxiMAt back is harmless; only a foreign instance
                    ' triggers the error below.
                    If value IsNot m_frmMaxiMAt Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmMaxiMAt)(m_frmMaxiMAt)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmMoveGuideLinee As frmMoveGuideLinee

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmMoveGuideLinee
            ''' </summary>
            Public Property frmMoveGuideLinee() As frmMoveGuideLinee
                Get
                    ' For frmMoveGuideLinee the first read on each thread constructs, and each
                    ' thread keeps its own instance.
                    m_frmMoveGuideLinee = Create__Instance__(m_frmMoveGuideLinee)
                    Return m_frmMoveGuideLinee
                End Get
                Set(ByVal value As frmMoveGuideLinee)
                    If value IsNot m_frmMoveGuideLinee Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing here is the only way the property itself releases
                        ' frmMoveGuideLinee; nothing in this class clears fields on its own.
                        Me.Dispose__Instance__(Of frmMoveGuideLinee)(m_frmMoveGuideLinee)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmOutLine As frmOutLine

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmOutLine
            ''' </summary>
            Public Property frmOutLine() As frmOutLine
                Get
                    ' Create__Instance__ returns the argument itself when it is set, so the
                    ' assignment rewrites m_frmOutLine with the same reference.
                    m_frmOutLine = Create__Instance__(m_frmOutLine)
                    Return m_frmOutLine
                End Get
                Set(ByVal value As frmOutLine)
                    If value IsNot m_frmOutLine Then
                        If value IsNot Nothing Then
                            ' Passing a frmOutLine built elsewhere is refused, which keeps the
                            ' field pointing only at instances this getter created, unless the
                            ' public field is written directly.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmOutLine)(m_frmOutLine)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmPenColor As frmPenColor

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmPenColor
            ''' </summary>
            Public Property frmPenColor() As frmPenColor
                Get
                    ' If frmPenColor's constructor reads another My.Windows property that reads
                    ' frmPenColor again, the second read throws, because the type is still under
                    ' construction.
                    m_frmPenColor = Create__Instance__(m_frmPenColor)
                    Return m_frmPenColor
                End Get
                Set(ByVal value As frmPenColor)
                    If value IsNot m_frmPenColor Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' A later read of frmPenColor constructs a new window; settings made on
                        ' the released one do not carry over.
                        Me.Dispose__Instance__(Of frmPenColor)(m_frmPenColor)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmPettine As frmPettine

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmPettine
            ''' </summary>
            Public Property frmPettine() As frmPettine
                Get
                    ' frmPettine is constructed without arguments; any setup it needs has to
                    ' happen in its parameterless constructor or after this read returns.
                    m_frmPettine = Create__Instance__(m_frmPettine)
                    Return m_frmPettine
                End Get
                Set(ByVal value As frmPettine)
                    If value IsNot m_frmPettine Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing m_frmPettine does not touch the creation table, which already
                        ' had frmPettine's key removed when construction finished.
                        Me.Dispose__Instance__(Of frmPettine)(m_frmPettine)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmPrint As frmPrint

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmPrint
            ''' </summary>
            Public Property frmPrint() As frmPrint
                Get
                    ' The first read of frmPrint on a thread creates the window, and every later
                    ' read from that thread shares it.
                    m_frmPrint = Create__Instance__(m_frmPrint)
                    Return m_frmPrint
                End Get
                Set(ByVal value As frmPrint)
                    If value IsNot m_frmPrint Then
                        If value IsNot Nothing Then
                            ' Any non-Nothing frmPrint other than the held one is rejected,
                            ' including one just created by New.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmPrint)(m_frmPrint)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmPrintXml As frmPrintXml

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmPrintXml
            ''' </summary>
            Public Property frmPrintXml() As frmPrintXml
                Get
                    ' m_frmPrintXml is written on every read, although after the first it receives
                    ' the same reference.
                    m_frmPrintXml = Create__Instance__(m_frmPrintXml)
                    Return m_frmPrintXml
                End Get
                Set(ByVal value As frmPrintXml)
                    If value IsNot m_frmPrintXml Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing frmPrintXml here is independent of every other window field; no
                        ' other window is released.
                        Me.Dispose__Instance__(Of frmPrintXml)(m_frmPrintXml)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmProtectionCorner As frmProtectionCorner

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmProtectionCorner
            ''' </summary>
            Public Property frmProtectionCorner() As frmProtectionCorner
                Get
                    ' A frmProtectionCorner constructed here is not shown; showing it is up to the
                    ' caller.
                    m_frmProtectionCorner = Create__Instance__(m_frmProtectionCorner)
                    Return m_frmProtectionCorner
                End Get
                Set(ByVal value As frmProtectionCorner)
                    ' A no-op happens in two cases: assigning the held frmProtectionCorner, or
                    ' assigning Nothing when none is held.
                    If value IsNot m_frmProtectionCorner Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmProtectionCorner)(m_frmProtectionCorner)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmRealView As frmRealView

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmRealView
            ''' </summary>
            Public Property frmRealView() As frmRealView
                Get
                    ' Reading frmRealView while a frmRealView is already being built on another
                    ' thread does not throw, because each thread checks its own creation table.
                    m_frmRealView = Create__Instance__(m_frmRealView)
                    Return m_frmRealView
                End Get
                Set(ByVal value As frmRealView)
                    If value IsNot m_frmRealView Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Dropping m_frmRealView means a later read cannot return the earlier
                        ' window, even if it is still open.
                        Me.Dispose__Instance__(Of frmRealView)(m_frmRealView)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmRecents As frmRecents

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmRecents
            ''' </summary>
            Public Property frmRecents() As frmRecents
                Get
                    ' frmRecents is built once per MyWindows object, so every part of the program
                    ' reading My.Windows.frmRecents on one thread sees the same window.
                    m_frmRecents = Create__Instance__(m_frmRecents)
                    Return m_frmRecents
                End Get
                Set(ByVal value As frmRecents)
                    If value IsNot m_frmRecents Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Resetting frmRecents forces its constructor to run again on the next
                        ' read.
                        Me.Dispose__Instance__(Of frmRecents)(m_frmRecents)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmRenameFile As frmRenameFile

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmRenameFile
            ''' </summary>
            Public Property frmRenameFile() As frmRenameFile
                Get
                    ' The result of Create__Instance__ is kept so that frmRenameFile's constructor
                    ' runs once, not on every property access.
                    m_frmRenameFile = Create__Instance__(m_frmRenameFile)
                    Return m_frmRenameFile
                End Get
                Set(ByVal value As frmRenameFile)
                    If value IsNot m_frmRenameFile Then
                        If value IsNot Nothing Then
                            ' The thrown ArgumentException carries no parameter name; only the
                            ' message tells the caller which value is allowed.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmRenameFile)(m_frmRenameFile)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmSceltaMat As frmSceltaMat

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmSceltaMat
            ''' </summary>
            Public Property frmSceltaMat() As frmSceltaMat
                Get
                    ' frmSceltaMat's default instance is constructed on the first read and kept in
                    ' m_frmSceltaMat.
                    m_frmSceltaMat = Create__Instance__(m_frmSceltaMat)
                    Return m_frmSceltaMat
                End Get
                Set(ByVal value As frmSceltaMat)
                    If value IsNot m_frmSceltaMat Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Dispose__Instance__ writes through the ByRef parameter, so
                        ' m_frmSceltaMat itself becomes Nothing, not a local copy.
                        Me.Dispose__Instance__(Of frmSceltaMat)(m_frmSceltaMat)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmSceltaMatColor As frmSceltaMatColor

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmSceltaMatColor
            ''' </summary>
            Public Property frmSceltaMatColor() As frmSceltaMatColor
                Get
                    ' frmSceltaMatColor is built and cached separately from frmSceltaMat; reading
                    ' one never creates the other.
                    m_frmSceltaMatColor = Create__Instance__(m_frmSceltaMatColor)
                    Return m_frmSceltaMatColor
                End Get
                Set(ByVal value As frmSceltaMatColor)
                    ' The reference test stops an assignment of the same frmSceltaMatColor object
                    ' from being taken as a request to clear it.
                    If value IsNot m_frmSceltaMatColor Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmSceltaMatColor)(m_frmSceltaMatColor)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmSendToPool As frmSendToPool

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmSendToPool
            ''' </summary>
            Public Property frmSendToPool() As frmSendToPool
                Get
                    ' If m_frmSendToPool already holds a window, this read neither constructs nor
                    ' touches the creation table.
                    m_frmSendToPool = Create__Instance__(m_frmSendToPool)
                    Return m_frmSendToPool
                End Get
                Set(ByVal value As frmSendToPool)
                    If value IsNot m_frmSendToPool Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After this call m_frmSendToPool is Nothing, and the next read goes
                        ' through construction and the re-entry guard again.
                        Me.Dispose__Instance__(Of frmSendToPool)(m_frmSendToPool)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmSFTemplate As frmSFTemplate

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmSFTemplate
            ''' </summary>
            Public Property frmSFTemplate() As frmSFTemplate
                Get
                    ' Every read of frmSFTemplate passes through the generic helper, so the same
                    ' lazy and re-entry rules apply here as to every other window property.
                    m_frmSFTemplate = Create__Instance__(m_frmSFTemplate)
                    Return m_frmSFTemplate
                End Get
                Set(ByVal value As frmSFTemplate)
                    If value IsNot m_frmSFTemplate Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' frmSFTemplate is released from the cache only; any reference the caller
                        ' kept before clearing still works.
                        Me.Dispose__Instance__(Of frmSFTemplate)(m_frmSFTemplate)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmStrips As frmStrips

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmStrips
            ''' </summary>
            Public Property frmStrips() As frmStrips
                Get
                    ' The frmStrips window comes from its parameterless constructor, run inside
                    ' the Try that cleans up the creation table.
                    m_frmStrips = Create__Instance__(m_frmStrips)
                    Return m_frmStrips
                End Get
                Set(ByVal value As frmStrips)
                    If value IsNot m_frmStrips Then
                        If value IsNot Nothing Then
                            ' A rejected assignment leaves the frmStrips already held in place, so
                            ' a caller that handles the exception can keep using it.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmStrips)(m_frmStrips)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmWait As frmWait

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmWait
            ''' </summary>
            Public Property frmWait() As frmWait
                Get
                    ' frmWait is created on the calling thread the first time it is read and
                    ' reused after that.
                    m_frmWait = Create__Instance__(m_frmWait)
                    Return m_frmWait
                End Get
                Set(ByVal value As frmWait)
                    If value IsNot m_frmWait Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' The next read after this clear constructs a new frmWait instead of
                        ' handing back the one just released.
                        Me.Dispose__Instance__(Of frmWait)(m_frmWait)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmWindowOpening As frmWindowOpening

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmWindowOpening
            ''' </summary>
            Public Property frmWindowOpening() As frmWindowOpening
                Get
                    ' The getter returns m_frmWindowOpening only after storing it, so the value
                    ' returned and the field always agree when it returns.
                    m_frmWindowOpening = Create__Instance__(m_frmWindowOpening)
                    Return m_frmWindowOpening
                End Get
                Set(ByVal value As frmWindowOpening)
                    If value IsNot m_frmWindowOpening Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing frmWindowOpening leaves other cached windows, including ones it
                        ' opened, untouched.
                        Me.Dispose__Instance__(Of frmWindowOpening)(m_frmWindowOpening)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_frmXMLInfo As frmXMLInfo

            ''' <summary>
            ''' Returns the lazy instantiated instance of type frmXMLInfo
            ''' </summary>
            Public Property frmXMLInfo() As frmXMLInfo
                Get
                    ' Construction of frmXMLInfo is guarded like every other window here: a nested
                    ' read of the same type throws rather than recursing.
                    m_frmXMLInfo = Create__Instance__(m_frmXMLInfo)
                    Return m_frmXMLInfo
                End Get
                Set(ByVal value As frmXMLInfo)
                    If value IsNot m_frmXMLInfo Then
                        If value IsNot Nothing Then
                            ' As with every setter here, the exception is raised before
                            ' Dispose__Instance__, so a refused assignment clears nothing.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of frmXMLInfo)(m_frmXMLInfo)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_MainWindow As MainWindow

            ''' <summary>
            ''' Returns the lazy instantiated instance of type MainWindow
            ''' </summary>
            Public Property MainWindow() As MainWindow
                Get
                    ' Reading MainWindow from inside the MainWindow constructor throws, because
                    ' the field is not yet set and the type is still in the creation table.
                    m_MainWindow = Create__Instance__(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value IsNot m_MainWindow Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After clearing, My.Windows.MainWindow no longer refers to the earlier
                        ' window; the next read constructs a new MainWindow.
                        Me.Dispose__Instance__(Of MainWindow)(m_MainWindow)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_Openfu2 As Openfu2

            ''' <summary>
            ''' Returns the lazy instantiated instance of type Openfu2
            ''' </summary>
            Public Property Openfu2() As Openfu2
                Get
                    ' Openfu2 is built lazily on first read and returned from m_Openfu2
                    ' afterwards, per thread.
                    m_Openfu2 = Create__Instance__(m_Openfu2)
                    Return m_Openfu2
                End Get
                Set(ByVal value As Openfu2)
                    If value IsNot m_Openfu2 Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' This setter path runs only for Nothing while m_Openfu2 holds a window;
                        ' the window object itself is left unchanged.
                        Me.Dispose__Instance__(Of Openfu2)(m_Openfu2)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_OpenPlt As OpenPlt

            ''' <summary>
            ''' Returns the lazy instantiated instance of type OpenPlt
            ''' </summary>
            Public Property OpenPlt() As OpenPlt
                Get
                    ' A constructor failure in OpenPlt reaches the reader, and because m_OpenPlt
                    ' stays Nothing, the next read tries again.
                    m_OpenPlt = Create__Instance__(m_OpenPlt)
                    Return m_OpenPlt
                End Get
                Set(ByVal value As OpenPlt)
                    If value IsNot m_OpenPlt Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' The next OpenPlt read constructs again, because the field is now empty.
                        Me.Dispose__Instance__(Of OpenPlt)(m_OpenPlt)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_OpenSave As OpenSave

            ''' <summary>
            ''' Returns the lazy instantiated instance of type OpenSave
            ''' </summary>
            Public Property OpenSave() As OpenSave
                Get
                    ' OpenSave is cached after the first successful construction; reads before
                    ' that point each attempt construction.
                    m_OpenSave = Create__Instance__(m_OpenSave)
                    Return m_OpenSave
                End Get
                Set(ByVal value As OpenSave)
                    If value IsNot m_OpenSave Then
                        If value IsNot Nothing Then
                            ' Assigning a different OpenSave throws; only Nothing clears the
                            ' cached one.
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Of OpenSave)(m_OpenSave)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_SceltaTemplate As SceltaTemplate

            ''' <summary>
            ''' Returns the lazy instantiated instance of type SceltaTemplate
            ''' </summary>
            Public Property SceltaTemplate() As SceltaTemplate
                Get
                    ' SceltaTemplate may be read from another window's constructor, but not from
                    ' its own.
                    m_SceltaTemplate = Create__Instance__(m_SceltaTemplate)
                    Return m_SceltaTemplate
                End Get
                Set(ByVal value As SceltaTemplate)
                    If value IsNot m_SceltaTemplate Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' After this line m_SceltaTemplate is Nothing, so a direct field test
                        ' reports no default instance.
                        Me.Dispose__Instance__(Of SceltaTemplate)(m_SceltaTemplate)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_SceltaTool As SceltaTool

            ''' <summary>
            ''' Returns the lazy instantiated instance of type SceltaTool
            ''' </summary>
            Public Property SceltaTool() As SceltaTool
                Get
                    ' The first read creates SceltaTool, and reads after that return the same
                    ' object until it is cleared.
                    m_SceltaTool = Create__Instance__(m_SceltaTool)
                    Return m_SceltaTool
                End Get
                Set(ByVal value As SceltaTool)
                    If value IsNot m_SceltaTool Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing SceltaTool drops only the cached reference; the next read
                        ' builds a fresh SceltaTool through Create__Instance__.
                        Me.Dispose__Instance__(Of SceltaTool)(m_SceltaTool)
                    End If
                End Set
            End Property

        End Class

    End Module

End Namespace
