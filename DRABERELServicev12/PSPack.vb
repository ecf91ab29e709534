''' <summary>
''' The packet format between the licensed programs and this server, little-endian. A request is
''' Int32 op, Int32 product, Int32 process id, Int64 dT, then user name, PC name, serial number and
''' access code, each an Int32 byte count followed by UTF-8 bytes. A reply is Int32 code, then the
''' message as Int32 byte count and UTF-8 bytes.
''' </summary>
Public Class PSPack

    Public Enum FLMOP
        NONE = 0
        TEST
        PING
        ALLOC
        RELEASE
        SUBLICENSE
    End Enum

    Public Enum GARVAVIA_PRODUCT
        GARVAVIAPRODUCT_NONE = 0
    End Enum

    ''' <summary>
    ''' 1 to 21 match LicenseWrapper's SIMWRAPPER_ERR_ codes, NOHANDLE and NODIALOG its 500 and 501.
    ''' </summary>
    Public Enum PSLICENSE_ERRORCODE
        SUCCESS = 0
        NODRIVER = 1
        NOSIM
        BADSIM
        EXPIRED
        BADSERACC
        DESFAILURE
        CRCFAILURE
        SIMWRITE
        SIMREAD
        CLOCKALTER
        REGISTRYALTER
        SIMALTER
        BADREGISTRY
        REGISTRYWRITE
        BADPRODUCT
        BADDATETIME
        WRONGVERSION
        WRONGPRODUCT
        ALREADYRUNNING
        FLMSERVERNOTFOUND
        FLMNOLICENSES
        UNABLETOCREATEFLM
        FLMNOTENABLED
        LOCKEDBYOTHERUSER
        SIGNATUREERROR
        NOHANDLE = 500
        NODIALOG = 501
        COMERROR = 600
        CLASSNOTREGISTERED
        AGGREGATIONFAILED
        NOINTERFACE
        ELEVATIONDISABLED
        UNKNOWNCOMERROR
        FAILED = -1
        UNDEFINED = -2
        INTERNALERROR = -3
        CANCELLED = -4
        PIPEFAILED = -5
        CANNOTACCESSSIMDB = -6
        PRODUCTNOTFOUND = -7
        INVALIDPARAM = -8
        SHARINGVIOLATION = -9
        NOTENOUGHMEMORY = -10
        DLLNOTFOUND = -11
        ACCESSDENIED = -12
        BADEXTENSION = -13
        DDEFAILURE = -14
        PATHNOTFOUND = -15
        FILENOTFOUND = -16
    End Enum

    ''' <summary>
    ''' The head of a reply: its code and the byte count of its message.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure FLMreturn
        Public Code As Int32
        Public MessageLength As Int32
    End Structure

    ''' <summary>
    ''' Answers False when the packet is too short or a string's count runs past size.
    ''' </summary>
    Public Function UnpackFLMData(ByVal data() As Byte, ByVal size As Integer, ByRef op As FLMOP, ByRef product As GARVAVIA_PRODUCT,
                                  ByRef processId As Integer, ByRef userName As String, ByRef pcName As String,
                                  ByRef serial As String, ByRef accessCode As String, ByRef dT As Long) As Boolean
        If size < 20 OrElse size > data.Length Then Return False
        op = BitConverter.ToInt32(data, 0)
        product = BitConverter.ToInt32(data, 4)
        processId = BitConverter.ToInt32(data, 8)
        dT = BitConverter.ToInt64(data, 12)
        Dim pos As Integer = 20
        Dim texts(3) As String
        For i As Integer = 0 To 3
            If pos + 4 > size Then Return False
            Dim count As Integer = BitConverter.ToInt32(data, pos)
            pos += 4
            If count < 0 OrElse count > size - pos Then Return False
            texts(i) = Text.Encoding.UTF8.GetString(data, pos, count)
            pos += count
        Next
        userName = texts(0) : pcName = texts(1) : serial = texts(2) : accessCode = texts(3)
        Return True
    End Function

    ''' <summary>
    ''' Writes the reply at the start of buffer and returns its length in bytes.
    ''' </summary>
    Public Function PackFLMret(ByVal buffer() As Byte, ByVal code As PSLICENSE_ERRORCODE, ByVal message As String) As Integer
        Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(message)
        BitConverter.GetBytes(CInt(code)).CopyTo(buffer, 0)
        BitConverter.GetBytes(bytes.Length).CopyTo(buffer, 4)
        bytes.CopyTo(buffer, 8)
        Return 8 + bytes.Length
    End Function
End Class
