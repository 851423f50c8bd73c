Imports System.Windows

Module Varie
    Function CreaStringaVersioni() As String
        Dim Path As String = My.Application.Info.DirectoryPath
        Dim temp As String = ""

        temp &= FileVersionInfo.GetVersionInfo(Path & "\Create.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\SmartCut.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\EasyBox.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\ImageCut.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\Diagnostic.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\MatDB.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\WelraDor.exe").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\VStudioClass.dll").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\0 WPFLibrary.dll").FileVersion
        temp &= FileVersionInfo.GetVersionInfo(Path & "\VStudioClassFW4.dll").FileVersion

        Return temp

    End Function
End Module
