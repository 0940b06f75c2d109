' Collects platform-invoke declarations for dwmapi, user32, gdi32 and kernel32, together with the
' structures they pass. DWMActive.SetDwmColor uses the composition check and the two colorization
' calls as a read-modify-write sequence: it reads the current parameters, changes Color1 and
' writes them back. The colorization calls are bound by ordinal and throw on failure, so that
' sequence needs no HRESULT checks of its own.
Imports System.Runtime.InteropServices

Public Class WinAPI

    ''' <summary>
    ''' Field order must match the native block exactly, because the two ordinal calls read and
    ''' write it as a whole. SetDwmColor changes only Color1, an ARGB value from Color.ToArgb, and
    ''' passes the other fields back as read.
    ''' </summary>
    Public Structure DWM_COLORIZATION_PARAMS
        Public Color1 As Integer, Color2 As Integer, Intensity As Integer, Unknown1 As Integer, Unknown2 As Integer, Unknown3 As Integer, Opaque As Integer
    End Structure

    ''' <summary>
    ''' Four sequential Int32 insets passed by reference to DwmExtendFrameIntoClientArea.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure Margins
        Public cxLeftWidth As Int32
        Public cxRightWidth As Int32
        Public cyTopHeight As Int32
        Public cyBottomHeight As Int32
    End Structure

    ''' <summary>
    ''' Passed by reference to DwmEnableBlurBehindWindow. Flags marks which of the other fields
    ''' apply.
    ''' </summary>
    Public Structure BbStruct
        Public Flags As BbFlags
        Public Enable As Boolean
        Public Region As IntPtr
        Public TransitionOnMaximized As Boolean
    End Structure

    ''' <summary>
    ''' Flags combine with Or; for example, 1 Or 2 = 3 means enable plus blur region.
    ''' </summary>
    <FlagsAttribute()> _
    Public Enum BbFlags As Byte
        DwmBbEnable = 1
        DwmBbBlurregion = 2
        DwmBbTransitiononmaximized = 4
    End Enum

    ''' <summary>
    ''' Bound by export ordinal 127 instead of a name. With PreserveSig False, a failing HRESULT is
    ''' thrown as an exception rather than returned.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="#127", PreserveSig:=False)> _
    Public Shared Sub DwmGetColorizationParameters(ByRef parameters As DWM_COLORIZATION_PARAMS)
    End Sub

    ''' <summary>
    ''' With PreserveSig False, the native output argument becomes the Boolean return value, so this
    ''' overload takes no parameters. The ByRef overload below returns the raw HRESULT instead.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmIsCompositionEnabled", PreserveSig:=False)> _
    Public Shared Function DwmIsCompositionEnabled() As Boolean
    End Function

    ''' <summary>
    ''' Bound by ordinal 131. SetDwmColor passes 0 for uUnknown.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="#131", PreserveSig:=False)> _
    Public Shared Sub DwmSetColorizationParameters(ByRef parameters As DWM_COLORIZATION_PARAMS, ByVal uUnknown As Integer)
    End Sub

    Public Const WM_GETICON = &H7F

    <DllImport("user32.dll", EntryPoint:="GetClassLong")> _
    Public Shared Function GetClassLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetForegroundWindow")> _
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' CharSet Auto selects the Unicode SendMessage on current Windows. Declaring lParam as IntPtr
    ''' keeps pointer width in 64-bit processes.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto)> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetProcessWorkingSetSize")> _
    Public Shared Function SetProcessWorkingSetSize(ByVal handle As IntPtr, ByVal minimumWorkingSetSize As Integer, ByVal maximumWorkingSetSize As Integer) As Boolean
    End Function

    <DllImport("DwmApi.dll")> _
    Public Shared Function DwmExtendFrameIntoClientArea(ByVal hwnd As IntPtr, ByRef pMarInset As Margins) As Integer
    End Function

    <DllImport("dwmapi.dll")> _
    Public Shared Function DwmEnableBlurBehindWindow(ByVal hWnd As IntPtr, ByRef blurBehind As BbStruct) As Integer
    End Function

    <DllImport("dwmapi.dll")> _
    Public Shared Function DwmSetWindowAttribute(ByVal hwnd As IntPtr, ByVal attr As Integer, ByRef attrValue As Integer, ByVal attrSize As Integer) As Integer
    End Function

    ''' <summary>
    ''' Returns the HRESULT and reports the state through enabled. Overload resolution by argument
    ''' count keeps it apart from the parameterless version.
    ''' </summary>
    <DllImport("dwmapi.dll")> _
    Public Shared Function DwmIsCompositionEnabled(ByRef enabled As Boolean) As Integer
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function SystemParametersInfo(ByVal action As Integer, ByVal uParam As Integer, ByVal vParam As String, ByVal winIni As Integer) As Integer
    End Function

    ''' <summary>
    ''' SetLastError True lets Marshal.GetLastWin32Error report why a zero handle came back.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)> _
       Public Shared Function FindWindowEx(ByVal parentHandle As IntPtr, ByVal childAfter As IntPtr, ByVal className As String, ByVal windowTitle As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> Public Shared Function DeleteDC(ByVal hDc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> Public Shared Function DeleteObject(ByVal hDc As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' RasterOp takes a raster-operation code such as SRCCOPY.
    ''' </summary>
    <DllImport("gdi32.dll")> Public Shared Function BitBlt(ByVal hdcDest As IntPtr, ByVal xDest As Int32, ByVal yDest As Int32, ByVal wDest As Int32, ByVal hDest As Int32, ByVal hdcSource As IntPtr, ByVal xSrc As Int32, ByVal ySrc As Int32, ByVal RasterOp As Int32) As Boolean
    End Function

    <DllImport("gdi32.dll")> Public Shared Function CreateCompatibleBitmap(ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    End Function

    <DllImport("gdi32.dll")> Public Shared Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> Public Shared Function SelectObject(ByVal hdc As IntPtr, ByVal bmp As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")> Public Shared Function GetDesktopWindow() As IntPtr
    End Function

    <DllImport("user32.dll")> Public Shared Function GetDC(ByVal ptr As IntPtr) As IntPtr
    End Function
    ''' <summary>
    ''' Called with SM_CXSCREEN or SM_CYSCREEN to get the primary screen's width or height in
    ''' pixels.
    ''' </summary>
    <DllImport("user32.dll")> Public Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Public Shared Function GetWindowDC(ByVal ptr As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")> Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDc As IntPtr) As IntPtr
    End Function

    Public Const SM_CXSCREEN As Integer = 0
    Public Const SM_CYSCREEN As Integer = 1
    ''' <summary>
    ''' SRCCOPY equals &amp;HCC0020, the BitBlt code that copies the source rectangle unchanged.
    ''' </summary>
    Public Const SRCCOPY As Integer = 13369376
End Class
