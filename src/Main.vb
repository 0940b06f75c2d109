' Sets the desktop wallpaper from a command-line path through the shell's Active Desktop COM
' object and, on request, recolors the DWM glass to a chosen RGB color. Main parses the arguments
' into module fields and creates the COM object into the shared ActiveDesktop field. It then calls
' perform, which reads that field, and releases the object afterwards, so perform and the color
' change must run between creation and release. The public intensity field is read by
' DWMActive.SetDwmColor, so it has to be set before that call. The remaining declarations describe
' the COM interface, its flag constants and the native structures it passes.
Imports System.Drawing
Imports System.Runtime.InteropServices

Module Main

    ''' <summary>
    ''' Binds the OLE32 export directly so the COM object comes back typed as IActiveDesktop. Main
    ''' ignores the return value and judges success afterwards by whether Result was filled.
    ''' </summary>
    <DllImport("OLE32.DLL")> _
    Public Function CoCreateInstance(ByRef ClassGuid As Guid, ByVal pUnkOuter As IntPtr, ByVal dwClsContext As Int32, ByRef InterfaceGuid As Guid, <Out()> ByRef Result As IActiveDesktop) As IntPtr
    End Function

    ''' <summary>
    ''' Class ID of the Active Desktop object. The interface ID below is the same GUID given on the
    ''' IActiveDesktop declaration, so the two must change together.
    ''' </summary>
    Private CLSID_ActiveDesktop As New Guid("75048700-EF1F-11D0-9888-006097DEACF9")
    Private IID_IActiveDesktop As New Guid("F490EB00-1240-11D1-9888-006097DEACF9")

    ''' <summary>
    ''' Asks CoCreateInstance for an in-process server, loaded into this process.
    ''' </summary>
    Private Const CLSCTX_INPROC_SERVER As Integer = 1
    Private filename As String
    ''' <summary>
    ''' Compared with the text "True" to decide whether the DWM color is changed.
    ''' </summary>
    Private adjustDWM As String
    ''' <summary>
    ''' The three color fields are channel values passed to Color.FromArgb, which accepts only 0 to
    ''' 255. Main replaces a value of 1 with 150.
    ''' </summary>
    Private adjustRed As Integer
    Private adjustBlue As Integer
    Private adjustGreen As Integer
    ''' <summary>
    ''' Percentage for the saturation given to RGBHSL.SetSaturation. SetDwmColor divides it by 100,
    ''' so the default 75 becomes 0.75.
    ''' </summary>
    Public intensity As Double


    ''' <summary>
    ''' Filled by CoCreateInstance in Main and used by perform. It stays Nothing if creation failed.
    ''' </summary>
    Private ActiveDesktop As IActiveDesktop

    ''' <summary>
    ''' Runs the entry point on a single-threaded apartment thread, so the COM object is created and
    ''' called from that apartment.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal sArgs() As String)
        ' With no arguments the process ends at once. Otherwise six arguments are expected in
        ' order: path, DWM flag, red, green, blue, intensity.
        If sArgs.Length = 0 Then End
        filename = sArgs(0)
        adjustDWM = sArgs(1)
        ' These string-to-Integer assignments use implicit conversion, so non-numeric text raises
        ' an exception here, before any wallpaper work starts.
        adjustRed = sArgs(2)
        adjustGreen = sArgs(3)
        adjustBlue = sArgs(4)
        intensity = CInt(sArgs(5))

        ' A channel value of exactly 1 stands for a default of 150, so arguments 1 1 1 yield the
        ' color (150,150,150). The values 0 and 2 to 255 pass through unchanged.
        If adjustRed = 1 Then adjustRed = 150
        If adjustGreen = 1 Then adjustGreen = 150
        If adjustBlue = 1 Then adjustBlue = 150
        ' Likewise an intensity of 1 becomes 75, which SetDwmColor turns into a saturation of
        ' 0.75.
        If intensity = 1 Then intensity = 75


        ' A missing file skips everything, and Main returns without any message. Otherwise the End
        ' below terminates the process after the attempt.
        If IO.File.Exists(filename) Then
            CoCreateInstance(CLSID_ActiveDesktop, IntPtr.Zero, CLSCTX_INPROC_SERVER, IID_IActiveDesktop, ActiveDesktop)
            ' SUCCEEDED here only tests that CoCreateInstance produced an object; no HRESULT is
            ' checked.
            If SUCCEEDED(ActiveDesktop) Then
                perform(filename)
                ' Runs only after perform, so the wallpaper change is attempted first. perform
                ' catches its own exceptions, so a wallpaper failure does not stop the recolor.
                If adjustDWM = "True" Then
                    DWMActive.SetDwmColor(Color.FromArgb(adjustRed, adjustGreen, adjustBlue))
                End If
                ' Releases the COM reference once both steps are done. ActiveDesktop must not be
                ' used after this.
                Runtime.InteropServices.Marshal.ReleaseComObject(ActiveDesktop)
            Else
                ' Shown here when no desktop object was created; perform shows it for its own
                ' failures.
                MsgBox("An error has occured whilst attempting a Windows 7 wallpaper change")
            End If
            End
        End If
    End Sub


    ''' <summary>
    ''' Treats any non-Nothing reference as success and inspects no error code.
    ''' </summary>
    Private Function SUCCEEDED(ByVal obj As Object) As Boolean
        If obj Is Nothing Then

            Return False
        Else

            Return True
        End If

    End Function

    ''' <summary>
    ''' Always returns 1. Any exception from the window lookup or the COM calls is caught and
    ''' shown as the same error message that Main gives when no desktop object is created.
    ''' </summary>
    Private Function perform(ByVal filename As String) As Integer
        ' Sent to the Progman window before the wallpaper is set.
        Const WM_SPAWN_WORKER As Integer = &H52C
        Try
            If SUCCEEDED(ActiveDesktop) Then

                ' Passing Nothing for the title matches any window of class Progman. A zero handle
                ' means none was found; that only shows a message, and the code still goes on to
                ' set the wallpaper.
                Dim desktopHWnd As IntPtr = FindWindow("Progman", Nothing)
                If desktopHWnd = IntPtr.Zero Then
                    MsgBox("Error")
                Else
                    SendMessage(desktopHWnd, WM_SPAWN_WORKER, 0, IntPtr.Zero)
                End If

                ' Stores the path in the Active Desktop state. It takes effect only once
                ' ApplyChanges runs.
                ActiveDesktop.SetWallpaper(filename, 0)
                ' The flags combine to 7 Or 8 Or 16 = 31: save, HTML generation and refresh
                ' (AD_APPLY_ALL is 1+2+4), plus forced and buffered refresh.
                ActiveDesktop.ApplyChanges(_win32.AD_APPLY_ALL Or _win32.AD_APPLY_FORCE Or _win32.AD_APPLY_BUFFERED_REFRESH)

            End If
        Catch
            MsgBox("An error has occured whilst attempting a Windows 7 wallpaper change")
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' ANSI SendMessage used by perform. Its lParam is declared as a 32-bit integer, unlike
    ''' WinAPI.SendMessage, which takes an IntPtr.
    ''' </summary>
    Declare Function SendMessage Lib "user32" _
        Alias "SendMessageA" _
              (ByVal Hwnd As IntPtr, _
              ByVal wMsg As Int32, _
              ByVal wParam As Int32, _
              ByVal lParam As Int32) As Int32


    ''' <summary>
    ''' ANSI FindWindow used by perform. It returns IntPtr.Zero when no top-level window matches.
    ''' </summary>
    Declare Function FindWindow Lib "user32" _
        Alias "FindWindowA" _
        (ByVal lpClassName As String, _
        <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr


    Declare Function FindWindowEx Lib "user32" _
    Alias "FindWindowEx" _
    (ByVal hWnd1 As IntPtr, _
    ByVal hWnd2 As IntPtr, _
    ByVal lpsz1 As String, _
    ByVal lpsz2 As String) As IntPtr

    ''' <summary>
    ''' Calls are dispatched through the COM vtable in declaration order. Members must therefore
    ''' stay in exactly this order, and none may be inserted or removed.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("F490EB00-1240-11D1-9888-006097DEACF9")> _
    Public Interface IActiveDesktop

        Function ApplyChanges(ByVal dwFlags As Integer) As IntPtr

        Function GetWallpaper(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszWallpaper As System.Text.StringBuilder, ByVal cchWallpaper As Int32, ByVal dwReserved As Int32) As IntPtr

        Function SetWallpaper(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszWallpaper As String, ByVal dwReserved As Int32) As IntPtr

        Function GetWallpaperOptions(ByRef pwpo As _win32._tagWALLPAPEROPT, ByVal dwReserved As Int32) As IntPtr

        Function SetWallpaperOptions(<[In]()> ByRef pwpo As _win32._tagWALLPAPEROPT, ByVal dwReserved As Int32) As IntPtr

        Function GetPattern(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszPattern As System.Text.StringBuilder, ByVal cchPattern As Int32, ByVal dwReserved As Int32) As IntPtr

        Function SetPattern(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszPattern As String, ByVal dwReserved As Int32) As IntPtr

        Function GetDesktopItemOptions(ByRef pco As _win32._tagCOMPONENTSOPT, ByVal dwReserved As Int32) As IntPtr

        Function SetDesktopItemOptions(<[In]()> ByRef pcomp As _win32._tagCOMPONENTSOPT, ByVal dwReserved As Int32) As IntPtr

        Function AddDesktopItem(<[In]()> ByRef pcomp As _win32._tagCOMPONENT, ByVal dwReserved As Int32) As IntPtr

        Function AddDesktopItemWithUI(ByVal hwnd As IntPtr, <[In]()> ByRef pcomp As _win32._tagCOMPONENT, ByVal dwFlags As Int32) As IntPtr


        Function ModifyDesktopItem(<[In]()> ByRef pcomp As _win32._tagCOMPONENT, ByVal dwFlags As Int32) As IntPtr


        Function RemoveDesktopItem(<[In]()> ByRef pcomp As _win32._tagCOMPONENT, ByVal dwReserved As Int32) As IntPtr


        Function GetDesktopItemCount(ByRef lpiCount As Int32, ByVal dwReserved As Int32) As IntPtr

        Function GetDesktopItem(ByVal nComponent As Int32, ByRef pcomp As _win32._tagCOMPONENT, ByVal dwReserved As Int32) As IntPtr

        Function GetDesktopItemByID(ByVal dwID As IntPtr, ByRef pcomp As _win32._tagCOMPONENT, ByVal dwReserved As Int32) As IntPtr


        Function GenerateDesktopItemHtml(<MarshalAs(UnmanagedType.LPWStr)> ByVal pwszFileName As String, <[In]()> ByRef pcomp As _win32._tagCOMPPOS, ByVal dwReserved As Int32) As IntPtr


        Function AddUrl(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszSource As String, <[In]()> ByRef pcomp As _win32._tagCOMPONENT, ByVal dwFlags As Int32) As IntPtr


        Function GetDesktopItemBySource(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszSource As String, ByRef pcomp As _win32._tagCOMPONENT, ByVal dwReserved As Int32) As IntPtr


    End Interface

    ''' <summary>
    ''' Flag values and native structures for the Active Desktop calls. The structures rely on field
    ''' order matching the native layout, which VB structures keep sequential by default.
    ''' </summary>
    Public Class _win32
        Public Const AD_APPLY_ALL As Integer = 7
        Public Const AD_APPLY_BUFFERED_REFRESH As Integer = 16
        Public Const AD_APPLY_DYNAMICREFRESH As Integer = 32
        Public Const AD_APPLY_FORCE As Integer = 8
        Public Const AD_APPLY_HTMLGEN As Integer = 2
        Public Const AD_APPLY_REFRESH As Integer = 4
        Public Const AD_APPLY_SAVE As Integer = 1
        ''' <summary>
        ''' COMP_ELEM_ALL, 32767, is the Or of the fifteen single-bit COMP_ELEM values from 1
        ''' through 16384.
        ''' </summary>
        Public Const COMP_ELEM_ALL As Integer = 32767
        Public Const COMP_ELEM_CHECKED As Integer = 2
        Public Const COMP_ELEM_CURITEMSTATE As Integer = 16384
        Public Const COMP_ELEM_DIRTY As Integer = 4
        Public Const COMP_ELEM_FRIENDLYNAME As Integer = 1024
        Public Const COMP_ELEM_NOSCROLL As Integer = 8
        Public Const COMP_ELEM_ORIGINAL_CSI As Integer = 4096
        Public Const COMP_ELEM_POS_LEFT As Integer = 16
        Public Const COMP_ELEM_POS_TOP As Integer = 32
        Public Const COMP_ELEM_POS_ZINDEX As Integer = 256
        Public Const COMP_ELEM_RESTORED_CSI As Integer = 8192
        Public Const COMP_ELEM_SIZE_HEIGHT As Integer = 128
        Public Const COMP_ELEM_SIZE_WIDTH As Integer = 64
        Public Const COMP_ELEM_SOURCE As Integer = 512
        Public Const COMP_ELEM_TYPE As Integer = 1
        Public Const COMP_TYPE_CONTROL As Integer = 3
        Public Const COMP_TYPE_HTMLDOC As Integer = 0
        Public Const COMP_TYPE_PICTURE As Integer = 1
        Public Const COMP_TYPE_WEBSITE As Integer = 2
        Public Const COMPONENT_DEFAULT_LEFT As Integer = 65535
        Public Const COMPONENT_DEFAULT_TOP As Integer = 65535
        Public Const IS_FULLSCREEN As Integer = 2
        Public Const IS_NORMAL As Integer = 1
        Public Const IS_SPLIT As Integer = 4
        ''' <summary>
        ''' MAX_PATH sizes the friendly-name buffer in _tagCOMPONENT.
        ''' </summary>
        Public Const MAX_PATH As Integer = 260
        Public Const WPSTYLE_CENTER As Integer = 0
        Public Const WPSTYLE_MAX As Integer = 3
        Public Const WPSTYLE_STRETCH As Integer = 2
        Public Const WPSTYLE_TILE As Integer = 1
        Public Const COMP_ELEM_SUBSCRIBEDURL As Integer = 2048
        Public Structure _tagCOMPONENT

            Public dwSize As Int32

            Public dwID As Int32

            Public iComponentType As Int32

            <MarshalAs(UnmanagedType.Bool)> _
            Public fChecked As Boolean

            <MarshalAs(UnmanagedType.Bool)> _
            Public fDirty As Boolean

            <MarshalAs(UnmanagedType.Bool)> _
            Public fNoScroll As Boolean

            Public cpPos As _tagCOMPPOS

            ''' <summary>
            ''' ByValTStr fields are inline fixed-length character buffers: 260 characters here and
            ''' 2084 for the two URL fields. The structure's size therefore depends on these
            ''' constants.
            ''' </summary>
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)> _
            Public wszFriendlyName As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2084)> _
            Public wszSource As String

            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2084)> _
            Public wszSubscribedURL As String

            Public dwCurItemState As Int32

            Public csiOriginal As _tagCOMPSTATEINFO

            Public csiRestored As _tagCOMPSTATEINFO

        End Structure

        Public Structure _tagCOMPONENTSOPT

            Public dwSize As Int32

            <MarshalAs(UnmanagedType.Bool)> _
            Public fEnableComponents As Boolean

            <MarshalAs(UnmanagedType.Bool)> _
            Public fActiveDesktop As Boolean

        End Structure

        ''' <summary>
        ''' The fields are private, so no shown code reads or sets them. The structure supplies the
        ''' position block embedded in _tagCOMPONENT with its native size.
        ''' </summary>
        Public Structure _tagCOMPPOS

            Private dwSize As Int32

            Private iLeft As Int32

            Private iTop As Int32

            Private dwWidth As Int32

            Private dwHeight As Int32

            Private izIndex As Int32

            <MarshalAs(UnmanagedType.Bool)> _
            Private fCanResize As Boolean

            <MarshalAs(UnmanagedType.Bool)> _
            Private fCanResizeX As Boolean

            <MarshalAs(UnmanagedType.Bool)> _
            Private fCanResizeY As Boolean

            Private iPreferredLeftPercent As Int32

            Private iPreferredTopPercent As Int32

        End Structure

        Public Structure _tagCOMPSTATEINFO

            Private dwSize As Int32

            Private iLeft As Int32

            Private iTop As Int32

            Private dwWidth As Int32

            Private dwHeight As Int32

            Private dwItemState As Int32

        End Structure

        ''' <summary>
        ''' dwStyle takes one of the WPSTYLE values 0 to 3.
        ''' </summary>
        Public Structure _tagWALLPAPEROPT

            Public dwSize As Int32

            Public dwStyle As Int32

        End Structure

    End Class

End Module
