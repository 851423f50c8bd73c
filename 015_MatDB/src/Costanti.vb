''' <summary>
''' Values shared by the windows of MatDB: the material code the program was started with, and
''' whether the data changed so that a mirror copy is needed at close.
''' </summary>
Module Costanti
    ''' <summary>
    ''' First command-line argument (a material code), stored by Application_Startup; "" when none.
    ''' </summary>
    Public ARGS As String = ""
    ''' <summary>
    ''' Set by insert, copy, delete and save of a material; frmMatDB_Closing then writes _parmodified.dat.
    ''' </summary>
    Public MirrorNeeded As Boolean = False
End Module

''' <summary>
''' Help pages of MatDB, as ids of lang\&lt;language&gt;\HelpMatDB.csv read by OpenHelp.
''' </summary>
Public Enum HelpTypes
    Helpmatdb = 1
End Enum
