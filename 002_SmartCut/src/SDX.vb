Imports System.Runtime.InteropServices

''' <summary>
''' Definitions for SDX SDK
''' </summary>
Module SDX
''' <summary>
''' Define for SDX interface
''' </summary>
Public Const HID_MODE As Short = -1 'Default mode


''' <summary>
''' Function return code
''' </summary>
Public Const SDXERR_SUCCESS As Short = 0 ' Successful return

  Public Const SDXERR_NO_SUCH_DEVICE As Integer = &HA0100001
  '  
  '   /* Process error */
  '  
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
  ' // RSA encryption error
  Public Const SDXERR_FAILED_WRITE_KEY As Integer = &HA010000D
  Public Const SDXERR_FAILED_DECRYPTION As Integer = &HA010000E
  ' // RSA decrypion error
  '  
  '   /* Handle Error */
  '  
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
  ' // SetupDiGetClassDevs
  Public Const SDXERR_GET_SERIAL As Integer = &HA0100019
  Public Const SDXERR_GET_PRODUCT_STRING As Integer = &HA010001A
  Public Const SDXERR_TOO_LONG_DEVICE_DETAIL As Integer = &HA010001B
  '  
  '   /* Hardware access error */
  '  
  Public Const SDXERR_UNKNOWN_DEVICE As Integer = &HA0100020
  Public Const SDXERR_VERIFY As Integer = &HA0100021
  '  
  '   /* Unknown error */
  '  
  Public Const SDXERR_UNKNOWN_ERROR As Integer = &HA010FFFF
  ''' <summary>
  ''' Searches SafeDiskX devices in Hid mode or Vendor mode
  ''' </summary>
  ''' <returns>Number of devices, -1 sdx_find failed</returns>
Declare Function SDX_Find Lib "SDX.dll" () As Integer

''' <summary>
''' Open a SafeDiskX in Hid or Vendor mode
''' </summary>
''' <param name="mode">Open mode (VenDor or Hid)</param>
''' <param name="uid">Uid that you want to open, if uid= NULL, it will
''' open the default uid.</param>
''' <param name="hid">SafeDiskX handle that is being opened</param>
''' <returns>SDXERR_SUCCESS, function successful, otherwise fail</returns>
Declare Function SDX_Open Lib "SDX.dll" ( _
    ByVal mode As Integer, _
    ByVal uid As Integer, _
    ByRef hid As Integer) As Integer

''' <summary>
''' Close SafeDiskX that has been opened be SDX_Open
''' </summary>
''' <param name="handle">Handle of SafeDiskX</param>
Declare Sub SDX_Close Lib "SDX.dll" ( _
    ByVal handle As Integer)

''' <summary>
''' Read a block (512 bytes) data in the SafeDiskX
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <param name="block_index">Block number to read (from 0 to 7)</param>
''' <param name="buffer512">Buffer that receives data</param>
''' <returns>SDXERR_SUCCESS, function successful, else fail.</returns>
Declare Function SDX_Read Lib "SDX.dll" ( _
   ByVal handle As Integer, _
   ByVal block_index As Short, _
   ByRef buffer512 As String) As Integer

''' <summary>
''' Write a block (512 bytes) data in the SafeDiskX
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <param name="block_index">Block number to write (from 0 to 7)</param>
''' <param name="buffer512">Buffer that contains writing data</param>
''' <returns>SDXERR_SUCCESS, function successful, else fail.</returns>
Declare Function SDX_Write Lib "SDX.dll" ( _
   ByVal handle As Integer, _
   ByVal block_index As Short, _
   ByRef buffer512 As String) As Integer

''' <summary>
''' Transform data
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <param name="dataLen">Length of data (must be less than 256 bytes)</param>
''' <param name="data">Buffer that contains data, receives transformed data</param>
''' <returns>SDXERR_SUCCESS, function successful, else fail.</returns>
Declare Function SDX_Transform Lib "SDX.dll" ( _
   ByVal handle As Integer, _
   ByVal dataLen As Integer, _
   ByRef data As String) As Integer

''' <summary>
''' Get version of hardware
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <returns>Returns </returns>
Declare Function SDX_GetVersion Lib "SDX.dll" ( _
 ByVal handle As Object) As Integer

''' <summary>
''' Encrypt data by RSA algorithm
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <param name="startIndex">Start block (8 blocks, from 0 to 7) to store key</param>
''' <param name="bufferData">Buffer that contains data to be encrypted</param>
''' <param name="dataLen">Length of data buffer, the data length is less than 16 bytes.
''' If data length is valid (must be less than or equal 16), dataLen returns the length
''' of enrypted data otherwise returns the length of data buffer before function was called.</param>
''' <param name="key512">Buffer of the key</param>
''' <returns>SDXERR_SUCCESS, function successful, else fail</returns>
Declare Function SDX_RSAEncrypt Lib "SDX.dll" ( _
   ByVal handle As Integer, _
   ByVal startIndex As Integer, _
   ByRef bufferData As String, _
   ByRef dataLen As Integer, _
   ByRef key512 As String) As Integer

''' <summary>
''' Decrypt data by RSA algorithm
''' </summary>
''' <param name="handle">Handle of SafeDiskX component</param>
''' <param name="startIndex">Start block (8 blocks, from 0 to 7) to store key</param>
''' <param name="bufferData">Buffer contains encrypted data. After calling the function</param>
''' bufferData contains decrypted data
''' <param name="dataLen">IN/OUT parameter. Length of data buffer to be decrypted(must be 
''' less than 16 bytes).</param>
''' <param name="key512">Buffer of the key</param>
''' <returns>SDXERR_SUCCESS, function successful, else fail</returns>
Declare Function SDX_RSADecrypt Lib "SDX.dll" ( _
   ByVal handle As Integer, _
   ByVal startIndex As Integer, _
   ByRef bufferData As String, _
   ByRef dataLen As Integer, _
   ByRef key512 As String) As Integer

End Module
