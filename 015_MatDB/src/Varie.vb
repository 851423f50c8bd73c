Imports VStudioClass

''' <summary>
''' Globals of MatDB: settings, favourites view, the MatDB corrections being edited and the one
''' copied for pasting.
''' </summary>
Module Varie
    ''' <summary>
    ''' settings\settings.xml under pathSettings, read at start.
    ''' </summary>
    Public VSettings As Setting
    ''' <summary>
    ''' True shows only the favourite materials (kept in _matdbview.ini).
    ''' </summary>
    Public ViewPreferites As Boolean = False
    ''' <summary>
    ''' Every record of MatDBCorrections.xml, loaded by frmEditMat.
    ''' </summary>
    Public lstMatDBCorrections As List(Of MatDBCorrections)
    ''' <summary>
    ''' Correction copied by cmdCopyMDBC, pasted by cmdPasteMDBC; Nothing until something is copied.
    ''' </summary>
    Public CopiedMDBC As MatDBCorrections

    ''' <summary>
    ''' Converts a value in the unit of settings.xml to millimetres. Any unit other than inch, mm
    ''' or cm gives 0.
    ''' </summary>
    Public Function Millimetri(ByVal Value As Double) As Double

        Dim currentSetting As Setting = New Setting(pathSettings & "\settings\settings.xml")
        Dim outValue As Double

        Select Case currentSetting.UM
            Case "inch"
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
            Case "mm"
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
            Case "cm", "Cm"
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
        End Select

        Return outValue

    End Function
End Module
