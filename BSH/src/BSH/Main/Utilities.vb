Imports System.Runtime.InteropServices

Namespace BSH.Main

''' <summary>
''' Draws menus and toolbars with a thin gray-and-white border, a blue gradient behind the
''' highlighted item and etched separator lines.
''' </summary>
Public Class myRenderer
    Inherits ToolStripRenderer


    Protected Overrides Sub Initialize(toolStrip As ToolStrip)
        ' The base setup runs first, so the colours and sizing set below take effect.
        MyBase.Initialize(toolStrip)
        toolStrip.AutoSize = True
        toolStrip.ForeColor = Color.Black
        toolStrip.BackColor = Color.WhiteSmoke
        toolStrip.ImageScalingSize = New Size(0, 0)
    End Sub

    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        ' The border is drawn around the whole strip size, whatever part is being repainted.
        DrawVistaMenuBorder(e.Graphics, New Rectangle(Point.Empty, e.ToolStrip.Size))
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)

        ' Items that are not both selected and enabled get no fill, so the strip's WhiteSmoke
        ' background shows through.
        If Not (e.Item.Selected And e.Item.Enabled) Then Exit Sub

        Dim bounds As New Rectangle(Point.Empty, e.Item.Size)

        Dim c As Color = Color.FromArgb(168, 216, 235)
        ' Both stops use the same blue at different alpha: 25/255 (about 10%) at the top and
        ' 102/255 (40%) at the bottom.
        Dim top As Color = Color.FromArgb(25, c)
        Dim bot As Color = Color.FromArgb(102, c)

        Using b As Brush = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, bounds.Height), top, bot)
            e.Graphics.FillRectangle(b, bounds)
        End Using

    End Sub

    Private Sub DrawVistaMenuBorder(g As Graphics, r As Rectangle)
        Using p As New Pen(Color.DarkGray)
            ' DrawRectangle covers width + 1 pixels, hence the -1. On a 100x20 strip the gray line
            ' spans x 0..99 and the white one x 1..98.
            g.DrawRectangle(p, _
            New Rectangle(r.Left, r.Top, r.Width - 1, r.Height - 1))
        End Using
        ' The white rectangle sits one pixel inside the gray one, so the edge reads as a two-tone
        ' line.
        g.DrawRectangle(Pens.White, _
        New Rectangle(r.Left + 1, r.Top + 1, r.Width - 3, r.Height - 3))
    End Sub


    Protected Overrides Sub OnRenderItemText(e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)

        e.TextColor = Color.Black

        ' Text moves 6 pixels right and 2 down. The width grows by 6 to cover the shift, and the
        ' height is always 17 whatever the font.
        Dim shift As New Rectangle(e.TextRectangle.Location.X + 6, e.TextRectangle.Y + 2, e.TextRectangle.Width + 6, 17)

        e.TextRectangle = shift

        MyBase.OnRenderItemText(e)

    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)

        Dim r As Integer = 0
        ' The line runs from x 0 and stops 3 pixels short of the right edge.
        Dim lx As Integer = e.Item.Width - 3
        ' CInt rounds halves to even. A height of 5 gives 2 and a height of 7 gives 4, before the
        ' minus one.
        Dim y As Integer = CInt((e.Item.Height / 2))
        y -= 1

        Using p As New Pen(Color.LightGray)
            ' The light gray line with a white line just below it gives the etched look. On a
            ' 6-pixel separator these are rows 2 and 3.
            e.Graphics.DrawLine(p, New Point(r, y), New Point(lx, y))
        End Using

        Using p As New Pen(Color.White)
            e.Graphics.DrawLine(p, New Point(r, y + 1), New Point(lx, y + 1))
        End Using

    End Sub

End Class
End Namespace

Namespace BSH.Main.Windows7

#Region "Enums"
''' <summary>
''' Values that represent the thumbnail toolbar button flags.
''' </summary>
Friend Enum THBFLAGS
    ''' <summary>
    ''' These are bit flags meant to be combined with Or. Enabled is zero, so it only means that
    ''' Disabled is not set.
    ''' </summary>
    THBF_ENABLED = &H0
    THBF_DISABLED = &H1
    THBF_DISMISSONCLICK = &H2
    THBF_NOBACKGROUND = &H4
    THBF_HIDDEN = &H8
End Enum

''' <summary>
''' Values that represent the thumbnail toolbar button mask.
''' </summary>
Friend Enum THBMASK
    ''' <summary>
    ''' The mask tells the taskbar which button fields to read, so a field whose bit is not set is
    ''' ignored.
    ''' </summary>
    THB_BITMAP = &H1
    THB_ICON = &H2
    THB_TOOLTIP = &H4
    THB_FLAGS = &H8
End Enum

''' <summary>
''' Values that represent the TaskbarProgressState enumeration.
''' </summary>
Friend Enum TBPFLAG
    ''' <summary>
    ''' Zero removes the progress display from the taskbar button.
    ''' </summary>
    TBPF_NOPROGRESS = 0
    TBPF_INDETERMINATE = &H1
    TBPF_NORMAL = &H2
    TBPF_ERROR = &H4
    TBPF_PAUSED = &H8
End Enum

