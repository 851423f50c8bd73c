Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

   ''' <summary>
   ''' Each tile handler reads nothing from sender, and from e it only sets Handled, so the only way
   ''' to know which tile was pressed is which handler ran. The Handles clause needs a WithEvents
   ''' member named S002 on this class. If that element is renamed without changing this clause, the
   ''' file no longer compiles. An element that has no handler here never sets TemplateScelto.
   ''' </summary>
   Private Sub S002_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S002.MouseLeftButtonDown
        ' The literal written here is exactly what the caller reads from TemplateScelto. It has to
        ' stay equal to the canvas name and to the template code the caller looks up. Every click
        ' handler below follows this rule with its own code.
        TemplateScelto = "S002"
        ' Marking the routed event handled stops enclosing elements from reacting to the same
        ' click through ordinary handlers. Only handlers registered to see handled events still
        ' run. It is set before Close, while the event is still being routed.
        e.Handled = True
        ' Closing is the only way this dialog hands back a choice. No handler sets DialogResult,
        ' so the caller tells a pick from a cancel by testing TemplateScelto, not by the
        ' ShowDialog result.
        Me.Close()
    End Sub

    ''' <summary>
    ''' The code string is fixed in each handler, not built from sender. When a handler is copied
    ''' for a new tile, the Handles target and the literal below must change together. Changing only
    ''' one leaves two tiles returning the same code, or a tile returning a code that names a
    ''' different element.
    ''' </summary>
    Private Sub S003_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S003.MouseLeftButtonDown
        ' The assignment replaces whatever TemplateScelto held before, and nothing reads or keeps
        ' the earlier value. A press on S003 therefore leaves exactly "S003", whatever the member
        ' held when the window opened.
        TemplateScelto = "S003"
        e.Handled = True
        ' Close comes last, so the code and the Handled flag are both set before the window starts
        ' closing. Window.Close raises Closing first. If a Closing handler cancels, the window
        ' stays open and TemplateScelto already holds "S003".
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only a left-button press reaches these handlers; none of them listens for right clicks or
    ''' key presses. The choice is made on press, not on release. A press that starts on S004 and is
    ''' then dragged away still selects S004.
    ''' </summary>
    Private Sub S004_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S004.MouseLeftButtonDown
        TemplateScelto = "S004"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' e.ClickCount is not read. The first press of a double-click already stores the code and
    ''' closes the window, so the second press is never handled here.
    ''' </summary>
    Private Sub S005_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S005.MouseLeftButtonDown
        TemplateScelto = "S005"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Setting Handled affects only how this one press travels beyond S006. It does not disable
    ''' S006 or any other tile, and each tile keeps its own element and its own handler.
    ''' </summary>
    Private Sub S006_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S006.MouseLeftButtonDown
        TemplateScelto = "S006"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' sender is never cast or checked. The handler would act the same if the Handles clause named
    ''' a different kind of element, as long as that element raises MouseLeftButtonDown.
    ''' </summary>
    Private Sub S007_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S007.MouseLeftButtonDown
        TemplateScelto = "S007"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub S008_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S008.MouseLeftButtonDown
        TemplateScelto = "S008"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' No handler clears TemplateScelto before it stores a code. If the window is closed some other
    ''' way, such as from its title bar, none of these handlers runs and the member keeps whatever
    ''' value it already had.
    ''' </summary>
    Private Sub S009_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S009.MouseLeftButtonDown
        TemplateScelto = "S009"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The S, X, M and C prefixes and their three-digit numbers mean nothing to this class, because
    ''' no code here compares or parses them. Every literal is four characters, one letter followed
    ''' by three digits, and matches the element name in its Handles clause.
    ''' </summary>
    Private Sub S011_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S011.MouseLeftButtonDown
        TemplateScelto = "S011"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The X group repeats the same three steps. A press on X001 stores "X001", marks the event
    ''' handled and closes the window, just as the S handlers do; only the literal and the Handles
    ''' target differ.
    ''' </summary>
    Private Sub X001_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X001.MouseLeftButtonDown
        TemplateScelto = "X001"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The Handles clause, not the method name, decides which control this runs for. So this
    ''' handler fires on X002 clicks just as the others fire on theirs.
    ''' </summary>
    Private Sub X002_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X002.MouseLeftButtonDown
        TemplateScelto = "X002"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' A handler's name must be unique in the class for the file to compile, but the name never
    ''' reaches TemplateScelto. The stored value comes only from the literal, so "X003" is stored
    ''' here whatever the method is called.
    ''' </summary>
    Private Sub X003_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X003.MouseLeftButtonDown
        TemplateScelto = "X003"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X004_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X004.MouseLeftButtonDown
        TemplateScelto = "X004"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each literal is typed separately in its own handler. The compiler does not check it against
    ''' the Handles target, so a mistyped literal would compile without error and only show up in
    ''' the value the reader receives.
    ''' </summary>
    Private Sub X005_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X005.MouseLeftButtonDown
        TemplateScelto = "X005"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X006_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X006.MouseLeftButtonDown
        TemplateScelto = "X006"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X007_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X007.MouseLeftButtonDown
        TemplateScelto = "X007"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X008_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X008.MouseLeftButtonDown
        TemplateScelto = "X008"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X009_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X009.MouseLeftButtonDown
        TemplateScelto = "X009"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X010_6ouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X010.MouseLeftButtonDown
        TemplateScelto = "X010"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub X011_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X011.MouseLeftButtonDown
        TemplateScelto = "X011"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The order in which the click handlers are declared has no effect. Each one is bound to its
    ''' own canvas by its Handles clause, and every tile behaves the same way.
    ''' </summary>
    Private Sub S001_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S001.MouseLeftButtonDown
        ' Each element name appears in exactly one Handles clause among these handlers, so one
        ' press runs one handler and stores one code. If a name were added to a second clause,
        ' both handlers would run on that press, each assigning in turn, and the last one to run
        ' would set TemplateScelto.
        TemplateScelto = "S001"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The M group, M001 to M013, works the same way. A press on M001 stores "M001", marks the
    ''' press handled and closes the window.
    ''' </summary>
    Private Sub M001_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M001.MouseLeftButtonDown
        TemplateScelto = "M001"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M002_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M002.MouseLeftButtonDown
        TemplateScelto = "M002"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Each handler runs synchronously on the UI thread, in the order written: store the code, mark
    ''' the press handled, close. Nothing is deferred, so by the time the handler returns the window
    ''' has already started closing.
    ''' </summary>
    Private Sub M003_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M003.MouseLeftButtonDown
        TemplateScelto = "M003"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M004_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M004.MouseLeftButtonDown
        TemplateScelto = "M004"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M005_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M005.MouseLeftButtonDown
        TemplateScelto = "M005"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M006_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M006.MouseLeftButtonDown
        TemplateScelto = "M006"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M007_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M007.MouseLeftButtonDown
        TemplateScelto = "M007"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M008_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M008.MouseLeftButtonDown
        TemplateScelto = "M008"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M009_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M009.MouseLeftButtonDown
        TemplateScelto = "M009"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M010_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M010.MouseLeftButtonDown
        TemplateScelto = "M010"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M011_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M011.MouseLeftButtonDown
        TemplateScelto = "M011"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M012_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M012.MouseLeftButtonDown
        TemplateScelto = "M012"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub M013_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M013.MouseLeftButtonDown
        TemplateScelto = "M013"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' The C group, C001 to C025, is the largest set and works the same way. A press on C001 stores
    ''' "C001".
    ''' </summary>
    Private Sub C001_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C001.MouseLeftButtonDown
        TemplateScelto = "C001"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C002_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C002.MouseLeftButtonDown
        TemplateScelto = "C002"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C003_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C003.MouseLeftButtonDown
        TemplateScelto = "C003"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C004_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C004.MouseLeftButtonDown
        TemplateScelto = "C004"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' None of these handlers catches exceptions. If Close were to throw, the code would already be
    ''' stored and Handled already set, because both steps run before it.
    ''' </summary>
    Private Sub C005_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C005.MouseLeftButtonDown
        TemplateScelto = "C005"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C006_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C006.MouseLeftButtonDown
        TemplateScelto = "C006"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C007_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C007.MouseLeftButtonDown
        TemplateScelto = "C007"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C008_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C008.MouseLeftButtonDown
        TemplateScelto = "C008"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C009_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C009.MouseLeftButtonDown
        TemplateScelto = "C009"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C010_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C010.MouseLeftButtonDown
        TemplateScelto = "C010"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C011_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C011.MouseLeftButtonDown
        TemplateScelto = "C011"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C012_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C012.MouseLeftButtonDown
        TemplateScelto = "C012"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C013_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C013.MouseLeftButtonDown
        TemplateScelto = "C013"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C014_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C014.MouseLeftButtonDown
        TemplateScelto = "C014"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C015_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C015.MouseLeftButtonDown
        TemplateScelto = "C015"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C016_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C016.MouseLeftButtonDown
        TemplateScelto = "C016"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C017_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C017.MouseLeftButtonDown
        TemplateScelto = "C017"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C018_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C018.MouseLeftButtonDown
        TemplateScelto = "C018"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C019_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C019.MouseLeftButtonDown
        TemplateScelto = "C019"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C020_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C020.MouseLeftButtonDown
        TemplateScelto = "C020"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C021_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C021.MouseLeftButtonDown
        TemplateScelto = "C021"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C022_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C022.MouseLeftButtonDown
        TemplateScelto = "C022"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C023_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C023.MouseLeftButtonDown
        TemplateScelto = "C023"
        e.Handled = True
        Me.Close()
    End Sub

    Private Sub C024_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C024.MouseLeftButtonDown
        TemplateScelto = "C024"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' C025 is the last tile handler. Adding a tile takes an element with its own name and a
    ''' handler here whose Handles target and literal both use that name.
    ''' </summary>
    Private Sub C025_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles C025.MouseLeftButtonDown
        TemplateScelto = "C025"
        e.Handled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' One shared hover handler for every tile frame. The group boxes, not the canvases, get the
    ''' glow. The Handles list here and the one on MouseLeave cover the same names: GroupBox1 to
    ''' GroupBox144, GroupBox209 to GroupBox244, and GroupBoxFMD1 to GroupBoxFMD34. A new frame
    ''' needs adding to both lists.
    ''' </summary>
    Private Sub GroupBox1_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GroupBox1.MouseEnter, GroupBox2.MouseEnter, GroupBox3.MouseEnter, GroupBox4.MouseEnter, GroupBox5.MouseEnter, GroupBox6.MouseEnter, GroupBox7.MouseEnter, GroupBox8.MouseEnter, GroupBox9.MouseEnter, GroupBox10.MouseEnter, GroupBox11.MouseEnter, GroupBox12.MouseEnter, GroupBox13.MouseEnter, GroupBox14.MouseEnter, GroupBox15.MouseEnter, GroupBox16.MouseEnter, GroupBox17.MouseEnter, GroupBox18.MouseEnter, GroupBox19.MouseEnter, GroupBox20.MouseEnter, GroupBox21.MouseEnter, GroupBox22.MouseEnter, GroupBox23.MouseEnter, GroupBox24.MouseEnter, GroupBox25.MouseEnter, GroupBox26.MouseEnter, GroupBox27.MouseEnter, GroupBox28.MouseEnter, GroupBox29.MouseEnter, GroupBox30.MouseEnter, GroupBox31.MouseEnter, GroupBox32.MouseEnter, GroupBox33.MouseEnter, GroupBox34.MouseEnter, GroupBox35.MouseEnter, GroupBox36.MouseEnter, GroupBox37.MouseEnter, GroupBox38.MouseEnter, GroupBox39.MouseEnter, GroupBox40.MouseEnter, GroupBox41.MouseEnter, GroupBox42.MouseEnter, GroupBox43.MouseEnter, GroupBox44.MouseEnter, GroupBox45.MouseEnter, GroupBox46.MouseEnter, GroupBox47.MouseEnter, GroupBox48.MouseEnter, GroupBox49.MouseEnter, GroupBox50.MouseEnter, GroupBox51.MouseEnter, GroupBox52.MouseEnter, GroupBox53.MouseEnter, GroupBox54.MouseEnter, GroupBox55.MouseEnter, GroupBox56.MouseEnter, GroupBox57.MouseEnter, GroupBox58.MouseEnter, GroupBox59.MouseEnter, GroupBox60.MouseEnter, GroupBox61.MouseEnter, GroupBox62.MouseEnter, GroupBox63.MouseEnter, GroupBox64.MouseEnter, GroupBox65.MouseEnter, GroupBox66.MouseEnter, GroupBox67.MouseEnter, GroupBox68.MouseEnter, GroupBox69.MouseEnter, GroupBox70.MouseEnter, GroupBox71.MouseEnter, GroupBox72.MouseEnter, GroupBox73.MouseEnter, GroupBox74.MouseEnter, GroupBox75.MouseEnter, GroupBox76.MouseEnter, GroupBox77.MouseEnter, GroupBox78.MouseEnter, GroupBox79.MouseEnter, GroupBox80.MouseEnter, GroupBox81.MouseEnter, GroupBox82.MouseEnter, GroupBox83.MouseEnter, GroupBox84.MouseEnter, GroupBox85.MouseEnter, GroupBox86.MouseEnter, GroupBox87.MouseEnter, GroupBox88.MouseEnter, GroupBox89.MouseEnter, GroupBox90.MouseEnter, GroupBox91.MouseEnter, GroupBox92.MouseEnter, GroupBox93.MouseEnter, GroupBox94.MouseEnter, GroupBox95.MouseEnter, GroupBox96.MouseEnter, GroupBox97.MouseEnter, GroupBox98.MouseEnter, GroupBox99.MouseEnter, GroupBox100.MouseEnter, GroupBox101.MouseEnter, GroupBox102.MouseEnter, GroupBox103.MouseEnter, GroupBox104.MouseEnter, GroupBox105.MouseEnter, GroupBox106.MouseEnter, GroupBox107.MouseEnter, GroupBox108.MouseEnter, GroupBox109.MouseEnter, GroupBox110.MouseEnter, GroupBox111.MouseEnter, GroupBox112.MouseEnter, GroupBox113.MouseEnter, GroupBox114.MouseEnter, GroupBox115.MouseEnter, GroupBox116.MouseEnter, GroupBox117.MouseEnter, GroupBox118.MouseEnter, GroupBox119.MouseEnter, GroupBox120.MouseEnter, GroupBox121.MouseEnter, GroupBox122.MouseEnter, GroupBox123.MouseEnter, GroupBox124.MouseEnter, GroupBox125.MouseEnter, GroupBox126.MouseEnter, GroupBox127.MouseEnter, GroupBox128.MouseEnter, GroupBox129.MouseEnter, GroupBox130.MouseEnter, GroupBox131.MouseEnter, GroupBox132.MouseEnter, GroupBox133.MouseEnter, GroupBox134.MouseEnter, GroupBox135.MouseEnter, GroupBox136.MouseEnter, GroupBox137.MouseEnter, GroupBox138.MouseEnter, GroupBox139.MouseEnter, GroupBox140.MouseEnter, GroupBox141.MouseEnter, GroupBox142.MouseEnter, GroupBox143.MouseEnter, GroupBox144.MouseEnter, GroupBox209.MouseEnter, GroupBox210.MouseEnter, GroupBox211.MouseEnter, GroupBox212.MouseEnter, GroupBox213.MouseEnter, GroupBox214.MouseEnter, GroupBox215.MouseEnter, GroupBox216.MouseEnter, GroupBox217.MouseEnter, GroupBox218.MouseEnter, GroupBox219.MouseEnter, GroupBox220.MouseEnter, GroupBox221.MouseEnter, GroupBox222.MouseEnter, GroupBox223.MouseEnter, GroupBox224.MouseEnter, GroupBox225.MouseEnter, GroupBox226.MouseEnter, GroupBox227.MouseEnter, GroupBox228.MouseEnter, GroupBox229.MouseEnter, GroupBox230.MouseEnter, GroupBox231.MouseEnter, GroupBox232.MouseEnter, GroupBox233.MouseEnter, GroupBox234.MouseEnter, GroupBox235.MouseEnter, GroupBox236.MouseEnter, GroupBox237.MouseEnter, GroupBox238.MouseEnter, GroupBox239.MouseEnter, GroupBox240.MouseEnter, GroupBox241.MouseEnter, GroupBox242.MouseEnter, GroupBox243.MouseEnter, GroupBox244.MouseEnter, GroupBoxFMD1.MouseEnter, GroupBoxFMD2.MouseEnter, GroupBoxFMD3.MouseEnter, GroupBoxFMD4.MouseEnter, GroupBoxFMD5.MouseEnter, GroupBoxFMD6.MouseEnter, GroupBoxFMD7.MouseEnter, GroupBoxFMD8.MouseEnter, GroupBoxFMD9.MouseEnter, GroupBoxFMD10.MouseEnter, GroupBoxFMD11.MouseEnter, GroupBoxFMD12.MouseEnter, GroupBoxFMD13.MouseEnter, GroupBoxFMD14.MouseEnter, GroupBoxFMD15.MouseEnter, GroupBoxFMD16.MouseEnter, GroupBoxFMD17.MouseEnter, GroupBoxFMD18.MouseEnter, GroupBoxFMD19.MouseEnter, GroupBoxFMD20.MouseEnter, GroupBoxFMD21.MouseEnter, GroupBoxFMD22.MouseEnter, GroupBoxFMD23.MouseEnter, GroupBoxFMD24.MouseEnter, GroupBoxFMD25.MouseEnter, GroupBoxFMD26.MouseEnter, GroupBoxFMD27.MouseEnter, GroupBoxFMD28.MouseEnter, GroupBoxFMD29.MouseEnter, GroupBoxFMD30.MouseEnter, GroupBoxFMD31.MouseEnter, GroupBoxFMD32.MouseEnter, GroupBoxFMD33.MouseEnter, GroupBoxFMD34.MouseEnter
        ' The glow goes through the BitmapEffect property, not Effect. Clearing Effect would
        ' therefore leave it in place; only the MouseLeave handler's reset removes it.
        Dim glow1 As New System.Windows.Media.Effects.OuterGlowBitmapEffect
        ' The glow colour is read from colore at hover time, not when the window is built. So
        ' settacolore has to run before the first tile is hovered; until then colore is Nothing.
        glow1.GlowColor = Create.FunzioniGrafiche.Hex2RGB(colore)
        ' The glow size is fixed and does not depend on the theme; only the colour follows the
        ' user's choice.
        glow1.GlowSize = 1.9
        ' sender is typed Object, so BitmapEffect is found by late binding at run time. Every
        ' control named in the Handles clause must expose a BitmapEffect property, or this line
        ' throws. A fresh effect object is built on each enter, so a changed colore shows on the
        ' next hover without further work.
        sender.BitmapEffect = glow1
    End Sub

    ''' <summary>
    ''' MouseEnter and MouseLeave are direct events, so each box's handler runs only for that box.
    ''' Moving the pointer onto a child element inside the box does not raise MouseLeave, so the
    ''' glow stays while the pointer is anywhere over the box or its content. If one listed box sits
    ''' inside another, both glow while the pointer is over the inner one. Like the enter handler,
    ''' this late-bound assignment compiles only with Option Strict Off.
    ''' </summary>
    Private Sub GroupBox1_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles GroupBox1.MouseLeave, GroupBox2.MouseLeave, GroupBox3.MouseLeave, GroupBox4.MouseLeave, GroupBox5.MouseLeave, GroupBox6.MouseLeave, GroupBox7.MouseLeave, GroupBox8.MouseLeave, GroupBox9.MouseLeave, GroupBox10.MouseLeave, GroupBox11.MouseLeave, GroupBox12.MouseLeave, GroupBox13.MouseLeave, GroupBox14.MouseLeave, GroupBox15.MouseLeave, GroupBox16.MouseLeave, GroupBox17.MouseLeave, GroupBox18.MouseLeave, GroupBox19.MouseLeave, GroupBox20.MouseLeave, GroupBox21.MouseLeave, GroupBox22.MouseLeave, GroupBox23.MouseLeave, GroupBox24.MouseLeave, GroupBox25.MouseLeave, GroupBox26.MouseLeave, GroupBox27.MouseLeave, GroupBox28.MouseLeave, GroupBox29.MouseLeave, GroupBox30.MouseLeave, GroupBox31.MouseLeave, GroupBox32.MouseLeave, GroupBox33.MouseLeave, GroupBox34.MouseLeave, GroupBox35.MouseLeave, GroupBox36.MouseLeave, GroupBox37.MouseLeave, GroupBox38.MouseLeave, GroupBox39.MouseLeave, GroupBox40.MouseLeave, GroupBox41.MouseLeave, GroupBox42.MouseLeave, GroupBox43.MouseLeave, GroupBox44.MouseLeave, GroupBox45.MouseLeave, GroupBox46.MouseLeave, GroupBox47.MouseLeave, GroupBox48.MouseLeave, GroupBox49.MouseLeave, GroupBox50.MouseLeave, GroupBox51.MouseLeave, GroupBox52.MouseLeave, GroupBox53.MouseLeave, GroupBox54.MouseLeave, GroupBox55.MouseLeave, GroupBox56.MouseLeave, GroupBox57.MouseLeave, GroupBox58.MouseLeave, GroupBox59.MouseLeave, GroupBox60.MouseLeave, GroupBox61.MouseLeave, GroupBox62.MouseLeave, GroupBox63.MouseLeave, GroupBox64.MouseLeave, GroupBox65.MouseLeave, GroupBox66.MouseLeave, GroupBox67.MouseLeave, GroupBox68.MouseLeave, GroupBox69.MouseLeave, GroupBox70.MouseLeave, GroupBox71.MouseLeave, GroupBox72.MouseLeave, GroupBox73.MouseLeave, GroupBox74.MouseLeave, GroupBox75.MouseLeave, GroupBox76.MouseLeave, GroupBox77.MouseLeave, GroupBox78.MouseLeave, GroupBox79.MouseLeave, GroupBox80.MouseLeave, GroupBox81.MouseLeave, GroupBox82.MouseLeave, GroupBox83.MouseLeave, GroupBox84.MouseLeave, GroupBox85.MouseLeave, GroupBox86.MouseLeave, GroupBox87.MouseLeave, GroupBox88.MouseLeave, GroupBox89.MouseLeave, GroupBox90.MouseLeave, GroupBox91.MouseLeave, GroupBox92.MouseLeave, GroupBox93.MouseLeave, GroupBox94.MouseLeave, GroupBox95.MouseLeave, GroupBox96.MouseLeave, GroupBox97.MouseLeave, GroupBox98.MouseLeave, GroupBox99.MouseLeave, GroupBox100.MouseLeave, GroupBox101.MouseLeave, GroupBox102.MouseLeave, GroupBox103.MouseLeave, GroupBox104.MouseLeave, GroupBox105.MouseLeave, GroupBox106.MouseLeave, GroupBox107.MouseLeave, GroupBox108.MouseLeave, GroupBox109.MouseLeave, GroupBox110.MouseLeave, GroupBox111.MouseLeave, GroupBox112.MouseLeave, GroupBox113.MouseLeave, GroupBox114.MouseLeave, GroupBox115.MouseLeave, GroupBox116.MouseLeave, GroupBox117.MouseLeave, GroupBox118.MouseLeave, GroupBox119.MouseLeave, GroupBox120.MouseLeave, GroupBox121.MouseLeave, GroupBox122.MouseLeave, GroupBox123.MouseLeave, GroupBox124.MouseLeave, GroupBox125.MouseLeave, GroupBox126.MouseLeave, GroupBox127.MouseLeave, GroupBox128.MouseLeave, GroupBox129.MouseLeave, GroupBox130.MouseLeave, GroupBox131.MouseLeave, GroupBox132.MouseLeave, GroupBox133.MouseLeave, GroupBox134.MouseLeave, GroupBox135.MouseLeave, GroupBox136.MouseLeave, GroupBox137.MouseLeave, GroupBox138.MouseLeave, GroupBox139.MouseLeave, GroupBox140.MouseLeave, GroupBox141.MouseLeave, GroupBox142.MouseLeave, GroupBox143.MouseLeave, GroupBox144.MouseLeave, GroupBox209.MouseLeave, GroupBox210.MouseLeave, GroupBox211.MouseLeave, GroupBox212.MouseLeave, GroupBox213.MouseLeave, GroupBox214.MouseLeave, GroupBox215.MouseLeave, GroupBox216.MouseLeave, GroupBox217.MouseLeave, GroupBox218.MouseLeave, GroupBox219.MouseLeave, GroupBox220.MouseLeave, GroupBox221.MouseLeave, GroupBox222.MouseLeave, GroupBox223.MouseLeave, GroupBox224.MouseLeave, GroupBox225.MouseLeave, GroupBox226.MouseLeave, GroupBox227.MouseLeave, GroupBox228.MouseLeave, GroupBox229.MouseLeave, GroupBox230.MouseLeave, GroupBox231.MouseLeave, GroupBox232.MouseLeave, GroupBox233.MouseLeave, GroupBox234.MouseLeave, GroupBox235.MouseLeave, GroupBox236.MouseLeave, GroupBox237.MouseLeave, GroupBox238.MouseLeave, GroupBox239.MouseLeave, GroupBox240.MouseLeave, GroupBox241.MouseLeave, GroupBox242.MouseLeave, GroupBox243.MouseLeave, GroupBox244.MouseLeave, GroupBoxFMD1.MouseLeave, GroupBoxFMD2.MouseLeave, GroupBoxFMD3.MouseLeave, GroupBoxFMD4.MouseLeave, GroupBoxFMD5.MouseLeave, GroupBoxFMD6.MouseLeave, GroupBoxFMD7.MouseLeave, GroupBoxFMD8.MouseLeave, GroupBoxFMD9.MouseLeave, GroupBoxFMD10.MouseLeave, GroupBoxFMD11.MouseLeave, GroupBoxFMD12.MouseLeave, GroupBoxFMD13.MouseLeave, GroupBoxFMD14.MouseLeave, GroupBoxFMD15.MouseLeave, GroupBoxFMD16.MouseLeave, GroupBoxFMD17.MouseLeave, GroupBoxFMD18.MouseLeave, GroupBoxFMD19.MouseLeave, GroupBoxFMD20.MouseLeave, GroupBoxFMD21.MouseLeave, GroupBoxFMD22.MouseLeave, GroupBoxFMD23.MouseLeave, GroupBoxFMD24.MouseLeave, GroupBoxFMD25.MouseLeave, GroupBoxFMD26.MouseLeave, GroupBoxFMD27.MouseLeave, GroupBoxFMD28.MouseLeave, GroupBoxFMD29.MouseLeave, GroupBoxFMD30.MouseLeave, GroupBoxFMD31.MouseLeave, GroupBoxFMD32.MouseLeave, GroupBoxFMD33.MouseLeave, GroupBoxFMD34.MouseLeave
        ' Nothing removes whatever bitmap effect the group box carries, not only the glow set on
        ' enter. This handler must be wired to the same group boxes as the MouseEnter handler. A
        ' box that appears only in the enter list keeps its glow after the pointer leaves.
        sender.BitmapEffect = Nothing
    End Sub

    ''' <summary>
    ''' Maps the theme name from the global settings to the hover glow colour. All five colours are
    ''' fully opaque, with alpha FF in the first byte. It must run before any tile is hovered, since
    ''' the enter handler reads colore directly.
    ''' </summary>
    Private Sub settacolore()
        ' ToUpper makes the match case-insensitive, so "blue", "Blue" and "BLUE" all give the blue
        ' glow. ColorTheme must not be Nothing here, or ToUpper throws. A theme that matches none
        ' of the five cases assigns nothing, and colore keeps the value it already held. If it was
        ' never set, that value is Nothing.
        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
            ' The Case labels are all different, so their order has no effect and at most one
            ' branch runs. Each value is a hex string in #AARRGGBB form, which the enter handler
            ' passes to Create.FunzioniGrafiche.Hex2RGB on every hover. For example, a ColorTheme
            ' of "red" becomes "RED" after ToUpper and sets colore to the first string below.
            Case "RED"
                colore = "#FFFF5E00"
            ' A theme of "Blue" reaches this case after ToUpper and leaves colore as "#FF00ADFF".
            ' The next MouseEnter builds its glow from that string.
            Case "BLUE"
                colore = "#FF00ADFF"
            ' Spaces are not trimmed before matching. A theme stored as "green " with a trailing
            ' space does not reach this case.
            Case "GREEN"
                colore = "#FFB0C81D"
            ' This is the only case in which every channel is FF, so the glow is plain white at
            ' full opacity.
            Case "WHITE"
                colore = "#FFFFFFFF"
            ' settacolore only assigns colore and touches no group box. A glow already on screen
            ' keeps its old colour until the pointer leaves that box and enters a box again.
            Case "YELLOW"
                colore = "#FFE0B509"
        End Select
    End Sub
End Class
