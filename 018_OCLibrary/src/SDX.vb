Module SDX

    ''' <summary>
    ''' Int16 value that widens to the Integer mode parameter of SDX_Open.
    ''' </summary>
    Public Const HID_MODE As Int16 = -1

    ''' <summary>
    ''' Only the success code is typed Int16. It widens to 0 when compared with the Integer results
    ''' of the functions below.
    ''' </summary>
    Public Const SDXERR_SUCCESS As Int16 = 0                                ' 성공
    ''' <summary>
    ''' These hex literals have no type suffix, so each one is an Integer with the high bit set,
    ''' which makes it negative. Compare them directly with the Integer return values rather than
    ''' converting through Long.
    ''' </summary>
    Public Const SDXERR_NO_SUCH_DEVICE = &HA0100001                         ' 해당 디바이스 없음 
    Public Const SDXERR_NOT_OPENED_DEVICE = &HA0100002                      ' 디바이스가 Open되지 않음
    Public Const SDXERR_WRONG_UID = &HA0100003                              ' UID 틀림
    Public Const SDXERR_WRONG_INDEX = &HA0100004                            ' Block Index 틀림
    Public Const SDXERR_TOO_LONG_SEED = &HA0100005                          ' SEED 길이 초과
    Public Const SDXERR_WRITE_PROTECT = &HA0100006                          ' Write Protect 구역
    Public Const SDXERR_WRONG_START_INDEX = &HA0100007                      ' start_index 범위초과
    Public Const SDXERR_INVALID_LEN = &HA0100008                            ' 데이터 길이 범위초과
    Public Const SDXERR_TOO_LONG_ENCRYPTION_DATA = &HA0100009               ' encrypt 데이터 길이 초과
    Public Const SDXERR_GENERATE_KEY = &HA010000A                           ' 키생성 실패
    Public Const SDXERR_INVALID_KEY = &HA010000B                            ' 유효하지 않은 키
    Public Const SDXERR_FAILED_ENCRYPTION = &HA010000C                      ' 암호화 실패
    Public Const SDXERR_FAILED_WRITE_KEY = &HA010000D                       ' 키 쓰기 실패
    Public Const SDXERR_FAILED_DECRYPTION = &HA010000E                      ' 복호화 실패
    Public Const SDXERR_OPEN_DEVICE = &HA010000F                            ' 디바이스 Open 실패
    Public Const SDXERR_READ_REPORT = &HA0100010                            ' READ 실패
    Public Const SDXERR_WRITE_REPORT = &HA0100011                           ' WRITE 실패
    Public Const SDXERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL = &HA0100012   ' 디바이스를 찾을수 없음
    Public Const SDXERR_GET_ATTRIBUTES = &HA0100013                         ' 디바이스와의 통신 실패
    Public Const SDXERR_GET_PREPARSED_DATA = &HA0100014                     ' 디바이스와의 통신 실패
    Public Const SDXERR_GETCAPS = &HA0100015                                ' 디바이스로부터 잘못된 정보(output 길이)
    Public Const SDXERR_FREE_PREPARSED_DATA = &HA0100016                    ' PreparsedData 메모리 해제 실패
    Public Const SDXERR_FLUSH_QUEUE = &HA0100017                            ' PnP 디바이스 제거 실패
    Public Const SDXERR_SETUP_DI_CLASS_DEVS = &HA0100018                    ' 디바이스로부터 잘못된 정보(output 길이)
    Public Const SDXERR_GET_SERIAL = &HA0100019                             ' 디바이스로부터 잘못된 정보(output 길이)
    Public Const SDXERR_GET_PRODUCT_STRING = &HA010001A                     ' 디바이스로부터 잘못된 정보(output 길이)
    Public Const SDXERR_TOO_LONG_DEVICE_DETAIL = &HA010001B                 ' 디바이스로부터 잘못된 정보(output 길이)

    ''' <summary>
    ''' The codes jump from &amp;HA010001B to this value, and the values in between have no name
    ''' here.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_DEVICE = &HA0100020                         ' unknown device
    Public Const SDXERR_VERIFY = &HA0100021                                 ' Verify fail

    ''' <summary>
    ''' Catch-all code at the top of the same range.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_ERROR = &HA010FFFF                          ' Unknown Error
    '##############################################################################################
    ' DLL import
    '##############################################################################################
    Public Declare Function SDX_Find Lib "SDX.dll" Alias "SDX_Find" () As Integer

    ''' <summary>
    ''' The device handle comes back through the ByRef hid, separate from the Integer result. Later
    ''' calls take that handle.
    ''' </summary>
    Public Declare Function SDX_Open Lib "SDX.dll" Alias "SDX_Open" (ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer

    Public Declare Sub SDX_Close Lib "SDX.dll" Alias "SDX_Close" (ByVal handle As Integer)

    ''' <summary>
    ''' Declare statements marshal String arguments as ANSI by default, so the native side receives
    ''' single-byte characters.
    ''' </summary>
    Public Declare Function SDX_Read Lib "SDX.dll" Alias "SDX_Read" (ByVal handle As Integer, ByVal block_index As Int16, ByVal buffer512 As String) As Integer

    Public Declare Function SDX_Write Lib "SDX.dll" Alias "SDX_Write" (ByVal handle As Integer, ByVal block_index As Int16, ByVal buffer512 As String) As Integer

    Public Declare Function SDX_Transform Lib "SDX.dll" Alias "SDX_Transform" (ByVal handle As Integer, ByVal dataLen As Integer, ByVal data As String) As Integer

    Public Declare Function SDX_GetVersion Lib "SDX.dll" Alias "SDX_GetVersion" (ByVal handle As Object) As Integer

    ''' <summary>
    ''' dataLen is ByRef, so the native call can change the caller's variable. Read it again after
    ''' the call instead of reusing the value passed in.
    ''' </summary>
    Public Declare Function SDX_RSAEncrypt Lib "SDX.dll" Alias "SDX_RSAEncrypt" (ByVal handle As Integer, ByVal startIndex As Integer, ByVal bufferData As String, ByRef dataLen As Integer, ByVal key512 As String) As Integer

    Public Declare Function SDX_RSADecrypt Lib "SDX.dll" Alias "SDX_RSADecrypt" (ByVal handle As Integer, ByVal startIndex As Integer, ByVal bufferData As String, ByRef dataLen As Integer, ByVal key512 As String) As Integer


End Module
