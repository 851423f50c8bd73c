' Connects the program to the CNC and holds state shared across modules. Native functions from
' comcnc.dll open and close the link, send commands and set a timeout. CallTxCnc sends each
' command either through those functions or through dorvoNix.beldenoISOClass, depending on
' ControlloBy. The remaining public fields keep the last reply buffer, the settings path, tool
' lists and per-axis step ratios.
Imports System
Imports System.Runtime.InteropServices
Imports VStudioClass

Module VariabiliGlobali

    <DllImport("comcnc.dll")>
    Public Function OpenCnc(ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal debug1 As Integer) As Integer

    End Function

    <DllImport("comcnc.dll")>
    Public Function CloseCnc() As Integer

    End Function

    <DllImport("comcnc.dll")>
    Public Function TxCnc(ByVal Comando As String, ByVal Risposta As System.Text.StringBuilder) As Integer

    End Function

    ''' <summary>
    ''' Sends a command through the Beldeno misafen when ControlloBy selects it, otherwise through
    ''' comcnc.dll. The reply is written into Risposta.
    ''' </summary>
    Function CallTxCnc(ByVal Comando As String, ByRef Risposta As System.Text.StringBuilder) As Long
        ' ControlloBy chooses the transport on every call, so changing it redirects all later
        ' commands.
        If ControlloBy = EnumClass.PLCBYCODE.PLCBYMW Then
            Return dorvoNix.beldenoISOClass.inTxCnc(Comando, Risposta)

        Else

            ' The native call writes its reply into the caller's StringBuilder.
            Return TxCnc(Comando, Risposta)

        End If

    End Function

    <DllImport("comcnc.dll")>
    Public Function TimeoutCnc(ByVal n As Integer) As Integer

    End Function

    Public PlcRetVal As Long
    ''' <summary>
    ''' This buffer starts with a capacity of 200 characters and is shared by every caller that
    ''' passes it.
    ''' </summary>
    Public PlcResponse As New System.Text.StringBuilder(200)
    Public PathSettings As String

    Public lstToolCorrections As List(Of VStudioClass.ToolCorrections)
    Public lstToolAccessories As List(Of VStudioClass.ToolAccessories)

    ''' <summary>
    ''' All five axis ratios start at -1.0.
    ''' </summary>
    Public StepRatioX As Double = -1.0#
    Public StepRatioY As Double = -1.0#
    Public StepRatioC As Double = -1.0#
    Public StepRatioU As Double = -1.0#
    Public StepRatioV As Double = -1.0#


    Public Controllo As EnumClass.PLC
    Public ControlloBy As EnumClass.PLCBYCODE

    Public RisultatoConnessione As Integer
    Public MatricolaBackup As String

End Module
