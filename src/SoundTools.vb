''' <summary>
''' Declares platform-invoke entry points into the native stools.dll, together with two play-mode
''' constants and a StatusCode enum listing integer result codes. Every function returns a raw
''' Integer. Callers convert or compare it against StatusCode themselves. The meaning of each
''' p-numbered parameter is fixed by the native library, not by these declarations.
''' </summary>
Module SoundTools
    ''' <summary>
    ''' These are plain Integer constants; nothing in the declarations ties them to a particular
    ''' parameter.
    ''' </summary>
    Public Const PlayModeOnce As Integer = 1
    Public Const PlayModeLoop As Integer = 2

    Public Declare Function STInit Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STEnd Lib "stools.dll" () As Integer
    ''' <summary>
    ''' A Declare without Ansi, Unicode or Auto marshals a ByVal String as an ANSI string. File
    ''' names with characters outside the system code page may therefore not reach the native side
    ''' intact.
    ''' </summary>
    Public Declare Function STReadFile Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As String, ByVal p2 As Integer) As Integer
    ''' <summary>
    ''' ByRef Byte passes the native code the address of the byte variable supplied, rather than a
    ''' copy of its value.
    ''' </summary>
    Public Declare Function STReadBytes Lib "stools.dll" (ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer) As Integer
    Public Declare Function STPlay Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STPlayEx Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
    Public Declare Function STLoop Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STStop Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STPitch Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STSetPitch Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STGetPitch Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STPan Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STSetPan Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STVolume Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STSetVolume Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STGetPosition Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STSetPosition Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer) As Integer
    Public Declare Function STGetBufferSize Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STNumPlaying Lib "stools.dll" (ByVal p0 As Integer) As Integer
    Public Declare Function STCreateBuffer Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) As Integer
    Public Declare Function STDeleteBuffer Lib "stools.dll" (ByVal p0 As Integer) As Integer
    ''' <summary>
    ''' The two ByRef Integer parameters are written by the native call. If an expression is passed
    ''' instead of a variable, VB uses a temporary, and those results are lost.
    ''' </summary>
    Public Declare Function STGetPosition2 Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As Integer, ByRef p2 As Integer, ByRef p3 As Integer) As Integer
    Public Declare Function STReadMP3File Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As String, ByVal p2 As Integer) As Integer
    Public Declare Function STReadMP3Bytes Lib "stools.dll" (ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
    Public Declare Function STReadOggFile Lib "stools.dll" (ByVal p0 As Integer, ByVal p1 As String, ByVal p2 As Integer) As Integer
    Public Declare Function STReadOggBytes Lib "stools.dll" (ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer, ByVal p3 As Integer) As Integer

    ''' <summary>
    ''' Zero is the only non-negative member. Because the declared functions return Integer, compare
    ''' a result with CInt(StatusCode.Ok) or convert it to StatusCode first.
    ''' </summary>
    Public Enum StatusCode As Integer
        Ok = 0
        NotInitialized = -1
        InvalidHandle = -2
        BufferFull = -3
        FileNotFound = -4
        ReadFailed = -5
        InvalidParameter = -6
        Unsupported = -7
        Busy = -8
        Timeout = -9
        ''' <summary>
        ''' The values jump from -9 to -256 and then to -512. Converting an unlisted Integer to
        ''' StatusCode does not throw; it simply gives a value that no member names.
        ''' </summary>
        UnknownError = -256
        DeviceError = -257
        OutOfMemory = -512
        NotReady = -513
    End Enum
End Module
