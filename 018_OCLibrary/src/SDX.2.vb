Imports System.Runtime.InteropServices
Module SDX

    Public Const HID_MODE As Short = -1

    ''' <summary>
    ''' The native calls return non-negative values on success. Besides this zero code, success
    ''' covers the handle returned by SDX_Open.
    ''' </summary>
    Public Const SDXERR_SUCCESS As Short = &H0
    ''' <summary>
    ''' These hex literals have the top bit set, so as Integers they are negative. That is why each
    ''' caller treats any result below zero as a failure.
    ''' </summary>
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
    Public Const SDXERR_UNKNOWN_DEVICE As Integer = &HA0100020
    Public Const SDXERR_VERIFY As Integer = &HA0100021

    ''' <summary>
    ''' This catch-all code sits outside the numbered sequence above and is negative like the rest.
    ''' </summary>
    Public Const SDXERR_UNKNOWN_ERROR As Integer = &HA010FFFF


    ''' <summary>
    ''' Callers treat zero as no dongle present and a negative value as an error. Every caller runs
    ''' it before SDX_Open.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Find", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_Find() As Integer
    End Function

    ''' <summary>
    ''' mode and uid go in by value, and hid is written back through ByRef. Callers pass mode 1 and
    ''' keep a non-negative return as the handle for Read, Write and Close.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Open", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_Open(ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer
    End Function

    ''' <summary>
    ''' Releases a handle obtained from SDX_Open once block reads or writes are done.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Close", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Sub SDX_Close(ByVal handle As Integer)
    End Sub

    ''' <summary>
    ''' Reads the block chosen by block_index into buffer512. VBByRefStr passes the VB string by
    ''' reference, so the native side writes into its existing characters. The caller must therefore
    ''' pre-size it, which is why callers fill it with 512 Chr(0) first.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Read", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_Read(ByVal handle As Integer, ByVal block_index As Short, _
                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buffer512 As String) As Integer
    End Function

    ''' <summary>
    ''' Writes a string to the block chosen by block_index, using the same by-reference string
    ''' marshalling; salva writes block 1 this way.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Write", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_Write(ByVal handle As Integer, ByVal block_index As Short, _
                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buffer512 As String) As Integer
    End Function

    ''' <summary>
    ''' Processes dataLen characters of data in place through the same by-reference string.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_Transform", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_Transform(ByVal handle As Integer, ByVal dataLen As Integer, _
                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef data As String) As Integer
    End Function

    <DllImport("SDX.dll", EntryPoint:="SDX_GetVersion", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_GetVersion(ByVal handle As Object) As Integer
    End Function

    ''' <summary>
    ''' Both the data buffer and a key buffer go by reference. dataLen is ByRef too, so the native
    ''' side can change it.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_RSAEncrypt", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_RSAEncrypt(ByVal handle As Integer, ByVal startIndex As Integer, _
                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef bufferData As String, ByRef dataLen As Integer, _
                             <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key512 As String) As Integer
    End Function

    ''' <summary>
    ''' Mirrors SDX_RSAEncrypt with identical marshalling.
    ''' </summary>
    <DllImport("SDX.dll", EntryPoint:="SDX_RSADecrypt", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> _
    Public Function SDX_RSADecrypt(ByVal handle As Integer, ByVal startIndex As Integer, _
                        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef bufferData As String, ByRef dataLen As Integer, _
                        <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key512 As String) As Integer
    End Function

End Module