''' <summary>
''' Values that represent the TabbedThumbnailBitmap flag.
''' </summary>
Friend Enum TBATFLAG
    TBATF_USEMDITHUMBNAIL = &H1
    TBATF_USEMDILIVEPREVIEW = &H2
End Enum

#End Region


#Region "ITaskbarList3"

''' <summary>
''' The ITaskbarList3 interface exposes new methods that are used to communicate 
''' thumbnail toolbar button states, set a progress indicator on the taskbar, or set the overlay icon 
''' in a notification area.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf")>
Friend Interface ITaskbarList3
    ''' <summary>
    ''' IT should be one of the first methods used after an instance of the TaskbarList 
    ''' co-class is created. The call to its VTBL position 3 insures that the taskbar object 
    ''' is ready to be used.
    ''' </summary>
    <PreserveSig()>
    Sub HrInit()

    ''' <summary>
    ''' Informs the taskbar that a new tab or document thumbnail has been 
    ''' provisioned and should be mapped to the correct application window.
    ''' </summary>
    <PreserveSig()>
    Sub AddTab(ByVal hwnd As IntPtr)

    ''' <summary>
    ''' Removes a thumbnail from the taskbar.
    ''' </summary>
    <PreserveSig()>
    Sub DeleteTab(ByVal hwnd As IntPtr)

    ''' <summary>
    ''' Activates a tab in the taskbar in response to its being activated within the
    ''' application.
    ''' </summary>
    <PreserveSig()>
    Sub ActivateTab(ByVal hwnd As IntPtr)

    ''' <summary>
    ''' Marks a thumbnail as active on the taskbar, activating the associated window.
    ''' </summary>
    <PreserveSig()>
    Sub SetActiveAlt(ByVal hwnd As IntPtr)

    ''' <summary>
    ''' The MarkFullscreenWindow method marks or un-marks a window as full-screen.
    ''' </summary>
    <PreserveSig()>
    Sub MarkFullscreenWindow(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> ByVal fFullscreen As Boolean)

    ''' <summary>
    ''' The SetProgressValue method displays or updates a progress bar hosted in 
    ''' a taskbar button to show the specific percentage completed of the full operation.
    ''' </summary>
    Sub SetProgressValue(ByVal hwnd As IntPtr, ByVal ullCompleted As UInt64, ByVal ullTotal As UInt64)

    ''' <summary>
    ''' The SetProgressState method displays or updates a progress bar hosted in 
    ''' a taskbar button to show the state of progress. eg. TBPF_NORMAL, TBPF_ERROR, TBPF_PAUSED etc.
    ''' </summary>
    Sub SetProgressState(ByVal hwnd As IntPtr, ByVal tbpFlags As TBPFLAG)

    ''' <summary>
    ''' Enables an application to become a tab of a single taskbar entry. 
    ''' This enables multiple windows from a single application to be grouped under a 
    ''' single tabbed thumbnail.
    ''' </summary>
    Sub RegisterTab(ByVal hwndTab As IntPtr, ByVal hwndMDI As IntPtr)

    ''' <summary>
    ''' Unregisters an MDI child window as a tab in the parent MDI frame.
    ''' </summary>
    Sub UnregisterTab(ByVal hwndTab As IntPtr)

    ''' <summary>
    ''' Specifies the location of a tab within an MDI frame when that tab is part of
    ''' a tabbed group.
    ''' </summary>
    Sub SetTabOrder(ByVal hwndTab As IntPtr, ByVal hwndInsertBefore As IntPtr)

    ''' <summary>
    ''' The SetTabActive method activates an MDI tab within a frame. It should 
    ''' only be used if the tab group is not active in the taskbar.
    ''' </summary>
    Sub SetTabActive(ByVal hwndTab As IntPtr, ByVal hwndMDI As IntPtr, ByVal tbatFlags As TBATFLAG)

    ''' <summary>
    ''' The ThumbBarAddButtons method adds buttons to the thumbnail toolbar.
    ''' </summary>
    Sub ThumbBarAddButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInt32, <MarshalAs(UnmanagedType.LPArray)> ByVal pButtons() As THUMBBUTTON)

    ''' <summary>
    ''' The ThumbBarUpdateButtons method updates the thumbnail toolbar button 
    ''' in the taskbar.
    ''' </summary>
    Sub ThumbBarUpdateButtons(ByVal hwnd As IntPtr, ByVal cButtons As UInt32, <MarshalAs(UnmanagedType.LPArray)> ByVal pButtons() As THUMBBUTTON)

    ''' <summary>
    ''' Add a pre-defined imagelist to the Thumbnail at runtime.
    ''' </summary>
    Sub ThumbBarSetImageList(ByVal hwnd As IntPtr, ByVal himl As IntPtr)

    ''' <summary>
    ''' The SetOverlayIcon method applies an overlay to a taskbar button to indicate 
    ''' application status or a notification to the user.
    ''' </summary>
    Sub SetOverlayIcon(ByVal hwnd As IntPtr, ByVal hIcon As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszDescription As String)

    ''' <summary>
    ''' The SetThumbnailTooltip method sets the tooltip that is displayed 
    ''' when the mouse pointer rests on an individual preview thumbnail in a taskbar button
    ''' flyout.
    ''' </summary>
    Sub SetThumbnailTooltip(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.LPWStr)> ByVal pszTip As String)

    ''' <summary>
    ''' The SetThumbnailClip method is used to set which portion of a 
    ''' thumbnail should be clipped.
    ''' </summary>
    Sub SetThumbnailClip(ByVal hwnd As IntPtr, ByRef prcClip As RECT)

End Interface

#End Region
End Namespace
