Imports Microsoft.Win32
Imports System.Windows.Controls
Imports System.Drawing.Printing
Imports System.Printing
Imports System.Collections.Generic


Partial Public Class SceltaTemplate
    Inherits System.Windows.Window


    ''' <summary>
    ''' Public field, so any code holding this window can read or overwrite it. It starts as
    ''' Nothing. In Visual Basic, TemplateScelto = "" is True for Nothing, but calling a member such
    ''' as Length on it throws.
    ''' </summary>
    Public TemplateScelto As String
    ''' <summary>
    ''' Public Boolean that starts False when the caller does not set it.
    ''' </summary>
    Public SoloCorner As Boolean
    ''' <summary>
    ''' Public Boolean that starts False when the caller does not set it.
    ''' </summary>
    Public NoPatterns As Boolean

    ''' <summary>
    ''' As a Const this value is substituted at every use when the code is compiled. Code that
    ''' branches on it is fixed at build time, and changing it takes a rebuild.
    ''' </summary>
    Private Const DOPPIOCLICK = False
    ''' <summary>
    ''' A field rather than a local, so its value lasts across event handlers of the same window
    ''' instance. It starts False.
    ''' </summary>
    Private Exporting As Boolean

    ''' <summary>
    ''' This WithEvents field has the window's own type and is Nothing until something is assigned
    ''' to it. A handler with a Handles clause on frmSceltaTemplate fires only for the instance
    ''' stored here. Events of the window itself need Handles Me or MyBase.
    ''' </summary>
    Friend WithEvents frmSceltaTemplate As SceltaTemplate
    ''' <summary>
    ''' Every WithEvents field acts as a property. Assigning a new control detaches the
    ''' Handles-clause handlers from the old object and attaches them to the new one. Assigning
    ''' Nothing leaves the handlers attached to no object.
    ''' </summary>
    Friend WithEvents TabControl1 As System.Windows.Controls.TabControl
    Friend WithEvents TabItemSimple As System.Windows.Controls.TabItem
    ''' <summary>
    ''' The six tab grids are grdSimple, grdCorner, grdComposite, grdSPecial, grdWizard and
    ''' grdCorneFMD. Each slot's controls are declared as a GroupBox, then a Canvas, then a Label
    ''' where one exists.
    ''' </summary>
    Friend WithEvents grdSimple As System.Windows.Controls.Grid
    Friend WithEvents GroupBox1 As System.Windows.Controls.GroupBox
    Friend WithEvents S001 As System.Windows.Controls.Canvas
    ''' <summary>
    ''' The label numbers do not follow the canvas numbers. S001 is declared with Label10, S002 with
    ''' Label1, and from S003 on the label number runs one or two ahead. Match a label to its slot
    ''' by declaration order, not by its digits.
    ''' </summary>
    Friend WithEvents Label10 As System.Windows.Controls.Label
    Friend WithEvents GroupBox2 As System.Windows.Controls.GroupBox
    Friend WithEvents S002 As System.Windows.Controls.Canvas
    Friend WithEvents Label1 As System.Windows.Controls.Label
    Friend WithEvents GroupBox3 As System.Windows.Controls.GroupBox
    Friend WithEvents S003 As System.Windows.Controls.Canvas
    Friend WithEvents Label3 As System.Windows.Controls.Label
    Friend WithEvents GroupBox4 As System.Windows.Controls.GroupBox
    Friend WithEvents S004 As System.Windows.Controls.Canvas
    Friend WithEvents Label4 As System.Windows.Controls.Label
    Friend WithEvents GroupBox5 As System.Windows.Controls.GroupBox
    Friend WithEvents S005 As System.Windows.Controls.Canvas
    Friend WithEvents Label5 As System.Windows.Controls.Label
    Friend WithEvents GroupBox6 As System.Windows.Controls.GroupBox
    Friend WithEvents S006 As System.Windows.Controls.Canvas
    Friend WithEvents Label6 As System.Windows.Controls.Label
    Friend WithEvents GroupBox7 As System.Windows.Controls.GroupBox
    Friend WithEvents S007 As System.Windows.Controls.Canvas
    Friend WithEvents Label7 As System.Windows.Controls.Label
    Friend WithEvents GroupBox8 As System.Windows.Controls.GroupBox
    Friend WithEvents S008 As System.Windows.Controls.Canvas
    Friend WithEvents Label8 As System.Windows.Controls.Label
    Friend WithEvents GroupBox9 As System.Windows.Controls.GroupBox
    Friend WithEvents S009 As System.Windows.Controls.Canvas
    Friend WithEvents Label9 As System.Windows.Controls.Label
    Friend WithEvents GroupBox10 As System.Windows.Controls.GroupBox
    Friend WithEvents S010 As System.Windows.Controls.Canvas
    Friend WithEvents Label11 As System.Windows.Controls.Label
    Friend WithEvents GroupBox11 As System.Windows.Controls.GroupBox
    Friend WithEvents S011 As System.Windows.Controls.Canvas
    Friend WithEvents Label12 As System.Windows.Controls.Label
    Friend WithEvents GroupBox12 As System.Windows.Controls.GroupBox
    Friend WithEvents S012 As System.Windows.Controls.Canvas
    Friend WithEvents Label13 As System.Windows.Controls.Label
    Friend WithEvents GroupBox13 As System.Windows.Controls.GroupBox
    Friend WithEvents S013 As System.Windows.Controls.Canvas
    Friend WithEvents Label14 As System.Windows.Controls.Label
    Friend WithEvents GroupBox14 As System.Windows.Controls.GroupBox
    Friend WithEvents S014 As System.Windows.Controls.Canvas
    Friend WithEvents Label15 As System.Windows.Controls.Label
    Friend WithEvents GroupBox15 As System.Windows.Controls.GroupBox
    Friend WithEvents S015 As System.Windows.Controls.Canvas
    Friend WithEvents Label16 As System.Windows.Controls.Label
    Friend WithEvents GroupBox16 As System.Windows.Controls.GroupBox
    Friend WithEvents S016 As System.Windows.Controls.Canvas
    Friend WithEvents Label17 As System.Windows.Controls.Label
    Friend WithEvents GroupBox17 As System.Windows.Controls.GroupBox
    Friend WithEvents S017 As System.Windows.Controls.Canvas
    Friend WithEvents Label18 As System.Windows.Controls.Label
    Friend WithEvents GroupBox18 As System.Windows.Controls.GroupBox
    Friend WithEvents S018 As System.Windows.Controls.Canvas
    Friend WithEvents Label19 As System.Windows.Controls.Label
    Friend WithEvents GroupBox19 As System.Windows.Controls.GroupBox
    Friend WithEvents S019 As System.Windows.Controls.Canvas
    Friend WithEvents Label20 As System.Windows.Controls.Label
    Friend WithEvents GroupBox20 As System.Windows.Controls.GroupBox
    Friend WithEvents S020 As System.Windows.Controls.Canvas
    Friend WithEvents Label21 As System.Windows.Controls.Label
    Friend WithEvents GroupBox21 As System.Windows.Controls.GroupBox
    Friend WithEvents S021 As System.Windows.Controls.Canvas
    Friend WithEvents Label22 As System.Windows.Controls.Label
    Friend WithEvents GroupBox22 As System.Windows.Controls.GroupBox
    Friend WithEvents S022 As System.Windows.Controls.Canvas
    Friend WithEvents Label23 As System.Windows.Controls.Label
    Friend WithEvents GroupBox23 As System.Windows.Controls.GroupBox
    Friend WithEvents S023 As System.Windows.Controls.Canvas
    Friend WithEvents Label24 As System.Windows.Controls.Label
    Friend WithEvents GroupBox24 As System.Windows.Controls.GroupBox
    Friend WithEvents S024 As System.Windows.Controls.Canvas
    Friend WithEvents Label25 As System.Windows.Controls.Label
    Friend WithEvents GroupBox25 As System.Windows.Controls.GroupBox
    Friend WithEvents S025 As System.Windows.Controls.Canvas
    Friend WithEvents Label26 As System.Windows.Controls.Label
    Friend WithEvents GroupBox26 As System.Windows.Controls.GroupBox
    Friend WithEvents S026 As System.Windows.Controls.Canvas
    Friend WithEvents Label27 As System.Windows.Controls.Label
    Friend WithEvents GroupBox27 As System.Windows.Controls.GroupBox
    Friend WithEvents S027 As System.Windows.Controls.Canvas
    Friend WithEvents Label28 As System.Windows.Controls.Label
    Friend WithEvents GroupBox28 As System.Windows.Controls.GroupBox
    Friend WithEvents S028 As System.Windows.Controls.Canvas
    Friend WithEvents Label29 As System.Windows.Controls.Label
    Friend WithEvents GroupBox29 As System.Windows.Controls.GroupBox
    Friend WithEvents S029 As System.Windows.Controls.Canvas
    Friend WithEvents Label30 As System.Windows.Controls.Label
    Friend WithEvents GroupBox30 As System.Windows.Controls.GroupBox
    Friend WithEvents S030 As System.Windows.Controls.Canvas
    Friend WithEvents Label31 As System.Windows.Controls.Label
    Friend WithEvents GroupBox31 As System.Windows.Controls.GroupBox
    Friend WithEvents S031 As System.Windows.Controls.Canvas
    Friend WithEvents Label32 As System.Windows.Controls.Label
    Friend WithEvents GroupBox32 As System.Windows.Controls.GroupBox
    Friend WithEvents S032 As System.Windows.Controls.Canvas
    Friend WithEvents Label33 As System.Windows.Controls.Label
    Friend WithEvents GroupBox33 As System.Windows.Controls.GroupBox
    Friend WithEvents S033 As System.Windows.Controls.Canvas
    Friend WithEvents Label34 As System.Windows.Controls.Label
    Friend WithEvents GroupBox34 As System.Windows.Controls.GroupBox
    Friend WithEvents S034 As System.Windows.Controls.Canvas
    Friend WithEvents Label35 As System.Windows.Controls.Label
    Friend WithEvents GroupBox35 As System.Windows.Controls.GroupBox
    Friend WithEvents S035 As System.Windows.Controls.Canvas
    Friend WithEvents Label36 As System.Windows.Controls.Label
    Friend WithEvents GroupBox36 As System.Windows.Controls.GroupBox
    Friend WithEvents S036 As System.Windows.Controls.Canvas
    Friend WithEvents Label37 As System.Windows.Controls.Label
    ''' <summary>
    ''' Each tab declares its own cancel button, and the numbers do not follow tab order. Cancel3 is
    ''' on the simple tab, Cancel2 on the corner tab, Cancel1 on the composite tab, Cancel4 on the
    ''' special tab, Cancel5 on the wizard tab and CancelF000 on the last tab.
    ''' </summary>
    Friend WithEvents Cancel3 As System.Windows.Controls.Button
    ''' <summary>
    ''' The export and PNG controls are declared only in the simple tab's run. The other tabs
    ''' declare no export or PNG buttons of their own.
    ''' </summary>
    Friend WithEvents lblExport As System.Windows.Controls.Label
    Friend WithEvents imgExport As System.Windows.Controls.Image
    Friend WithEvents cmdExport As System.Windows.Controls.Button
    Friend WithEvents Image88 As System.Windows.Controls.Image
    Friend WithEvents cmdPng As System.Windows.Controls.Button
    Friend WithEvents Image13 As System.Windows.Controls.Image
    ''' <summary>
    ''' The corner tab is TabItemCorne, and its slots are C001 to C036 inside grdCorner.
    ''' </summary>
    Friend WithEvents TabItemCorne As System.Windows.Controls.TabItem
    Friend WithEvents grdCorner As System.Windows.Controls.Grid
    Friend WithEvents GroupBox37 As System.Windows.Controls.GroupBox
    Friend WithEvents C001 As System.Windows.Controls.Canvas
    Friend WithEvents Label38 As System.Windows.Controls.Label
    Friend WithEvents GroupBox38 As System.Windows.Controls.GroupBox
    Friend WithEvents C002 As System.Windows.Controls.Canvas
    Friend WithEvents Label39 As System.Windows.Controls.Label
    Friend WithEvents GroupBox39 As System.Windows.Controls.GroupBox
    Friend WithEvents C003 As System.Windows.Controls.Canvas
    ''' <summary>
    ''' From here through the special tab the labels are named Labe40 to Labe145. A search or
    ''' pattern on "Label" does not match them, although Label38 and Label39 just above do.
    ''' </summary>
    Friend WithEvents Labe40 As System.Windows.Controls.Label
    Friend WithEvents GroupBox40 As System.Windows.Controls.GroupBox
    Friend WithEvents C004 As System.Windows.Controls.Canvas
    Friend WithEvents Labe41 As System.Windows.Controls.Label
    Friend WithEvents GroupBox41 As System.Windows.Controls.GroupBox
    Friend WithEvents C005 As System.Windows.Controls.Canvas
    Friend WithEvents Labe42 As System.Windows.Controls.Label
    Friend WithEvents GroupBox42 As System.Windows.Controls.GroupBox
    Friend WithEvents C006 As System.Windows.Controls.Canvas
    Friend WithEvents Labe43 As System.Windows.Controls.Label
    Friend WithEvents GroupBox43 As System.Windows.Controls.GroupBox
    Friend WithEvents C007 As System.Windows.Controls.Canvas
    Friend WithEvents Labe44 As System.Windows.Controls.Label
    Friend WithEvents GroupBox44 As System.Windows.Controls.GroupBox
    Friend WithEvents C008 As System.Windows.Controls.Canvas
    Friend WithEvents Labe45 As System.Windows.Controls.Label
    Friend WithEvents GroupBox45 As System.Windows.Controls.GroupBox
    Friend WithEvents C009 As System.Windows.Controls.Canvas
    Friend WithEvents Labe46 As System.Windows.Controls.Label
    Friend WithEvents GroupBox46 As System.Windows.Controls.GroupBox
    Friend WithEvents C010 As System.Windows.Controls.Canvas
    Friend WithEvents Labe47 As System.Windows.Controls.Label
    Friend WithEvents GroupBox47 As System.Windows.Controls.GroupBox
    Friend WithEvents C011 As System.Windows.Controls.Canvas
    Friend WithEvents Labe48 As System.Windows.Controls.Label
    Friend WithEvents GroupBox48 As System.Windows.Controls.GroupBox
    Friend WithEvents C012 As System.Windows.Controls.Canvas
    Friend WithEvents Labe49 As System.Windows.Controls.Label
    Friend WithEvents GroupBox49 As System.Windows.Controls.GroupBox
    Friend WithEvents C013 As System.Windows.Controls.Canvas
    Friend WithEvents Labe50 As System.Windows.Controls.Label
    Friend WithEvents GroupBox50 As System.Windows.Controls.GroupBox
    Friend WithEvents C014 As System.Windows.Controls.Canvas
    Friend WithEvents Labe51 As System.Windows.Controls.Label
    Friend WithEvents GroupBox51 As System.Windows.Controls.GroupBox
    Friend WithEvents C015 As System.Windows.Controls.Canvas
    Friend WithEvents Labe52 As System.Windows.Controls.Label
    Friend WithEvents GroupBox52 As System.Windows.Controls.GroupBox
    Friend WithEvents C016 As System.Windows.Controls.Canvas
    Friend WithEvents Labe53 As System.Windows.Controls.Label
    Friend WithEvents GroupBox53 As System.Windows.Controls.GroupBox
    Friend WithEvents C017 As System.Windows.Controls.Canvas
    Friend WithEvents Labe54 As System.Windows.Controls.Label
    Friend WithEvents GroupBox54 As System.Windows.Controls.GroupBox
    Friend WithEvents C018 As System.Windows.Controls.Canvas
    Friend WithEvents Labe55 As System.Windows.Controls.Label
    Friend WithEvents GroupBox55 As System.Windows.Controls.GroupBox
    Friend WithEvents C019 As System.Windows.Controls.Canvas
    Friend WithEvents Labe56 As System.Windows.Controls.Label
    Friend WithEvents GroupBox56 As System.Windows.Controls.GroupBox
    Friend WithEvents C020 As System.Windows.Controls.Canvas
    Friend WithEvents Labe57 As System.Windows.Controls.Label
    Friend WithEvents GroupBox57 As System.Windows.Controls.GroupBox
    Friend WithEvents C021 As System.Windows.Controls.Canvas
    Friend WithEvents Labe58 As System.Windows.Controls.Label
    Friend WithEvents GroupBox58 As System.Windows.Controls.GroupBox
    Friend WithEvents C022 As System.Windows.Controls.Canvas
    Friend WithEvents Labe59 As System.Windows.Controls.Label
    Friend WithEvents GroupBox59 As System.Windows.Controls.GroupBox
    Friend WithEvents C023 As System.Windows.Controls.Canvas
    Friend WithEvents Labe60 As System.Windows.Controls.Label
    Friend WithEvents GroupBox60 As System.Windows.Controls.GroupBox
    Friend WithEvents C024 As System.Windows.Controls.Canvas
    Friend WithEvents Labe61 As System.Windows.Controls.Label
    Friend WithEvents GroupBox61 As System.Windows.Controls.GroupBox
    Friend WithEvents C025 As System.Windows.Controls.Canvas
    Friend WithEvents Labe62 As System.Windows.Controls.Label
    Friend WithEvents GroupBox62 As System.Windows.Controls.GroupBox
    Friend WithEvents C026 As System.Windows.Controls.Canvas
    Friend WithEvents Labe63 As System.Windows.Controls.Label
    Friend WithEvents GroupBox63 As System.Windows.Controls.GroupBox
    Friend WithEvents C027 As System.Windows.Controls.Canvas
    Friend WithEvents Labe64 As System.Windows.Controls.Label
    Friend WithEvents GroupBox64 As System.Windows.Controls.GroupBox
    Friend WithEvents C028 As System.Windows.Controls.Canvas
    Friend WithEvents Labe65 As System.Windows.Controls.Label
    Friend WithEvents GroupBox65 As System.Windows.Controls.GroupBox
    ''' <summary>
    ''' This canvas is named C0298, outside the C001 to C036 pattern of its neighbours. A name built
    ''' as "C" plus a three-digit slot number gives C029 for the 29th corner slot, and no field has
    ''' that name.
    ''' </summary>
    Friend WithEvents C0298 As System.Windows.Controls.Canvas
    Friend WithEvents Labe66 As System.Windows.Controls.Label
    Friend WithEvents GroupBox66 As System.Windows.Controls.GroupBox
    Friend WithEvents C030 As System.Windows.Controls.Canvas
    Friend WithEvents Labe67 As System.Windows.Controls.Label
    Friend WithEvents GroupBox67 As System.Windows.Controls.GroupBox
    Friend WithEvents C031 As System.Windows.Controls.Canvas
    Friend WithEvents Labe68 As System.Windows.Controls.Label
    Friend WithEvents GroupBox68 As System.Windows.Controls.GroupBox
    Friend WithEvents C032 As System.Windows.Controls.Canvas
    Friend WithEvents Labe69 As System.Windows.Controls.Label
    Friend WithEvents GroupBox69 As System.Windows.Controls.GroupBox
    Friend WithEvents C033 As System.Windows.Controls.Canvas
    Friend WithEvents Labe70 As System.Windows.Controls.Label
    Friend WithEvents GroupBox70 As System.Windows.Controls.GroupBox
    Friend WithEvents C034 As System.Windows.Controls.Canvas
    Friend WithEvents Labe71 As System.Windows.Controls.Label
    Friend WithEvents GroupBox71 As System.Windows.Controls.GroupBox
    Friend WithEvents C035 As System.Windows.Controls.Canvas
    Friend WithEvents Labe72 As System.Windows.Controls.Label
    Friend WithEvents GroupBox72 As System.Windows.Controls.GroupBox
    Friend WithEvents C036 As System.Windows.Controls.Canvas
    Friend WithEvents Labe73 As System.Windows.Controls.Label
    Friend WithEvents Cancel2 As System.Windows.Controls.Button
    ''' <summary>
    ''' The composite tab's slots are M001 to M036 inside grdComposite, labelled Labe74 to Labe109.
    ''' </summary>
    Friend WithEvents TabItemComposite As System.Windows.Controls.TabItem
    Friend WithEvents grdComposite As System.Windows.Controls.Grid
    Friend WithEvents GroupBox73 As System.Windows.Controls.GroupBox
    Friend WithEvents M001 As System.Windows.Controls.Canvas
    Friend WithEvents Labe74 As System.Windows.Controls.Label
    Friend WithEvents GroupBox74 As System.Windows.Controls.GroupBox
    Friend WithEvents M002 As System.Windows.Controls.Canvas
    Friend WithEvents Labe75 As System.Windows.Controls.Label
    Friend WithEvents GroupBox75 As System.Windows.Controls.GroupBox
    Friend WithEvents M003 As System.Windows.Controls.Canvas
    Friend WithEvents Labe76 As System.Windows.Controls.Label
    Friend WithEvents GroupBox76 As System.Windows.Controls.GroupBox
    Friend WithEvents M004 As System.Windows.Controls.Canvas
    Friend WithEvents Labe77 As System.Windows.Controls.Label
    Friend WithEvents GroupBox77 As System.Windows.Controls.GroupBox
    Friend WithEvents M005 As System.Windows.Controls.Canvas
    Friend WithEvents Labe78 As System.Windows.Controls.Label
    Friend WithEvents GroupBox78 As System.Windows.Controls.GroupBox
    Friend WithEvents M006 As System.Windows.Controls.Canvas
    Friend WithEvents Labe79 As System.Windows.Controls.Label
    Friend WithEvents GroupBox79 As System.Windows.Controls.GroupBox
    Friend WithEvents M007 As System.Windows.Controls.Canvas
    Friend WithEvents Labe80 As System.Windows.Controls.Label
    Friend WithEvents GroupBox80 As System.Windows.Controls.GroupBox
    Friend WithEvents M008 As System.Windows.Controls.Canvas
    Friend WithEvents Labe81 As System.Windows.Controls.Label
    Friend WithEvents GroupBox81 As System.Windows.Controls.GroupBox
    Friend WithEvents M009 As System.Windows.Controls.Canvas
    Friend WithEvents Labe82 As System.Windows.Controls.Label
    Friend WithEvents GroupBox82 As System.Windows.Controls.GroupBox
    Friend WithEvents M010 As System.Windows.Controls.Canvas
    Friend WithEvents Labe83 As System.Windows.Controls.Label
    Friend WithEvents GroupBox83 As System.Windows.Controls.GroupBox
    Friend WithEvents M011 As System.Windows.Controls.Canvas
    Friend WithEvents Labe84 As System.Windows.Controls.Label
    Friend WithEvents GroupBox84 As System.Windows.Controls.GroupBox
    Friend WithEvents M012 As System.Windows.Controls.Canvas
    Friend WithEvents Labe85 As System.Windows.Controls.Label
    Friend WithEvents GroupBox85 As System.Windows.Controls.GroupBox
    Friend WithEvents M013 As System.Windows.Controls.Canvas
    Friend WithEvents Labe86 As System.Windows.Controls.Label
    Friend WithEvents GroupBox86 As System.Windows.Controls.GroupBox
    Friend WithEvents M014 As System.Windows.Controls.Canvas
    Friend WithEvents Labe87 As System.Windows.Controls.Label
    Friend WithEvents GroupBox87 As System.Windows.Controls.GroupBox
    Friend WithEvents M015 As System.Windows.Controls.Canvas
    Friend WithEvents Labe88 As System.Windows.Controls.Label
    Friend WithEvents GroupBox88 As System.Windows.Controls.GroupBox
    Friend WithEvents M016 As System.Windows.Controls.Canvas
    Friend WithEvents Labe89 As System.Windows.Controls.Label
    Friend WithEvents GroupBox89 As System.Windows.Controls.GroupBox
    Friend WithEvents M017 As System.Windows.Controls.Canvas
    Friend WithEvents Labe90 As System.Windows.Controls.Label
    Friend WithEvents GroupBox90 As System.Windows.Controls.GroupBox
    Friend WithEvents M018 As System.Windows.Controls.Canvas
    Friend WithEvents Labe91 As System.Windows.Controls.Label
    Friend WithEvents GroupBox91 As System.Windows.Controls.GroupBox
    Friend WithEvents M019 As System.Windows.Controls.Canvas
    Friend WithEvents Labe92 As System.Windows.Controls.Label
    Friend WithEvents GroupBox92 As System.Windows.Controls.GroupBox
    Friend WithEvents M020 As System.Windows.Controls.Canvas
    Friend WithEvents Labe93 As System.Windows.Controls.Label
    Friend WithEvents GroupBox93 As System.Windows.Controls.GroupBox
    Friend WithEvents M021 As System.Windows.Controls.Canvas
    Friend WithEvents Labe94 As System.Windows.Controls.Label
    Friend WithEvents GroupBox94 As System.Windows.Controls.GroupBox
    Friend WithEvents M022 As System.Windows.Controls.Canvas
    Friend WithEvents Labe95 As System.Windows.Controls.Label
    Friend WithEvents GroupBox95 As System.Windows.Controls.GroupBox
    Friend WithEvents M023 As System.Windows.Controls.Canvas
    Friend WithEvents Labe96 As System.Windows.Controls.Label
    Friend WithEvents GroupBox96 As System.Windows.Controls.GroupBox
    Friend WithEvents M024 As System.Windows.Controls.Canvas
    Friend WithEvents Labe97 As System.Windows.Controls.Label
    Friend WithEvents GroupBox97 As System.Windows.Controls.GroupBox
    Friend WithEvents M025 As System.Windows.Controls.Canvas
    Friend WithEvents Labe98 As System.Windows.Controls.Label
    Friend WithEvents GroupBox98 As System.Windows.Controls.GroupBox
    Friend WithEvents M026 As System.Windows.Controls.Canvas
    Friend WithEvents Labe99 As System.Windows.Controls.Label
    Friend WithEvents GroupBox99 As System.Windows.Controls.GroupBox
    Friend WithEvents M027 As System.Windows.Controls.Canvas
    Friend WithEvents Labe100 As System.Windows.Controls.Label
    Friend WithEvents GroupBox100 As System.Windows.Controls.GroupBox
    Friend WithEvents M028 As System.Windows.Controls.Canvas
    Friend WithEvents Labe101 As System.Windows.Controls.Label
    Friend WithEvents GroupBox101 As System.Windows.Controls.GroupBox
    Friend WithEvents M029 As System.Windows.Controls.Canvas
    Friend WithEvents Labe102 As System.Windows.Controls.Label
    Friend WithEvents GroupBox102 As System.Windows.Controls.GroupBox
    Friend WithEvents M030 As System.Windows.Controls.Canvas
    Friend WithEvents Labe103 As System.Windows.Controls.Label
    Friend WithEvents GroupBox103 As System.Windows.Controls.GroupBox
    Friend WithEvents M031 As System.Windows.Controls.Canvas
    Friend WithEvents Labe104 As System.Windows.Controls.Label
    Friend WithEvents GroupBox104 As System.Windows.Controls.GroupBox
    Friend WithEvents M032 As System.Windows.Controls.Canvas
    Friend WithEvents Labe105 As System.Windows.Controls.Label
    Friend WithEvents GroupBox105 As System.Windows.Controls.GroupBox
    Friend WithEvents M033 As System.Windows.Controls.Canvas
    Friend WithEvents Labe106 As System.Windows.Controls.Label
    Friend WithEvents GroupBox106 As System.Windows.Controls.GroupBox
    Friend WithEvents M034 As System.Windows.Controls.Canvas
    Friend WithEvents Labe121 As System.Windows.Controls.Label
    Friend WithEvents GroupBox121 As System.Windows.Controls.GroupBox
    Friend WithEvents X013 As System.Windows.Controls.Canvas
    Friend WithEvents Labe122 As System.Windows.Controls.Label
    Friend WithEvents GroupBox122 As System.Windows.Controls.GroupBox
    Friend WithEvents X014 As System.Windows.Controls.Canvas
    Friend WithEvents Labe123 As System.Windows.Controls.Label
    Friend WithEvents GroupBox123 As System.Windows.Controls.GroupBox
    Friend WithEvents X015 As System.Windows.Controls.Canvas
    Friend WithEvents Labe124 As System.Windows.Controls.Label
    Friend WithEvents GroupBox124 As System.Windows.Controls.GroupBox
    Friend WithEvents X016 As System.Windows.Controls.Canvas
    Friend WithEvents Labe125 As System.Windows.Controls.Label
    Friend WithEvents GroupBox125 As System.Windows.Controls.GroupBox
    Friend WithEvents X017 As System.Windows.Controls.Canvas
    Friend WithEvents Labe126 As System.Windows.Controls.Label
    Friend WithEvents GroupBox126 As System.Windows.Controls.GroupBox
    Friend WithEvents X018 As System.Windows.Controls.Canvas
    Friend WithEvents Labe127 As System.Windows.Controls.Label
    Friend WithEvents GroupBox127 As System.Windows.Controls.GroupBox
    Friend WithEvents X019 As System.Windows.Controls.Canvas
    Friend WithEvents Labe128 As System.Windows.Controls.Label
    Friend WithEvents GroupBox128 As System.Windows.Controls.GroupBox
    Friend WithEvents X020 As System.Windows.Controls.Canvas
    Friend WithEvents Labe129 As System.Windows.Controls.Label
    Friend WithEvents GroupBox129 As System.Windows.Controls.GroupBox
    Friend WithEvents X021 As System.Windows.Controls.Canvas
    Friend WithEvents Labe130 As System.Windows.Controls.Label
    Friend WithEvents GroupBox130 As System.Windows.Controls.GroupBox
    Friend WithEvents X022 As System.Windows.Controls.Canvas
    Friend WithEvents Labe131 As System.Windows.Controls.Label
    Friend WithEvents GroupBox131 As System.Windows.Controls.GroupBox
    Friend WithEvents X023 As System.Windows.Controls.Canvas
    Friend WithEvents Labe132 As System.Windows.Controls.Label
    Friend WithEvents GroupBox132 As System.Windows.Controls.GroupBox
    Friend WithEvents X024 As System.Windows.Controls.Canvas
    Friend WithEvents Labe133 As System.Windows.Controls.Label
    Friend WithEvents GroupBox133 As System.Windows.Controls.GroupBox
    Friend WithEvents X025 As System.Windows.Controls.Canvas
    Friend WithEvents Labe134 As System.Windows.Controls.Label
    Friend WithEvents GroupBox134 As System.Windows.Controls.GroupBox
    Friend WithEvents X026 As System.Windows.Controls.Canvas
    Friend WithEvents Labe135 As System.Windows.Controls.Label
    Friend WithEvents P005 As System.Windows.Controls.Canvas
    Friend WithEvents Image5 As System.Windows.Controls.Image
    Friend WithEvents Label214 As System.Windows.Controls.Label
    Friend WithEvents GroupBox214 As System.Windows.Controls.GroupBox
    Friend WithEvents P006 As System.Windows.Controls.Canvas
    Friend WithEvents Image6 As System.Windows.Controls.Image
    Friend WithEvents Label215 As System.Windows.Controls.Label
    Friend WithEvents GroupBox215 As System.Windows.Controls.GroupBox
    Friend WithEvents P007 As System.Windows.Controls.Canvas
    Friend WithEvents Image7 As System.Windows.Controls.Image
    Friend WithEvents Label216 As System.Windows.Controls.Label
    Friend WithEvents GroupBox216 As System.Windows.Controls.GroupBox
    Friend WithEvents P008 As System.Windows.Controls.Canvas
    Friend WithEvents Image8 As System.Windows.Controls.Image
    Friend WithEvents Label217 As System.Windows.Controls.Label
    Friend WithEvents GroupBox217 As System.Windows.Controls.GroupBox
    Friend WithEvents P009 As System.Windows.Controls.Canvas
    Friend WithEvents Image9 As System.Windows.Controls.Image
    Friend WithEvents Label218 As System.Windows.Controls.Label
    Friend WithEvents GroupBox218 As System.Windows.Controls.GroupBox
    Friend WithEvents P010 As System.Windows.Controls.Canvas
    Friend WithEvents Image10 As System.Windows.Controls.Image
    Friend WithEvents Label219 As System.Windows.Controls.Label
    Friend WithEvents GroupBox219 As System.Windows.Controls.GroupBox
    Friend WithEvents P011 As System.Windows.Controls.Canvas
    Friend WithEvents Image11 As System.Windows.Controls.Image
    Friend WithEvents Label220 As System.Windows.Controls.Label
    Friend WithEvents GroupBox220 As System.Windows.Controls.GroupBox
    Friend WithEvents P012 As System.Windows.Controls.Canvas
    Friend WithEvents Image12 As System.Windows.Controls.Image
    Friend WithEvents Label221 As System.Windows.Controls.Label
    Friend WithEvents GroupBox221 As System.Windows.Controls.GroupBox
    Friend WithEvents P013 As System.Windows.Controls.Canvas
    ''' <summary>
    ''' The image for wizard slot P013 is Image113, not Image13. Image13 is a different field,
    ''' declared with cmdPng on the simple tab, so a rename or search by slot number lands on the
    ''' wrong control.
    ''' </summary>
    Friend WithEvents Image113 As System.Windows.Controls.Image
    Friend WithEvents Label222 As System.Windows.Controls.Label
    Friend WithEvents GroupBox222 As System.Windows.Controls.GroupBox
    Friend WithEvents P014 As System.Windows.Controls.Canvas
    Friend WithEvents Image14 As System.Windows.Controls.Image
    Friend WithEvents Label223 As System.Windows.Controls.Label
    Friend WithEvents GroupBox223 As System.Windows.Controls.GroupBox
    Friend WithEvents P015 As System.Windows.Controls.Canvas
    Friend WithEvents Image15 As System.Windows.Controls.Image
    Friend WithEvents Label224 As System.Windows.Controls.Label
    Friend WithEvents GroupBox224 As System.Windows.Controls.GroupBox
    ''' <summary>
    ''' From P016 to P036 the wizard slots declare only a GroupBox, a Canvas and a Label, with no
    ''' Image. Only P001 to P015 carry an Image field.
    ''' </summary>
    Friend WithEvents P016 As System.Windows.Controls.Canvas
    Friend WithEvents Label225 As System.Windows.Controls.Label
    Friend WithEvents GroupBox225 As System.Windows.Controls.GroupBox
    Friend WithEvents P017 As System.Windows.Controls.Canvas
    Friend WithEvents Label226 As System.Windows.Controls.Label
    Friend WithEvents GroupBox226 As System.Windows.Controls.GroupBox
    Friend WithEvents P018 As System.Windows.Controls.Canvas
    Friend WithEvents Label227 As System.Windows.Controls.Label
    Friend WithEvents GroupBox227 As System.Windows.Controls.GroupBox
    Friend WithEvents P019 As System.Windows.Controls.Canvas
    Friend WithEvents Label228 As System.Windows.Controls.Label
    Friend WithEvents GroupBox228 As System.Windows.Controls.GroupBox
    Friend WithEvents P020 As System.Windows.Controls.Canvas
    Friend WithEvents Label229 As System.Windows.Controls.Label
    Friend WithEvents GroupBox229 As System.Windows.Controls.GroupBox
    Friend WithEvents P021 As System.Windows.Controls.Canvas
    Friend WithEvents Label230 As System.Windows.Controls.Label
    Friend WithEvents GroupBox230 As System.Windows.Controls.GroupBox
    Friend WithEvents P022 As System.Windows.Controls.Canvas
    Friend WithEvents Label231 As System.Windows.Controls.Label
    Friend WithEvents GroupBox231 As System.Windows.Controls.GroupBox
    Friend WithEvents P023 As System.Windows.Controls.Canvas
    Friend WithEvents Label232 As System.Windows.Controls.Label
    Friend WithEvents GroupBox232 As System.Windows.Controls.GroupBox
    Friend WithEvents P024 As System.Windows.Controls.Canvas
    Friend WithEvents Label233 As System.Windows.Controls.Label
    Friend WithEvents GroupBox233 As System.Windows.Controls.GroupBox
    Friend WithEvents P025 As System.Windows.Controls.Canvas
    Friend WithEvents Label234 As System.Windows.Controls.Label
    Friend WithEvents GroupBox234 As System.Windows.Controls.GroupBox
    Friend WithEvents P026 As System.Windows.Controls.Canvas
    Friend WithEvents Label235 As System.Windows.Controls.Label
    Friend WithEvents GroupBox235 As System.Windows.Controls.GroupBox
    Friend WithEvents P027 As System.Windows.Controls.Canvas
    Friend WithEvents Label236 As System.Windows.Controls.Label
    Friend WithEvents GroupBox236 As System.Windows.Controls.GroupBox
    Friend WithEvents P028 As System.Windows.Controls.Canvas
    Friend WithEvents Label237 As System.Windows.Controls.Label
    Friend WithEvents GroupBox237 As System.Windows.Controls.GroupBox
    Friend WithEvents P029 As System.Windows.Controls.Canvas
    Friend WithEvents Label238 As System.Windows.Controls.Label
    Friend WithEvents GroupBox238 As System.Windows.Controls.GroupBox
    Friend WithEvents P030 As System.Windows.Controls.Canvas
    Friend WithEvents Label239 As System.Windows.Controls.Label
    Friend WithEvents GroupBox239 As System.Windows.Controls.GroupBox
    Friend WithEvents P031 As System.Windows.Controls.Canvas
    Friend WithEvents Label240 As System.Windows.Controls.Label
    Friend WithEvents GroupBox240 As System.Windows.Controls.GroupBox
    Friend WithEvents P032 As System.Windows.Controls.Canvas
    Friend WithEvents Label241 As System.Windows.Controls.Label
    Friend WithEvents GroupBox241 As System.Windows.Controls.GroupBox
    Friend WithEvents P033 As System.Windows.Controls.Canvas
    Friend WithEvents Label242 As System.Windows.Controls.Label
    Friend WithEvents GroupBox242 As System.Windows.Controls.GroupBox
    Friend WithEvents P034 As System.Windows.Controls.Canvas
    Friend WithEvents Label243 As System.Windows.Controls.Label
    Friend WithEvents GroupBox243 As System.Windows.Controls.GroupBox
    Friend WithEvents P035 As System.Windows.Controls.Canvas
    Friend WithEvents Label244 As System.Windows.Controls.Label
    Friend WithEvents GroupBox244 As System.Windows.Controls.GroupBox
    Friend WithEvents P036 As System.Windows.Controls.Canvas
    Friend WithEvents Label245 As System.Windows.Controls.Label
    Friend WithEvents Cancel5 As System.Windows.Controls.Button
    ''' <summary>
    ''' The last tab's slots are F001 to F034 inside grdCorneFMD, each wrapped in GroupBoxFMD1 to
    ''' GroupBoxFMD34.
    ''' </summary>
    Friend WithEvents TabItemCornerFMD As System.Windows.Controls.TabItem
    Friend WithEvents grdCorneFMD As System.Windows.Controls.Grid
    ''' <summary>
    ''' This tab breaks the layout of the other five. It has 34 slots instead of 36, each Canvas
    ''' sits inside its own Grid (GrdF001 and so on), and no Label is declared for any slot. Counts
    ''' or loops taken from another tab do not fit this one.
    ''' </summary>
    Friend WithEvents GroupBoxFMD1 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF001 As System.Windows.Controls.Grid
    Friend WithEvents F001 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD2 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF002 As System.Windows.Controls.Grid
    Friend WithEvents F002 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD3 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF003 As System.Windows.Controls.Grid
    Friend WithEvents F003 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD4 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF004 As System.Windows.Controls.Grid
    Friend WithEvents F004 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD5 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF005 As System.Windows.Controls.Grid
    Friend WithEvents F005 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD6 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF006 As System.Windows.Controls.Grid
    Friend WithEvents F006 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD7 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF007 As System.Windows.Controls.Grid
    Friend WithEvents F007 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD8 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF008 As System.Windows.Controls.Grid
    Friend WithEvents F008 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD9 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF009 As System.Windows.Controls.Grid
    Friend WithEvents F009 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD10 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF010 As System.Windows.Controls.Grid
    Friend WithEvents F010 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD11 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF011 As System.Windows.Controls.Grid
    Friend WithEvents F011 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD12 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF012 As System.Windows.Controls.Grid
    Friend WithEvents F012 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD13 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF013 As System.Windows.Controls.Grid
    Friend WithEvents F013 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD14 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF014 As System.Windows.Controls.Grid
    Friend WithEvents F014 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD15 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF015 As System.Windows.Controls.Grid
    Friend WithEvents F015 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD16 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF016 As System.Windows.Controls.Grid
    Friend WithEvents F016 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD17 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF017 As System.Windows.Controls.Grid
    Friend WithEvents F017 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD18 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF018 As System.Windows.Controls.Grid
    Friend WithEvents F018 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD19 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF019 As System.Windows.Controls.Grid
    Friend WithEvents F019 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD20 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF020 As System.Windows.Controls.Grid
    Friend WithEvents F020 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD21 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF021 As System.Windows.Controls.Grid
    Friend WithEvents F021 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD22 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF022 As System.Windows.Controls.Grid
    Friend WithEvents F022 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD23 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF023 As System.Windows.Controls.Grid
    Friend WithEvents F023 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD24 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF024 As System.Windows.Controls.Grid
    Friend WithEvents F024 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD25 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF025 As System.Windows.Controls.Grid
    Friend WithEvents F025 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD26 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF026 As System.Windows.Controls.Grid
    Friend WithEvents F026 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD27 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF027 As System.Windows.Controls.Grid
    Friend WithEvents F027 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD28 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF028 As System.Windows.Controls.Grid
    Friend WithEvents F028 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD29 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF029 As System.Windows.Controls.Grid
    Friend WithEvents F029 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD30 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF030 As System.Windows.Controls.Grid
    Friend WithEvents F030 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD31 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF031 As System.Windows.Controls.Grid
    Friend WithEvents F031 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD32 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF032 As System.Windows.Controls.Grid
    Friend WithEvents F032 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD33 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF033 As System.Windows.Controls.Grid
    Friend WithEvents F033 As System.Windows.Controls.Canvas
    Friend WithEvents GroupBoxFMD34 As System.Windows.Controls.GroupBox
    Friend WithEvents GrdF034 As System.Windows.Controls.Grid
    Friend WithEvents F034 As System.Windows.Controls.Canvas
    Friend WithEvents CancelF000 As System.Windows.Controls.Button
    ''' <summary>
    ''' cmdPgDown and cmdPgUp are declared only on this tab. The other five tabs declare no paging
    ''' controls.
    ''' </summary>
    Friend WithEvents cmdPgDown As System.Windows.Controls.Button
    Friend WithEvents cmdPgUp As System.Windows.Controls.Button


End Class
