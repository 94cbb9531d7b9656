Imports System.Runtime.InteropServices

Namespace BSH.Main.Windows7

''' <summary>
''' One button of a taskbar thumbnail toolbar, laid out as the Win32 THUMBBUTTON structure that
''' ITaskbarList3.ThumbBarAddButtons and ThumbBarUpdateButtons take. dwMask tells which of the
''' other fields the taskbar reads.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Friend Structure THUMBBUTTON
    Public dwMask As THBMASK
    Public iId As UInteger
    Public iBitmap As UInteger
    Public hIcon As IntPtr
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)>
    Public szTip As String
    Public dwFlags As THBFLAGS
End Structure

End Namespace
