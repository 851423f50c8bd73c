#Region "Imports"


#End Region

Module SDX

#Region "SDX.dll command"

    ''' <summary>
    ''' Each Declare binds to an export of SDX.dll by name, and the library is loaded on the first
    ''' call. These declarations are the only code shown here; the module itself holds no state.
    ''' </summary>
    Public Declare Function SDX_Find Lib "SDX.dll" () As Integer
    ''' <summary>
    ''' hid is ByRef so the library can write the opened handle back into the caller's variable.
    ''' That handle is the value passed as the first argument to SDX_Close, SDX_Read, SDX_Write,
    ''' SDX_Transform and the RSA functions.
    ''' </summary>
    Public Declare Function SDX_Open Lib "SDX.dll" (ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer
    Public Declare Sub SDX_Close Lib "SDX.dll" (ByVal handle As Integer)
    ''' <summary>
    ''' block_index is declared Short, so a caller's Integer index must fit in the range -32768 to
    ''' 32767 or the conversion fails before the call is made.
    ''' </summary>
    Public Declare Function SDX_Read Lib "SDX.dll" (ByVal handle As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer
    Public Declare Function SDX_Write Lib "SDX.dll" (ByVal handle As Integer, ByVal block_index As Short, ByVal buffer512 As String) As Integer
    Public Declare Function SDX_Transform Lib "SDX.dll" (ByVal handle As Integer, ByVal dataLen As Integer, ByVal data As String) As Integer
    Public Declare Function SDX_GetVersion Lib "SDX.dll" (ByVal handle As Object) As Integer

    ''' <summary>
    ''' dataLen is passed ByRef in both RSA functions, so its value after the call may differ from
    ''' the value passed in.
    ''' </summary>
    Public Declare Function SDX_RSAEncrypt Lib "SDX.dll" (ByVal handle As Integer, ByVal startIndex As Integer, ByVal bufferData As String, ByRef dataLen As Integer, ByVal key512 As String) As Integer
    Public Declare Function SDX_RSADecrypt Lib "SDX.dll" (ByVal handle As Integer, ByVal startIndex As Integer, ByVal bufferData As String, ByRef dataLen As Integer, ByVal key512 As String) As Integer

#End Region

#Region "Const"

    ''' <summary>
    ''' The S suffix makes this a Short literal with every bit set, so its value is -1; passed to
    ''' SDX_Open's Integer mode it widens to -1, not 65535.
    ''' </summary>
    Public Const HID_MODE As Short = &HFFFFS

    ''' <summary>
    ''' Success is zero, while every failure code below is a hex literal above Integer.MaxValue that
    ''' Visual Basic stores as a negative Integer (for example &amp;HA0100001 is -1609564159). A
    ''' result can therefore be tested against zero or compared with these constants directly.
    ''' </summary>
    Public Const SDXERR_SUCCESS As Short = 0
    Public Const SDXERR_NO_SUCH_DEVICE As Integer = &HA0100001
    Public Const SDXERR_NOT_OPENED_DEVICE As Integer = &HA0100002
    Public Const SDXERR_WRONG_UID As Integer = &HA0100003
    Public Const SDXERR_WRONG_INDEX As Integer = &HA0100004
    Public Const SDXERR_TOO_LONG_SEED As Integer = &HA0100005
    Public Const SDXERR_WRITE_PROTECT As Integer = &HA0100006
    Public Const SDXERR_WRONG_START_INDEX As Integer = &HA0100007
    Public Const SDXERR_INVALID_LEN As Integer = &HA0100008
    Public Const SDXERR_TOO_LONG_ENCRYPTION_DATA As Integer = &HA0100009
    Public Const SDXERR_GENERATE_KEY As Integer = &HA010000A
    Public Const SDXERR_INVALID_KEY As Integer = &HA010000B
    Public Const SDXERR_FAILED_ENCRYPTION As Integer = &HA010000C
    Public Const SDXERR_FAILED_WRITE_KEY As Integer = &HA010000D
    Public Const SDXERR_FAILED_DECRYPTION As Integer = &HA010000E

    ''' <summary>
    ''' These codes continue the same sequence, one above the previous code.
    ''' </summary>
    Public Const SDXERR_OPEN_DEVICE As Integer = &HA010000F
    Public Const SDXERR_READ_REPORT As Integer = &HA0100010
    Public Const SDXERR_WRITE_REPORT As Integer = &HA0100011
    Public Const SDXERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL As Integer = &HA0100012
    Public Const SDXERR_GET_ATTRIBUTES As Integer = &HA0100013
    Public Const SDXERR_GET_PREPARSED_DATA As Integer = &HA0100014
    Public Const SDXERR_GETCAPS As Integer = &HA0100015
    Public Const SDXERR_FREE_PREPARSED_DATA As Integer = &HA0100016
    Public Const SDXERR_FLUSH_QUEUE As Integer = &HA0100017
    Public Const SDXERR_SETUP_DI_CLASS_DEVS As Integer = &HA0100018

    Public Const SDXERR_GET_SERIAL As Integer = &HA0100019
    Public Const SDXERR_GET_PRODUCT_STRING As Integer = &HA010001A
    Public Const SDXERR_TOO_LONG_DEVICE_DETAIL As Integer = &HA010001B
    ''' <summary>
    ''' The sequence jumps from &amp;HA010001B to &amp;HA0100020, so the values &amp;HA010001C to
    ''' &amp;HA010001F have no constant.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_DEVICE As Integer = &HA0100020
    Public Const SDXERR_VERIFY As Integer = &HA0100021

    ''' <summary>
    ''' The low word is FFFF, well apart from the numbered block, so it cannot clash with a
    ''' sequential code.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_ERROR As Integer = &HA010FFFF


#End Region

End Module
