Imports System.Windows.Threading
Imports System.Data.OleDb
Imports Microsoft.Office.Interop
Imports VectorialBoardsEditor
Imports VectorialBoardsEditor.BoardsModel
Imports VectorialBoardsEditor.Tools
Imports System.Windows.Controls.Primitives
Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
