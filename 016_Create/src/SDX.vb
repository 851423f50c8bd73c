' Copy of 004_EasyBox/src/SDX.vb (011's SDX.vb): the SDX USB key's driver calls; SDX_Find reports no key where the driver is missing.
Module SDX
    Public Const HID_MODE As Short = -1 'Each USB HID port

    ''' <summary>
    ''' Success is 0 while every error code below is negative, so a negative result marks a failure;
    ''' the codes are Integer, though this one and HID_MODE are Short.
    ''' </summary>
    Public Const SDXERR_SUCCESS As Short = 0
    'Error Codes for Communications with SDX Devices
    Public Const SDXERR_NO_SUCH_DEVICE As Integer = -1609564159
    Public Const SDXERR_NOT_OPENED_DEVICE As Integer = -1609564158
    Public Const SDXERR_WRONG_UID As Integer = -1609564157
    Public Const SDXERR_WRONG_INDEX As Integer = -1609564156
    Public Const SDXERR_TOO_LONG_SEED As Integer = -1609564155
    Public Const SDXERR_WRITE_PROTECT As Integer = -1609564154
    Public Const SDXERR_WRONG_START_INDEX As Integer = -1609564153
    Public Const SDXERR_INVALID_LEN As Integer = -1609564152
    Public Const SDXERR_TOO_LONG_ENCRYPTION_DATA As Integer = -1609564151
    Public Const SDXERR_GENERATE_KEY As Integer = -1609564150
    Public Const SDXERR_INVALID_KEY As Integer = -1609564149
    Public Const SDXERR_FAILED_ENCRYPTION As Integer = -1609564148
    Public Const SDXERR_FAILED_WRITE_KEY As Integer = -1609564147
    Public Const SDXERR_FAILED_DECRYPTION As Integer = -1609564146
    Public Const SDXERR_OPEN_DEVICE As Integer = -1609564145
    Public Const SDXERR_READ_REPORT As Integer = -1609564144
    Public Const SDXERR_WRITE_REPORT As Integer = -1609564143
    Public Const SDXERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL As Integer = -1609564142
    Public Const SDXERR_GET_ATTRIBUTES As Integer = -1609564141
    Public Const SDXERR_GET_PREPARSED_DATA As Integer = -1609564140
    Public Const SDXERR_GETCAPS As Integer = -1609564139
    Public Const SDXERR_FREE_PREPARSED_DATA As Integer = -1609564138
    Public Const SDXERR_FLUSH_QUEUE As Integer = -1609564137
    Public Const SDXERR_SETUP_DI_CLASS_DEVS As Integer = -1609564136
    Public Const SDXERR_GET_SERIAL As Integer = -1609564135
    Public Const SDXERR_GET_PRODUCT_STRING As Integer = -1609564134
    Public Const SDXERR_TOO_LONG_DEVICE_DETAIL As Integer = -1609564133
    ''' <summary>
    ''' The codes run one apart from SDXERR_NO_SUCH_DEVICE to SDXERR_TOO_LONG_DEVICE_DETAIL and then
    ''' jump here, so compare results with these names rather than by offset from the first code.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_DEVICE As Integer = -1609564128
    Public Const SDXERR_VERIFY As Integer = -1609564127
    Public Const SDXERR_UNKNOWN_ERROR As Integer = -1609498625

	''' <summary>
	''' Kept private so callers go through SDX_Find; a Declare is bound at its first call, so a
	''' missing SDX.dll surfaces there as DllNotFoundException rather than when the module loads.
	''' </summary>
	Private Declare Function SDX_FindDll Lib "SDX.dll" Alias "SDX_Find" () As Integer
	''' <summary>
	''' Number of SDX keys attached. Where the key's driver (SDX.dll) is not installed no key can be
	''' attached, so the search finds none (0) and the caller reports that no key was found.
	''' </summary>
	Public Function SDX_Find() As Integer
		Try
			' Only DllNotFoundException is turned into 0; any other failure of the call, such as
			' the library lacking the entry point, still reaches the caller.
			Return SDX_FindDll()
		Catch ex As DllNotFoundException
			Return 0
		End Try
	End Function
	''' <summary>
	''' The handle written to hid is what SDX_Close, SDX_Read, SDX_Write, SDX_Transform and the RSA
	''' calls take as their first argument; these calls have no DllNotFoundException guard, so
	''' without SDX.dll they throw.
	''' </summary>
	Public Declare Function SDX_Open Lib "SDX.dll" (mode As Integer, uid As Integer, ByRef hid As Integer) As Integer
	Public Declare Sub SDX_Close Lib "SDX.dll" (handle As Integer)
	Public Declare Function SDX_Read Lib "SDX.dll" (handle As Integer, block_index As Short, buffer512 As String) As Integer
	Public Declare Function SDX_Write Lib "SDX.dll" (handle As Integer, block_index As Short, buffer512 As String) As Integer
	Public Declare Function SDX_Transform Lib "SDX.dll" (handle As Integer, dataLen As Integer, data As String) As Integer
	Public Declare Function SDX_GetVersion Lib "SDX.dll" (handle As Object) As Integer
	''' <summary>
	''' dataLen is ByRef, so the driver can hand back a length that differs from the one passed in.
	''' </summary>
	Public Declare Function SDX_RSAEncrypt Lib "SDX.dll" (handle As Integer, startIndex As Integer, bufferData As String, ByRef dataLen As Integer, key512 As String) As Integer
	Public Declare Function SDX_RSADecrypt Lib "SDX.dll" (handle As Integer, startIndex As Integer, bufferData As String, ByRef dataLen As Integer, key512 As String) As Integer

End Module
