Imports System.Data.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.Drawing.Color
Imports System.Data.Common
Imports System.Xml.XPath
Imports System.Windows.Controls

Imports Selnovel_Designer_Suite
Imports System.IO 'Importo libreria per lettura file testuale
Imports System.Collections.ObjectModel ' Importo libreria per elenco dinamico file 
Imports Microsoft.Win32 'import libreria gestione file
Imports System.Windows.DependencyProperty
Imports System.Windows.Media.Imaging 'libreria rica fmt 
Imports System.Printing
Imports SharpVectors.Converters   '----Api Rastering from SVG to PNG
Imports SharpVectors.Rendering.Wpf
Imports VectorDesignerDll.VectorClass.MainWindow
Imports XamlConverter
Imports System.CodeDom.Compiler

Imports Create.Classes
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Inside this class the name Selnovel_Designer_Suite resolves to this field, not to the
    ''' imported namespace of the same name, so a use of that namespace here has to be qualified.
    ''' The field's type is this same window class. As a WithEvents field, any Handles clause on it
    ''' follows whichever MainWindow instance is assigned to it.
    ''' </summary>
    Friend WithEvents Selnovel_Designer_Suite As MainWindow
    ''' <summary>
    ''' Every field in this class is Friend WithEvents, so any code in the assembly can reach it.
    ''' Assigning a new control to a field detaches the Handles-clause handlers from the old control
    ''' and attaches them to the new one. Assigning Nothing leaves them attached to nothing.
    ''' Renaming a field means renaming every Handles clause and reference that uses it.
    ''' </summary>
    ''' <summary>
    ''' The fields from here to cmdPrecisionSelection are ToggleButtons, not Buttons. Their state is
    ''' read from IsChecked, which is a Nullable(Of Boolean).
    ''' </summary>
    ''' <summary>
    ''' This field name contains the accented letter à. The file must be saved in an encoding that
    ''' keeps it, or the name stops matching its references.
    ''' </summary>
    ''' <summary>
    ''' Numeric entries across this window share the type MyTextBox.UserControl1. How they parse,
    ''' limit or step values is defined by that type, not here.
    ''' </summary>
    ''' <summary>
    ''' Each of the nine layers has one updL, chkL, imgL, cmdL, cboL and txtL field with the same
    ''' digit. The declaration order used for these sets (1, then 9 down to 2) has no effect. When a
    ''' layer is added or removed, keep all six sets matched.
    ''' </summary>
    ''' <summary>
    ''' UpdP1 to UpdP9 pair by digit with lblP1 to lblP9, cmdP1 to cmdP9 and imgH1 to imgH9. The
    ''' tenth row uses updP10, lblP10, cmdP10 and imgH10, declared further down.
    ''' </summary>
    ''' <summary>
    ''' updP10 starts lower-case, unlike UpdP1 to UpdP9. Visual Basic names ignore case, so code may
    ''' refer to it either way. Because of that, a second field named UpdP10 would clash with this
    ''' one. The tenth parameter row is declared apart from the first nine, and its label, button
    ''' and image follow here.
    ''' </summary>
    ''' <summary>
    ''' The four corners match by digit across ImgC, cmdC, txtC and cmdDelC.
    ''' </summary>
    ''' <summary>
    ''' The three spacing modes are held as fields, so a selection can be compared with the item
    ''' itself. That comparison keeps working if the items are reordered inside cboSpacingMode.
    ''' </summary>
    ''' <summary>
    ''' Each of the ten favourite slots has a canvas canP with its own ContextMenu mnuCanP holding
    ''' exactly two items, item1 and item2. Adding a slot needs all four fields with the new digit.
    ''' </summary>

End Class
