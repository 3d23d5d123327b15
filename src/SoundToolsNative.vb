' Declares managed entry points for exports of the native stools.dll, plus a set of named status
' codes, and has no logic of its own. Each function is a DllImport stub whose empty body never
' runs. Calls go straight to the export named in EntryPoint, strings are marshalled as ANSI, and
' the native last-error value is kept so Marshal.GetLastWin32Error can read it right after a call.
' Nearly every argument and result is a 32-bit Integer; the exceptions are the string and byte
' arguments of the read functions.
Imports System.Runtime.InteropServices

Friend Module SoundToolsNative

    ''' <summary>
    ''' Plain integer constants with no link to the enum below; no declaration in this module refers
    ''' to them, so their meaning rests entirely on the callers that pass them.
    ''' </summary>
    Public Const PlayModeOne As Integer = 1
    Public Const PlayModeTwo As Integer = 2

    ''' <summary>
    ''' Status values as signed integers: zero for success and negative numbers in three runs: -1 to
    ''' -9, then -256 and -257, then -512 and -513. Converting an integer with CType keeps any
    ''' number that matches no member, and ToString then shows the bare number instead of a name. A
    ''' new code placed after a run needs an explicit value.
    ''' </summary>
    Public Enum SoundErrorCode As Integer
        Success = 0
        ErrorGeneral = -1
        ErrorInvalidArgument = -2
        ErrorNotInitialized = -3
        ErrorBufferFull = -4
        ErrorFileNotFound = -5
        ErrorUnsupportedFormat = -6
        ErrorDeviceBusy = -7
        ErrorOutOfMemory = -8
        ErrorUnknown = -9
        ErrorInvalidPosition = -256
        ErrorInvalidPitch = -257
        ErrorChannelLimit = -512
        ErrorNoDevice = -513
    End Enum

    ' 初期化します。
    <DllImport("stools.dll", _
        EntryPoint:="STInit", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STInit(ByVal p0 As Integer, _
        ByVal p1 As Integer) _
    As Integer
    End Function

    ' 終了処理をします。
    <DllImport("stools.dll", _
        EntryPoint:="STEnd", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STEnd() _
    As Integer
    End Function

    ''' <summary>
    ''' VBByRefStr passes p1 as a writable ANSI buffer and copies its contents back into the String
    ''' after the call, so the native side can change the caller's variable. A literal or property
    ''' passed here goes through a temporary, and any such change is lost.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STReadFile", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadFile(ByVal p0 As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef p1 As String, ByVal p2 As Integer) As Integer
    End Function

    ''' <summary>
    ''' ByRef p1 As Byte hands over the address of that one byte. Passing an array's first element
    ''' gives the start of the array's data, pinned only for the duration of the call, so that
    ''' address is valid only until the function returns.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STReadBytes", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadBytes(ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Failures come back only as the integer result, never as an exception, so each caller must
    ''' check it.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STPlay", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STPlay(ByVal p0 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STPlayEx", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STPlayEx(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STLoop", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STLoop(ByVal p0 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STStop", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STStop(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' STPitch and STSetPitch share one (Integer, Integer) signature, as do STPan/STSetPan and
    ''' STVolume/STSetVolume. Only the export name picks the native routine, so using one in place
    ''' of its twin still compiles.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STPitch", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STPitch(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STSetPitch", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STSetPitch(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' STGetPitch, STGetPosition, STGetBufferSize and STNumPlaying each take one integer, and the
    ''' return value is their only output.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STGetPitch", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STGetPitch(ByVal p0 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STPan", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STPan(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    '''<summary>
    '''左右の音量差を設定します。
    '''</summary>
    <DllImport("stools.dll", _
        EntryPoint:="STSetPan", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STSetPan(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STVolume", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STVolume(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    ' 全体の音量を設定します。
    <DllImport("stools.dll", _
        EntryPoint:="STSetVolume", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STSetVolume(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STGetPosition", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STGetPosition(ByVal p0 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STSetPosition", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STSetPosition(ByVal p0 As Integer, ByVal p1 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STGetBufferSize", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STGetBufferSize(ByVal p0 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STNumPlaying", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STNumPlaying(ByVal p0 As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' Seven Integer arguments in a fixed order; because all share one type, arguments passed in
    ''' the wrong order are not caught at compile time.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STCreateBuffer", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STCreateBuffer(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As Integer, ByVal p5 As Integer, ByVal p6 As Integer) _
    As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STDeleteBuffer", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STDeleteBuffer(ByVal p0 As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' p2 and p3 go by reference as pointers to 32-bit integers, so the native function can write
    ''' two values into the caller's variables besides its return value.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STGetPosition2", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STGetPosition2(ByVal p0 As Integer, ByVal p1 As Integer, ByRef p2 As Integer, ByRef p3 As Integer) _
    As Integer
    End Function

    ''' <summary>
    ''' Same string marshalling as STReadFile: pass a variable so any change written back reaches
    ''' it.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STReadMP3File", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadMP3File(ByVal p0 As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef p1 As String, ByVal p2 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Unlike STReadBytes, the MP3 and Ogg byte readers take a fourth integer after p2; the byte
    ''' argument follows the same rule that its address is valid only during the call.
    ''' </summary>
    <DllImport("stools.dll", _
        EntryPoint:="STReadMP3Bytes", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadMP3Bytes(ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STReadOggFile", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadOggFile(ByVal p0 As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef p1 As String, ByVal p2 As Integer) As Integer
    End Function

    <DllImport("stools.dll", _
        EntryPoint:="STReadOggBytes", _
        ExactSpelling:=True, _
        CharSet:=CharSet.Ansi, _
        SetLastError:=True)> _
    Public Function STReadOggBytes(ByVal p0 As Integer, ByRef p1 As Byte, ByVal p2 As Integer, ByVal p3 As Integer) As Integer
    End Function

End Module
