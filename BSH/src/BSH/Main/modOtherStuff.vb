Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Namespace BSH.Main
Friend Module modOtherStuff
#Region "URLtoFolderConverter"
    Public Const MAX_PATH = 260
    Private Declare Function PathCreateFromUrlA Lib "shlwapi.dll" (ByVal pszUrl As String, ByVal pszPath As String, ByRef pcchPath As Integer, ByVal dwFlags As Integer) As Integer

    <DllImport("kernel32.dll")>
    Private Function GetVolumeInformation(ByVal PathName As String, ByVal VolumeNameBuffer As StringBuilder, ByVal VolumeNameSize As UInteger, ByRef VolumeSerialNumber As UInteger, ByRef MaximumComponentLength As UInteger, ByRef FileSystemFlags As UInteger, ByVal FileSystemNameBuffer As StringBuilder, ByVal FileSystemNameSize As UInteger) As Boolean
    End Function

    Private Function URLToPath(ByRef sURL As String) As String

        Dim sPath As String
        Dim lPathLen As Integer
        Dim lRet As Integer
        lPathLen = MAX_PATH * 8
        sPath = New String(Chr(0), lPathLen)
        lRet = PathCreateFromUrlA(sURL, sPath, lPathLen, 0)
        ' S_OK (0) only; on failure the buffer holds no path.
        If lRet <> 0 Then Return ""
        URLToPath = Microsoft.VisualBasic.Left$(sPath, lPathLen)

    End Function

    ''' <summary>
    ''' Ensures one leading separator and drops one trailing one: "backup\" gives "/backup" and
    ''' "/a/b//" gives "/a/b/". Both "" and "\" give "", since a slash added to "" is stripped
    ''' again.
    ''' </summary>
    Public Function CorrectFTPPath(Path As String) As String
        If Not Path.StartsWith("/") And Not Path.StartsWith("\") Then
            Path = "/" + Path
        End If
        If Path.EndsWith("\") Or Path.EndsWith("/") Then
            Path = Path.Substring(0, Path.Length - 1)
        End If
        Return Path
    End Function

    ''' <summary>
    ''' Trims one leading and one trailing backslash, then replaces the first junction found in
    ''' folderjunctiontable with its folder. Rows are tried in table order. With showlocalizedpath
    ''' off, or on any exception, Path comes back as far as it was trimmed.
    ''' </summary>
    Public Function GetLocalizedPath(Path As String) As String
        Try
            If GlobalBackup.DatabaseConfiguration.showlocalizedpath Then

                If Path.StartsWith("\") Then
                    Path = Mid(Path, 2)
                End If

                If Path.EndsWith("\") Then
                    Path = Path.Substring(0, Path.Length - 1)
                End If

                Using conn As SQLite.SQLiteConnection = GlobalBackup.GetDatabaseConnection()
                    conn.Open()
                    Using command As New SQLite.SQLiteCommand("SELECT * FROM folderjunctiontable", conn)
                        Using adapter As New SQLite.SQLiteDataAdapter(command)
                            Dim returnTable As New DataTable
                            adapter.Fill(returnTable)
                            For Each dr As DataRow In returnTable.Rows
                                ' InStr gives a 1-based position, so any nonzero result counts as
                                ' a match; the search ignores case.
                                If InStr(Path, dr.Item("junction").ToString, CompareMethod.Text) Then
                                    Return Replace(Path, dr.Item("junction").ToString, dr.Item("folder").ToString, 1, -1, CompareMethod.Text)
                                End If
                            Next
                            Return Path
                        End Using
                    End Using
                End Using
            End If
            Return Path
        Catch ex As Exception
            Return Path
        End Try
    End Function

    ''' <summary>
    ''' Returns the last path segment: "C:\Data\Docs\" gives "Docs". A name without a backslash
    ''' comes back whole, because InStrRev then yields 0.
    ''' </summary>
    Public Function getRealDirectoryName(FileName As String) As String
        If FileName.EndsWith("\") Then
            FileName = Mid(FileName, 1, Len(FileName) - 1)
        End If
        FileName = Mid(FileName, InStrRev(FileName, "\", -1, CompareMethod.Text) + 1)
        Return FileName
    End Function

    Public Function getUsername() As String
        Dim name As String = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent()).Identity.Name
        Dim username As String = name.Substring(name.IndexOf("\") + 1)
        Dim domain = name.Substring(0, name.IndexOf("\"))
        name = Nothing
        Return username
    End Function

    Public Class ExplorerWindow
        Public Path As String
        Public WindowTitle As String
        Public Sub New(sPath As String, sWindowTitle As String)
            Path = sPath
            WindowTitle = sWindowTitle
        End Sub
    End Class

    ''' <summary>
    ''' Lists open Explorer folder windows with their file-system path and folder title.
    ''' Shell.Application is late bound. Errors are not caught here; Finally only drops the COM
    ''' references.
    ''' </summary>
    Public Function GetWindowsExplorerPaths() As List(Of ExplorerWindow)
        Dim returnList As New List(Of ExplorerWindow)
        Dim sh As Object
        Dim w
        Try
            sh = CreateObject("Shell.Application")
            For i As Integer = 0 To sh.Windows.Count - 1
                w = sh.Windows(i)
                If Not (w Is Nothing) Then
                    ' Shell windows also include browser windows; only those whose Document is a
                    ' shell folder view are kept.
                    If InStr(TypeName(w.Document), "IShellFolderViewDual") Then
                        Dim tmpPath As String = w.LocationURL
                        Dim folderPath As String = URLToPath(tmpPath)
                        Select Case folderPath
                            Case ""
                            Case Else
                                returnList.Add(New ExplorerWindow(folderPath, w.document.folder.title))
                        End Select
                    End If
                End If
            Next
        Finally
            w = Nothing
            sh = Nothing
        End Try
        Return returnList
    End Function
#End Region

    ''' <summary>
    ''' Shortens MyString to fit Width as FormatFlags direct, for example with an ellipsis flag. An
    ''' empty string returns "" at once.
    ''' </summary>
    Public Function CompactString(MyString As String, Width As Integer, Font As Font, FormatFlags As TextFormatFlags) As String
        If MyString = "" Then
            Return ""
        End If
        ' MeasureText with ModifyString writes into the string it measures, so a copy is used and
        ' MyString stays unchanged.
        Dim result As String = String.Copy(MyString)
        TextRenderer.MeasureText(result, Font, New Size(Width, 0), FormatFlags Or TextFormatFlags.ModifyString)
        Return result
    End Function

    ''' <summary>
    ''' Uses steps of 1024, with no decimals below GB: 1536 gives "2 KB", 1,048,575 gives "1,024 KB"
    ''' because 1023.999 rounds up, and 5,368,709,120 gives "5.00 GB". Separators follow the current
    ''' culture.
    ''' </summary>
    Public Function getFileSize(size As Long) As String
        Dim result As Double
        If size < 1024 Then
            result = size
            Return result.ToString("n0") & " Bytes"
        Else
            result = size / 1024
            If result < 1024 Then
                Return result.ToString("n0") & " KB"
            Else
                result = size / 1048576
                If result < 1024 Then
                    Return result.ToString("n0") & " MB"
                Else
                    result = size / 1048576 / 1024
                    Return result.ToString("n2") & " GB"
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' strDrive should be a root path such as "C:\". The serial is returned as an unsigned decimal;
    ''' if the call fails it stays 0 and "0" is returned.
    ''' </summary>
    Public Function GetVolumeSerial(strDrive As String) As String
        Dim serialNumber As UInteger
        Dim maxComponentLength As UInteger
        Dim fileSystemFlags As UInteger
        Dim volumeName As New StringBuilder(256)
        Dim fileSystemName As New StringBuilder(256)
        GetVolumeInformation(strDrive, volumeName, Convert.ToUInt32(volumeName.Capacity), serialNumber, maxComponentLength, fileSystemFlags, fileSystemName, Convert.ToUInt32(fileSystemName.Capacity))
        Return serialNumber.ToString()
    End Function


    ''' <summary>
    ''' Represents File Information
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Class SHFILEINFO
        ''' <summary>
        ''' A class, so it is passed by reference and filled in by SHGetFileInfo. Field order and
        ''' the 260 and 80 character buffers must match the native layout.
        ''' </summary>
        Public hIcon As IntPtr                      ' : icon
        Public iIcon As Integer                     ' : icoIndex
        Public dwAttributes As Integer              ' : SFGAO_ flags
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=MAX_PATH)>
        Public szDisplayName As String              ' : Display Name (or path)
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)>
        Public szTypeName As String
    End Class

    ''' <summary>
    ''' Flags that specify the file information to retrieve.
    ''' </summary>
    <Flags>
    Public Enum SHGFI As Integer
        ADDOVERLAYS = &H20          ' apply overlay to the file icon
        ATTR_SPECIFIED = &H20000    ' return only attributes specified in dwAttributes
        ATTRIBUTES = &H800          ' get attributes
        DISPLAYNAME = &H200         ' name to be displayed in the user interface
        EXETYPE = &H2000            ' return the type of executable
        ICON = &H100                ' get icon
        ICONLOCATION = &H1000       ' get icon location
        LARGEICON = &H0             ' get large icon
        LINKOVERLAY = &H8000        ' apply link overlay to icon
        OPENICON = &H2              ' get open icon
        OVERLAYINDEX = &H40         ' get overlay icon index
        PIDL = &H8                  ' pszPath is a PIDL
        SELECTED = &H10000          ' show icon selected style
        SHELLICONSIZE = &H4         ' get shell size icon
        SMALLICON = &H1             ' get small icon
        SYSICONINDEX = &H4000       ' get system icon list index
        TYPENAME = &H400            ' get type name
        USEFILEATTRIBUTES = &H10    ' pretend the file exists and return icon-related flags
    End Enum

    ''' <summary>
    ''' The A alias passes pszPath and the fixed text buffers as ANSI. cbFileInfo should be
    ''' Marshal.SizeOf of the SHFILEINFO passed.
    ''' </summary>
    Public Declare Function SHGetFileInfo Lib "shell32.dll" Alias "SHGetFileInfoA" (pszPath As String, dwFileAttributes As Integer, <[In](), Out()> psfi As SHFILEINFO, cbFileInfo As Integer, uFlags As SHGFI) As Integer

    Public Class VistaEffects
        Public Structure MARGINS
            ''' <summary>
            ''' Width of left border that retains its size. 
            ''' </summary>
            Public Left As Int32
            ''' <summary>
            ''' Width of right border that retains its size. 
            ''' </summary>
            Public Right As Int32
            ''' <summary>
            ''' Height of top border that retains its size. 
            ''' </summary>
            Public Top As Int32
            ''' <summary>
            ''' Height of bottom border that retains its size. 
            ''' </summary>
            Public Bottom As Int32
        End Structure

        Private margs As MARGINS

        <DllImport("dwmapi.dll", PreserveSig:=False)>
        Public Shared Sub DwmExtendFrameIntoClientArea(hwnd As IntPtr, ByRef margins As MARGINS)
        End Sub
        <DllImport("dwmapi.dll", PreserveSig:=False)>
        Public Shared Function DwmIsCompositionEnabled() As Boolean
        End Function
        ''' <summary>
        ''' Major version 6 or higher is Vista or later, where DWM and the button shield exist.
        ''' </summary>
        Public Shared Function isVista() As Boolean
            If Environment.OSVersion.Version.Major >= 6 And Environment.OSVersion.Platform = PlatformID.Win32NT Then 'Just to be sure its the NT line of windows (x > NT 4.0), and not ME/98/95
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' The version is checked first because dwmapi.dll is absent before Vista. With PreserveSig
        ''' False, a failing HRESULT is thrown as an exception.
        ''' </summary>
        Public Shared Sub MakeWindowGlass(fForm As Form, margs As MARGINS)
            If isVista() Then
                If DwmIsCompositionEnabled() Then
                    DwmExtendFrameIntoClientArea(fForm.Handle, margs)
                End If
            End If
        End Sub

        ''' <summary>
        ''' BCM_SETSHIELD is BCM_FIRST + 12, that is &amp;H1600 + &amp;HC = &amp;H160C.
        ''' </summary>
        Friend Const BCM_SETSHIELD As UInt32 = &H160C
        Friend Const BCM_FIRST As UInt32 = &H1600

        'To compile make sure you compile for x86 not x64 or AnyCPU. You will get a exception if you build to any other platform besides x86
        <System.Runtime.InteropServices.DllImport("user32")>
        Public Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As UInt32, ByVal wParam As UInt32, ByVal lParam As UInt32) As UInt32
        End Function

        ''' <summary>
        ''' The shield is drawn only by the native button, hence FlatStyle.System; a nonzero lParam
        ''' turns it on.
        ''' </summary>
        Friend Shared Sub AddShieldToButton(ByVal b As Button)
            If modOtherStuff.VistaEffects.isVista() Then
                b.FlatStyle = FlatStyle.System
                SendMessage(b.Handle, BCM_SETSHIELD, 0, &HFFFFFFFFUI)
            End If
        End Sub
    End Class

    Public Class TextOnGlass


        ''' <summary>
        ''' Defines the bounding rectangle of a window’s client area.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer

            Public Sub New(tLeft As Integer, tTop As Integer, tRight As Integer, tBottom As Integer)
                Left = tLeft
                Top = tTop
                Right = tRight
                Bottom = tBottom
            End Sub
        End Structure


        ''' <summary>
        ''' Defines a device-independent bitmap (DIB).
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure BITMAPINFO

            ''' <summary>
            ''' A BITMAPINFOHEADER structure that contains information about the
            ''' dimensions and color format of a device-independent bitmap (DIB).
            ''' </summary>
            Public bmiHeader As BITMAPINFOHEADER

            ''' <summary>
            ''' Specifies the red, green, and blue values for each pixel.
            ''' </summary>
            Public bmiColors As RGBQUAD
        End Structure

        ''' <summary>
        ''' Contains information about the dimensions and color format of a
        ''' device-independent bitmap (DIB). 
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure BITMAPINFOHEADER

            Public biSize As Integer
            Public biWidth As Integer
            Public biHeight As Integer
            Public biPlanes As Short
            Public biBitCount As Short
            Public biCompression As Integer
            Public biSizeImage As Integer
            Public biXPelsPerMeter As Integer
            Public biYPelsPerMeter As Integer
            Public biClrUsed As Integer
            Public biClrImportant As Integer
        End Structure

        ''' <summary>
        ''' This structure can be used to represent a color in terms of red, green,
        ''' and blue. 
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RGBQUAD
            Public rgbBlue As Byte
            Public rgbGreen As Byte
            Public rgbRed As Byte
            Public rgbReserved As Byte
        End Structure

        ''' <summary>
        ''' Contains information about additional parameters that allow using an
        ''' alpha channel in the text- and border-drawing process.
        ''' </summary>
        Public Structure S_DTTOPTS

            ''' <summary>
            ''' The size of this structure
            ''' </summary>
            Public dwSize As Integer

            ''' <summary>
            ''' Defines how the function uses other members
            ''' </summary>
            Public dwFlags As Integer

            ''' <summary>
            ''' Specify the color of the text passed to the function
            ''' </summary>
            Public crText As Integer

            ''' <summary>
            ''' Specifies the color of the border
            ''' </summary>
            Public crBorder As Integer

            ''' <summary>
            ''' Specifies the color of the shadow
            ''' </summary>
            Public crShadow As Integer

            ''' <summary>
            ''' Timed-text shadow type
            ''' </summary>
            Public iTextShadowType As Integer

            ''' <summary>
            ''' Offset
            ''' </summary>
            Public ptShadowOffset As Point

            ''' <summary>
            ''' Specifies the size of the border
            ''' </summary>
            Public iBorderSize As Integer

            ''' <summary>
            ''' Font Property Id
            ''' </summary>
            Public iFontPropId As Integer

            ''' <summary>
            ''' Color Property Id
            ''' </summary>
            Public iColorPropId As Integer

            ''' <summary>
            ''' State Id
            ''' </summary>
            Public iStateId As Integer

            ''' <summary>
            ''' TRUE to apply an overlay, otherwise FALSE.
            ''' </summary>
            Public fApplyOverlay As Boolean

            ''' <summary>
            ''' The glow’s size, or the radius, from the text to the outermost 
            ''' point of the glow, measured in pixels
            ''' </summary>
            Public iGlowSize As Integer

            ''' <summary>
            ''' Callback if needed
            ''' </summary>
            Public pfnDrawTextCallback As Integer

            ''' <summary>
            ''' Additional application-defined data
            ''' </summary>
            Public lParam As IntPtr
        End Structure

        ''' <summary>
        ''' DrawGlowingText combines these as &amp;H2000 Or &amp;H800 Or &amp;H1 = &amp;H2801.
        ''' </summary>
        Private Const DTT_COMPOSITED As Integer = (1 << 13)
        ' Draws text with antialiased alpha (needs a DIB section)
        Private Const DTT_GLOWSIZE As Integer = (1 << 11)
        ' iGlowSize member is valid
        Private Const DTT_TEXTCOLOR As Integer = (1 << 0)

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function CreateDIBSection(ByVal hdc As IntPtr, ByRef pbmi As BITMAPINFO, ByVal iUsage As UInteger, ByVal ppvBits As Integer, ByVal hSection As IntPtr, ByVal dwOffset As UInteger) As IntPtr
        End Function

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function BitBlt(ByVal hdc As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
        End Function

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", SetLastError:=True, CharSet:=CharSet.Ansi)>
        Public Shared Function DeleteDC(ByVal hdc As IntPtr) As Boolean
        End Function

        Public Declare Unicode Function DrawThemeTextEx Lib "UxTheme.dll" (ByVal hTheme As IntPtr, ByVal hdc As IntPtr, ByVal iPartId As Integer, ByVal iStateId As Integer, ByVal text As String, ByVal iCharCount As Integer, ByVal dwFlags As Integer, ByRef pRect As RECT, ByRef pOptions As S_DTTOPTS) As Integer

        Public Shared Function GetDC(hWnd As IntPtr) As IntPtr

        End Function
        ''' <summary>
        ''' Draws glowing text into a 32-bit top-down DIB in a memory DC, then copies it onto the
        ''' Graphics. The bitmap is bounds grown by GlowSize on every side so the glow is not
        ''' clipped. Example: bounds (10,10)-(110,40) with GlowSize 8 gives rct (2,2)-(118,48), a
        ''' 116 x 46 bitmap, and a text rectangle of (8,8)-(108,38) inside it.
        ''' </summary>
        Public Shared Sub DrawGlowingText(Graphics As Graphics, text As String, fnt As Font, bounds As Rectangle, Clr As Color, GlowSize As Integer, flags As TextFormatFlags)
            ' The Graphics stays locked until ReleaseHdc at the end and must not be drawn on in
            ' between.
            Dim hdc As IntPtr = Graphics.GetHdc()

            Dim hOldBmp As IntPtr = IntPtr.Zero
            Dim hOldFont As IntPtr = IntPtr.Zero

            Dim hMemDc As IntPtr = CreateCompatibleDC(hdc)
            Dim str As New RECT
            Dim rct As New RECT
            rct.Top = bounds.Top - GlowSize
            rct.Left = bounds.Left - GlowSize
            rct.Right = bounds.Right + GlowSize
            rct.Bottom = bounds.Bottom + GlowSize
            str = New RECT(GlowSize, GlowSize, rct.Right - rct.Left - GlowSize, rct.Bottom - rct.Top - GlowSize)

            Dim bmi As New BITMAPINFO
            bmi.bmiHeader.biSize = Marshal.SizeOf(bmi.bmiHeader)
            bmi.bmiHeader.biWidth = rct.Right - rct.Left
            ' A negative height makes the DIB top-down, so row 0 is the top line.
            bmi.bmiHeader.biHeight = -(rct.Bottom - rct.Top)
            bmi.bmiHeader.biPlanes = 1
            bmi.bmiHeader.biBitCount = 32 ' //  four 8-bit components
            ' DTT_COMPOSITED writes alpha, which needs the 32-bit format; 0 is BI_RGB.
            bmi.bmiHeader.biCompression = 0
            Dim Bits As IntPtr = CreateDIBSection(hdc, bmi, 0, 0, IntPtr.Zero, 0)
            hOldBmp = SelectObject(hMemDc, Bits)
            ' Now put your normal text
            Dim hFont As IntPtr = fnt.ToHfont()
            ' ToHfont creates a GDI font owned by this method, so it is deleted below after being
            ' deselected.
            hOldFont = SelectObject(hMemDc, hFont)

            Dim RenderText As VisualStyles.VisualStyleRenderer = New VisualStyles.VisualStyleRenderer(VisualStyles.VisualStyleElement.Window.Caption.Active)
            Dim opts As S_DTTOPTS = New S_DTTOPTS()
            opts.dwSize = Marshal.SizeOf(opts)
            opts.dwFlags = DTT_COMPOSITED Or DTT_GLOWSIZE Or DTT_TEXTCOLOR
            opts.crText = ColorTranslator.ToWin32(Clr)
            opts.iGlowSize = GlowSize
            ' A count of -1 draws the whole string; flags pass the TextFormatFlags values straight
            ' through as DrawText flags.
            Call DrawThemeTextEx(RenderText.Handle, hMemDc, 0, 0, text, -1, flags, str, opts)

            ' &HCC0020 is SRCCOPY, a plain copy of the composed bitmap.
            Dim rop As Integer = &HCC0020 'Dec 13369376
            BitBlt(hdc, rct.Left, rct.Top, rct.Right - rct.Left, rct.Bottom - rct.Top, hMemDc, 0, 0, rop)
            ' The original bitmap and font are selected back first, since DeleteObject does not
            ' free an object still selected into a DC.
            SelectObject(hMemDc, hOldBmp)
            SelectObject(hMemDc, hOldFont)
            DeleteObject(hFont)

            DeleteObject(Bits)
            DeleteDC(hMemDc)

            Graphics.ReleaseHdc(hdc)

        End Sub

    End Class

End Module
End Namespace
