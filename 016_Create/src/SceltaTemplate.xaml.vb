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
    ''' <summary>
    ''' The six tab grids are grdSimple, grdCorner, grdComposite, grdSPecial, grdWizard and
    ''' grdCorneFMD. Each slot's controls are declared as a GroupBox, then a Canvas, then a Label
    ''' where one exists.
    ''' </summary>
    ''' <summary>
    ''' The label numbers do not follow the canvas numbers. S001 is declared with Label10, S002 with
    ''' Label1, and from S003 on the label number runs one or two ahead. Match a label to its slot
    ''' by declaration order, not by its digits.
    ''' </summary>
    ''' <summary>
    ''' Each tab declares its own cancel button, and the numbers do not follow tab order. Cancel3 is
    ''' on the simple tab, Cancel2 on the corner tab, Cancel1 on the composite tab, Cancel4 on the
    ''' special tab, Cancel5 on the wizard tab and CancelF000 on the last tab.
    ''' </summary>
    ''' <summary>
    ''' The export and PNG controls are declared only in the simple tab's run. The other tabs
    ''' declare no export or PNG buttons of their own.
    ''' </summary>
    ''' <summary>
    ''' The corner tab is TabItemCorne, and its slots are C001 to C036 inside grdCorner.
    ''' </summary>
    ''' <summary>
    ''' From here through the special tab the labels are named Labe40 to Labe145. A search or
    ''' pattern on "Label" does not match them, although Label38 and Label39 just above do.
    ''' </summary>
    ''' <summary>
    ''' This canvas is named C0298, outside the C001 to C036 pattern of its neighbours. A name built
    ''' as "C" plus a three-digit slot number gives C029 for the 29th corner slot, and no field has
    ''' that name.
    ''' </summary>
    ''' <summary>
    ''' The composite tab's slots are M001 to M036 inside grdComposite, labelled Labe74 to Labe109.
    ''' </summary>
    ''' <summary>
    ''' The image for wizard slot P013 is Image113, not Image13. Image13 is a different field,
    ''' declared with cmdPng on the simple tab, so a rename or search by slot number lands on the
    ''' wrong control.
    ''' </summary>
    ''' <summary>
    ''' From P016 to P036 the wizard slots declare only a GroupBox, a Canvas and a Label, with no
    ''' Image. Only P001 to P015 carry an Image field.
    ''' </summary>
    ''' <summary>
    ''' The last tab's slots are F001 to F034 inside grdCorneFMD, each wrapped in GroupBoxFMD1 to
    ''' GroupBoxFMD34.
    ''' </summary>
    ''' <summary>
    ''' This tab breaks the layout of the other five. It has 34 slots instead of 36, each Canvas
    ''' sits inside its own Grid (GrdF001 and so on), and no Label is declared for any slot. Counts
    ''' or loops taken from another tab do not fit this one.
    ''' </summary>
    ''' <summary>
    ''' cmdPgDown and cmdPgUp are declared only on this tab. The other five tabs declare no paging
    ''' controls.
    ''' </summary>


End Class
