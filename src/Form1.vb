' Draws a skinned caption strip, with close, minimize and maximize boxes and title text, as a
' separate top-most form that sits on another application's window (the player) and forwards its
' button clicks to that window. The constructor takes the skin folder from a registry value and
' loads the button bitmaps. Load finds the player window, stores its rectangle in r and calls
' iResize, which picks a full or mini layout and shapes the form from the Clipping object's bitmap
' and region. Dragging the form installs a low-level mouse hook that moves the player until the
' button is released. A timer watches the player's width, and WndProc handles numbered messages
' that re-anchor the form, switch between active and inactive looks, or end the process.
Imports System.Runtime.InteropServices

Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Indices for GetSystemMetrics; CaptionSize and BorderSize below are read from two of them
    ''' once, when the form is constructed.
    ''' </summary>
    Private Const SM_CYCAPTION As Integer = 4
    Private Const SM_CXBORDER As Integer = 5
    Private Const SM_CYBORDER As Integer = 6
    Private Const SM_CXDLGFRAME As Integer = 7
    Private Const SM_CYDLGFRAME As Integer = 8

    Private Const WS_EX_MDICHILD As Long = &H40&
    Private Const WS_EX_TOOLWINDOW As Long = &H80&
    Private Const WS_EX_WINDOWEDGE As Long = &H100&
    Private Const WS_EX_CLIENTEDGE As Long = &H200&
    Private Const WS_EX_CONTEXTHELP As Long = &H400&
    Private Const WS_EX_RIGHT As Long = &H1000&       ' Right aligned text
    Private Const WS_EX_LEFT As Long = &H0&           ' Left aligned text
    Private Const WS_EX_RTLREADING As Long = &H2000&
    Private Const WS_EX_LTRREADING As Long = &H0&     ' Left-right reading order 
    Private Const WS_EX_LEFTSCROLLBAR As Long = &H4000& ' Vertical scrollbar on left
    Private Const WS_EX_RIGHTSCROLLBAR As Long = &H0&
    Private Const WS_EX_CONTROLPARENT As Integer = &H10000
    Private Const WS_EX_STATICEDGE As Integer = &H20000
    Private Const WS_EX_APPWINDOW As Integer = &H40000

    Private Const HC_ACTION As Integer = 0
    Private Const WH_MOUSE_LL As Integer = 14    'Special hook code for low-level mouse
    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_LBUTTONDOWN As Integer = &H201
    Private Const WM_LBUTTONUP As Integer = &H202
    Private Const WM_LBUTTONDBLCLK As Integer = &H203
    Private Const WM_RBUTTONDOWN As Integer = &H204
    Private Const WM_RBUTTONUP As Integer = &H205
    Private Const WM_RBUTTONDBLCLK As Integer = &H206
    Private Const WM_MBUTTONDOWN As Integer = &H207
    Private Const WM_MBUTTONUP As Integer = &H208
    Private Const WM_MBUTTONDBLCLK As Integer = &H209
    Private Const WM_MOUSEWHEEL As Integer = &H20A

    Private Const WM_NCLBUTTONUP As Integer = &HA2
    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const WM_NCCALCSIZE As Integer = &H83
    Private Const WM_SETFOCUS As Integer = &H7
    Private Const WM_PAINT As Integer = &HF
    Private Const WM_USER As Integer = &H400
    Private Const WM_GETMINMAXINFO As Integer = &H24
    Private Const GWL_WNDPROC As Integer = (-4)
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2
    Private Const WM_DESTROY As Integer = &H2
    Private Const WM_SIZING As Integer = &H214
    Private Const WM_MOVING As Long = &H216
    Private Const WM_ENTERSIZEMOVE As Long = &H231
    Private Const WM_EXITSIZEMOVE As Long = &H232
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const WM_SIZE As Integer = &H5
    Private Const WM_MOVE As Integer = &H3
    Private Const WM_KILLFOCUS As Integer = &H8

    Private Const GWL_EXSTYLE As Long = (-20)
    Private Const GWL_STYLE As Integer = (-16)

    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_CAPTION As Integer = &HC00000
    Private Const WS_DLGFRAME As Integer = &H400000
    Private Const WS_SIZEBOX As Integer = &H40000
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const WS_HSCROLL As Integer = &H100000
    Private Const WS_VSCROLL As Integer = &H200000
    Private Const WS_POPUP As Integer = &H80000000

    Private Const MOUSEEVENTF_ABSOLUTE As Integer = &H8000
    Private Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Private Const MOUSEEVENTF_LEFTUP As Integer = &H4
    Private Const MOUSEEVENTF_MIDDLEDOWN As Integer = &H20
    Private Const MOUSEEVENTF_MIDDLEUP As Integer = &H40
    Private Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8
    Private Const MOUSEEVENTF_RIGHTUP As Integer = &H10
    ''' <summary>
    ''' The flags are distinct bits, so adding them equals OR-ing them: &amp;H2 + &amp;H8000 =
    ''' &amp;H8002.
    ''' </summary>
    Private Const mouse_flags As Integer = MOUSEEVENTF_LEFTDOWN + MOUSEEVENTF_ABSOLUTE

    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_THICKFRAME As Integer = &H40000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000

    Public Const HWND_TOP As Integer = 0
    Private Const HWND_TOPMOST As Integer = -1
    Private Const HWND_NOTOPMOST As Integer = -2

    Private Const SWP_NOMOVE As Integer = &H2
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_SHOWWINDOW As Integer = &H40
    ''' <summary>
    ''' &amp;H1 + &amp;H2 + &amp;H10 = &amp;H13.
    ''' </summary>
    Private Const U_FLAGZ As Integer = SWP_NOSIZE + SWP_NOMOVE + SWP_NOACTIVATE

    Private Const GW_OWNER As Integer = 4

    Private Const SW_HIDE As Integer = 0
    Private Const SW_MAXIMIZE As Integer = 3
    Private Const SW_MINIMIZE As Integer = 6
    Private Const SW_RESTORE As Integer = 9
    Private Const SW_SHOW As Integer = 5
    Private Const SW_SHOWMAXIMIZED As Integer = 3
    Private Const SW_SHOWMINIMIZED As Integer = 2
    Private Const SW_SHOWMINNOACTIVE As Integer = 7
    Private Const SW_SHOWNA As Integer = 8
    Private Const SW_SHOWNOACTIVATE As Integer = 4
    Private Const SW_SHOWNORMAL As Integer = 1

    Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    ''' <summary>
    ''' Window handles are declared as Integer, so the form's own handle is compared through
    ''' Handle.ToInt32().
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32" (ByVal hWnd As Integer, ByRef lpRect As Form1.RECT) As Integer
    Public Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    Public Declare Function SetForegroundWindow Lib "user32" (ByVal hWnd As Integer) As Boolean
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
    Public Declare Function EndTask Lib "user32" (ByVal hWnd As Integer, ByVal fShutDown As Boolean, ByVal fForce As Boolean) As Boolean
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function BringWindowToTop Lib "user32" (ByVal hWnd As Integer) As Boolean
    Public Declare Function ShowWindow Lib "user32" (ByVal hWnd As Integer, ByVal nCmdShow As Integer) As Boolean
    Public Declare Sub mouse_event Lib "user32" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cbuttons As Integer, ByVal dwExtraInfo As Integer) 'For API access
    Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Long) As Long
    Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Long, ByVal dwNewLong As Long) As Long
    Public Declare Function SetParent Lib "user32" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Long
    Public Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Integer
    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As MouseHookDelegate, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
    Public Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As Form1.MSLLHOOKSTRUCT) As Integer
    Public Declare Function SetWindowRgn Lib "user32" (ByVal hwnd As Integer, ByVal hRgn As Integer, ByVal bRedraw As Boolean) As Integer
    Public Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' ClsClip1 is filled by iResize; its bm and reg then become the form's size, background and
    ''' shape.
    ''' </summary>
    Dim ClsClip1 As Clipping = New Clipping
    ''' <summary>
    ''' True while the mini layout is shown; WndProc and Form1_Paint use it to pick which button set
    ''' and drawing to use.
    ''' </summary>
    Dim MiniMode As Boolean
    ''' <summary>
    ''' Cleared while the form shows its inactive look, so hover handlers leave the inactive images
    ''' in place.
    ''' </summary>
    Dim iEnabled As Boolean
    Dim PlayerHandle As Integer
    ''' <summary>
    ''' eX and eY hold the cursor offset inside the form at the left press, kept constant while
    ''' dragging; MouseHandle is the installed hook.
    ''' </summary>
    Dim eX As Integer, eY As Integer, MouseHandle As Integer
    ''' <summary>
    ''' r is the player window's last read rectangle; Resized is the timer's previous sample,
    ''' compared against r to detect a width change.
    ''' </summary>
    Dim r As Form1.RECT, Resized As Form1.RECT
    Dim iTunesPath As String

    Public Structure MSLLHOOKSTRUCT
        Private pt As Point
        Private mouseData As Integer
        Private flags As Integer
        Private time As Integer
        Private dwExtraInfo As Integer
    End Structure
    Delegate Function MouseHookDelegate(ByVal Code As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer
    ''' <summary>
    ''' Keeping the hook delegate in a field keeps it referenced for as long as the form lives,
    ''' since native code holds only a pointer to it.
    ''' </summary>
    <MarshalAs(UnmanagedType.FunctionPtr)> _
    Dim callback As MouseHookDelegate = AddressOf MouseCallback
    ''' <summary>
    ''' Eleven slots, index 0 unused: 1-3 close (normal, hover, pressed), 4-6 minimize, 7-9
    ''' maximize, 10 the inactive box.
    ''' </summary>
    Dim CaptionBoxes(10) As Bitmap, MiniBoxes(10) As Bitmap
    Public CaptionSize As Integer = GetSystemMetrics(SM_CYCAPTION), BorderSize As Integer = GetSystemMetrics(SM_CXDLGFRAME)

    ''' <summary>
    ''' iTunesPath must be set before InitializeBoxes runs, because every bitmap path is built from
    ''' it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' If the key is absent, OpenSubKey returns Nothing and the chained GetValue throws, so
        ' construction fails.
        With Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Apple Computer, Inc.\iPod\RegisteredApps\4", False).GetValue("path")
            ' Drops the last 11 characters of the stored value; for a 40-character value the first
            ' 29 are kept as the base folder holding "\skin\".
            iTunesPath = .Substring(0, .Length - 11)
        End With
        InitializeBoxes(CaptionBoxes, "close", "min", "max", "")
        InitializeBoxes(MiniBoxes, "close", "min", "max", "mini_")
        ' Starts with the normal images: slots 1, 4 and 7.
        CloseBox.Image = CaptionBoxes(1) : MinBox.Image = CaptionBoxes(4) : MaxBox.Image = CaptionBoxes(7)
    End Sub

    ''' <summary>
    ''' Runs for every mouse event on the desktop while the hook is installed. On a move it redraws
    ''' the title text and moves only the player window; the form is re-anchored elsewhere. A
    ''' left-button release removes the hook.
    ''' </summary>
    Public Function MouseCallback(ByVal Code As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer
        If wParam = WM_LBUTTONUP Then UnhookWindowsHookEx(MouseHandle)

        If wParam = WM_MOUSEMOVE Then
            Using g As Graphics = Me.CreateGraphics, BmpText As Image = Bitmap.FromFile(iTunesPath & "\skin\Text.bmp")
                ' Centers the text: with a player 801 wide and text 120 wide, CInt(400.5) rounds
                ' to even giving 400, minus 60, so x = 340 at y = 6.
                g.DrawImage(BmpText, CInt((r.Right - r.Left) / 2) - CInt(BmpText.Width / 2), 6, BmpText.Width, BmpText.Height)
            End Using
            ' Keeps the press offset: cursor at (500, 300) with eX = 40, eY = 10 puts the player
            ' at (460, 290); SWP_NOSIZE makes the zero size ignored.
            SetWindowPos(PlayerHandle, HWND_NOTOPMOST, Cursor.Position.X - eX, Cursor.Position.Y - eY, 0, 0, SWP_NOSIZE)
        End If

        Return CallNextHookEx(MouseHandle, Code, wParam, lParam)
    End Function

    Private Sub Form1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.Button = MouseButtons.Left Then
            eX = e.X : eY = e.Y
            ' Thread id 0 makes the low-level hook global, so moves keep arriving after the cursor
            ' leaves the form.
            MouseHandle = SetWindowsHookEx(WH_MOUSE_LL, callback, Marshal.GetHINSTANCE(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0)).ToInt32(), 0)
        End If
    End Sub
    Private Sub Form1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        ' Removes the hook on release over the form as well, besides the release check in
        ' MouseCallback.
        UnhookWindowsHookEx(MouseHandle)
    End Sub

    ''' <summary>
    ''' Hovering any box highlights all three together.
    ''' </summary>
    Private Sub Boxes_Over(ByVal sender As Object, ByVal e As System.EventArgs) Handles MinBox.MouseEnter, MaxBox.MouseEnter, CloseBox.MouseEnter
        If iEnabled = True Then
            CloseBox.Image = CaptionBoxes(2)
            MinBox.Image = CaptionBoxes(5)
            MaxBox.Image = CaptionBoxes(8)
        End If
    End Sub

    Private Sub Boxes_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MinBox.MouseLeave, MaxBox.MouseLeave, CloseBox.MouseLeave
        If iEnabled = True Then
            CloseBox.Image = CaptionBoxes(1)
            MinBox.Image = CaptionBoxes(4)
            MaxBox.Image = CaptionBoxes(7)
        End If
    End Sub

    Private Sub CloseBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CloseBox.MouseDown
        CloseBox.Image = CaptionBoxes(3)
    End Sub

    Private Sub CloseBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles CloseBox.MouseUp
        CloseBox.Image = CaptionBoxes(1)
        ' Asks the player window to close without forcing it.
        EndTask(PlayerHandle, False, False)

    End Sub

    Private Sub MinBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MinBox.MouseDown
        MinBox.Image = CaptionBoxes(6)
    End Sub

    Private Sub MinBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MinBox.MouseUp
        MinBox.Image = CaptionBoxes(4)
        ShowWindow(PlayerHandle, SW_MINIMIZE)
    End Sub

    Private Sub MaxBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MaxBox.MouseDown
        MaxBox.Image = CaptionBoxes(9)
    End Sub

    Private Sub MiniBoxes_Over(ByVal sender As Object, ByVal e As System.EventArgs) Handles MiniClose.MouseEnter, MiniMax.MouseEnter, MiniMin.MouseEnter
        If iEnabled = True Then
            MiniMax.Image = MiniBoxes(8)
            MiniMin.Image = MiniBoxes(5)
            MiniClose.Image = MiniBoxes(2)
        End If
    End Sub

    Private Sub MiniBoxes_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MiniClose.MouseLeave, MiniMax.MouseLeave, MiniMin.MouseLeave
        If iEnabled = True Then
            MiniMax.Image = MiniBoxes(7)
            MiniMin.Image = MiniBoxes(4)
            MiniClose.Image = MiniBoxes(1)
        End If
    End Sub

    Private Sub MiniClose_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniClose.MouseDown
        MiniClose.Image = MiniBoxes(3)
    End Sub

    Private Sub MiniClose_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniClose.MouseUp
        MiniClose.Image = MiniBoxes(1)
        EndTask(PlayerHandle, False, False)
    End Sub

    Private Sub MiniMin_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniMin.MouseDown
        MiniMin.Image = MiniBoxes(6)
    End Sub

    Private Sub MiniMin_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniMin.MouseUp
        MiniMin.Image = MiniBoxes(4)
        ShowWindow(PlayerHandle, SW_MINIMIZE)
    End Sub

    Private Sub MiniMax_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniMax.MouseDown
        MiniMax.Image = MiniBoxes(9)
    End Sub

    ''' <summary>
    ''' Maximizes by clicking on the player itself: with the form anchored at Load's offsets,
    ''' Location.X + BorderSize is r.Left, so the cursor goes 34 px in from the player's right edge
    ''' and 15 px below its top.
    ''' </summary>
    Private Sub MaxBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MaxBox.MouseUp
        MaxBox.Image = CaptionBoxes(7)
        Dim PrevPosition As Point = Cursor.Position
        Cursor.Position = New Point(Me.Location.X + BorderSize + Me.ClientSize.Width - 34, Me.Location.Y + 15 + CaptionSize)
        ' No ABSOLUTE flag and zero deltas, so the synthetic click lands wherever the cursor was
        ' just placed.
        mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0) '  { mouse down }
        mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0) '{ mouse up } 
        ' Gives the click time to be handled before the cursor is put back.
        System.Threading.Thread.Sleep(200)
        Cursor.Position = PrevPosition
        ' Re-reads the rectangle, since the click may have changed the player's size.
        GetWindowRect(PlayerHandle, r)
    End Sub
    Private Sub MiniMax_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MiniMax.MouseUp
        MiniMax.Image = MiniBoxes(7)
        Dim PrevPosition As Point = Cursor.Position
        ' Same click approach for the mini layout: 17 px in from the player's left edge and 35 px
        ' below its top.
        Cursor.Position = New Point(Me.Location.X + BorderSize + 17, Me.Location.Y + CaptionSize + 35)
        mouse_event(MOUSEEVENTF_LEFTDOWN, 0, 0, 0, 0)
        mouse_event(MOUSEEVENTF_LEFTUP, 0, 0, 0, 0)
        System.Threading.Thread.Sleep(200)
        Cursor.Position = PrevPosition
        GetWindowRect(PlayerHandle, r)
    End Sub
    ''' <summary>
    ''' Loads three images per box into consecutive slots from files named Prefix, type, "_" and a
    ''' 1-based index; for example Prefix "mini_", Type2 "min" and i = 2 fill slot 5 from
    ''' "mini_min_2.bmp". A missing file makes Bitmap.FromFile throw.
    ''' </summary>
    Private Sub InitializeBoxes(ByVal bmpArray As Bitmap(), ByVal Type1 As String, ByVal Type2 As String, ByVal Type3 As String, ByVal Prefix As String)
        Dim i As Short = 1, a As Short = 1
        Do
            bmpArray(a) = Bitmap.FromFile(iTunesPath & "\skin\" & Prefix & Type1 & "_" & i & ".bmp")
            i += 1 : a += 1
        Loop While a <= 3
        i = 1 : a = 4
        Do
            bmpArray(a) = Bitmap.FromFile(iTunesPath & "\skin\" & Prefix & Type2 & "_" & i & ".bmp")
            i += 1 : a += 1
        Loop While a <= 6
        i = 1 : a = 7
        Do
            bmpArray(a) = Bitmap.FromFile(iTunesPath & "\skin\" & Prefix & Type3 & "_" & i & ".bmp")
            i += 1 : a += 1
        Loop While a <= 9
        bmpArray(10) = Bitmap.FromFile(iTunesPath & "\skin\" & Prefix & "inactive_box.bmp")
        ' Starts at 1 so slot 0 stays empty; magenta pixels become transparent in all ten images.
        For a = 1 To bmpArray.Length - 1
            bmpArray(a).MakeTransparent(Color.Magenta)
        Next
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without the command-line marker the process exits at once.
        If Not Environment.CommandLine.EndsWith("dll_load") Then
            MsgBox("iTunes Titlebar Skinner has not been loaded by the plugin. Please put the plugin in the Plug-Ins folder and start iTunes normally.", MsgBoxStyle.OkOnly, "Error Loading iTunes Titlebar Skinner")
            End
        End If
        ' Finds the player's top-level window by class name and title.
        PlayerHandle = FindWindow("iTunes", "iTunes")
        GetWindowRect(PlayerHandle, r)
        iEnabled = True
        ' Places the form's origin left of the player's corner by the frame width and above it by
        ' the caption height.
        Location = New Point(r.Left - BorderSize, r.Top - CaptionSize)
        TopMost = True
        iResize()
    End Sub

    ''' <summary>
    ''' Picks the layout by player height: taller than 250 px gives the full strip, otherwise the
    ''' mini one. Both branches set the size, background, region, box visibility and MiniMode
    ''' together.
    ''' </summary>
    Private Sub iResize()
        If (r.Bottom - r.Top > 250) Then
            Using BmpLeft As Image = Bitmap.FromFile(iTunesPath & "\skin\Left.bmp"), BmpRight As Image = Bitmap.FromFile(iTunesPath & "\skin\Right.bmp")
                ' Middle width is the player width minus both end caps: 800 - 20 - 70 = 710.
                ClsClip1.iTunesScan(iTunesPath & "\skin\Left.bmp", iTunesPath & "\skin\Right.bmp", ((r.Right - r.Left) - BmpLeft.Width) - BmpRight.Width, CaptionSize, BorderSize)
            End Using
            Me.ClientSize = ClsClip1.bm.Size
            Me.BackgroundImage = ClsClip1.bm : Me.Region = ClsClip1.reg
            CloseBox.Visible = True : MinBox.Visible = True : MaxBox.Visible = True
            MiniMax.Visible = False : MiniMin.Visible = False : MiniClose.Visible = False
            MiniMode = False
        Else
            ClsClip1.baseScanBitmap(iTunesPath & "\skin\miniTunes.bmp", CaptionSize, BorderSize)
            Me.ClientSize = ClsClip1.bm.Size : Me.BackgroundImage = ClsClip1.bm : Me.Region = ClsClip1.reg.Clone
            CloseBox.Visible = False : MinBox.Visible = False : MaxBox.Visible = False
            MiniMax.Visible = True : MiniMin.Visible = True : MiniClose.Visible = True
            MiniMode = True
        End If
    End Sub

    ''' <summary>
    ''' Closing this form also asks the player to close.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        EndTask(PlayerHandle, False, False)
    End Sub
    ''' <summary>
    ''' Polls the player rectangle; the first tick only seeds Resized, because its width is still
    ''' zero.
    ''' </summary>
    Private Sub ResizeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ResizeTimer.Elapsed
        GetWindowRect(PlayerHandle, r)
        ' Only a width change rebuilds the layout; a height change with the same width leaves the
        ' current layout.
        If Resized.Right - Resized.Left <> 0 And (r.Right - r.Left <> Resized.Right - Resized.Left) Then
            iResize()
        End If
        Resized = r
    End Sub

    ''' <summary>
    ''' Custom message numbers are handled here and, except 2002, return without reaching the base
    ''' handler.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = 2003 Then
            GetWindowRect(PlayerHandle, r)
            ' Re-anchors the form at the same offsets as Load.
            Me.Location = New Point(r.Left - BorderSize, r.Top - CaptionSize)
            Exit Sub
        ElseIf m.Msg = 2008 Then
            ' Captured before TopMost is dropped so that window can be raised again afterwards.
            Dim Foreground As Integer = GetForegroundWindow()
            If MiniMode = True Then
                MiniClose.Image = MiniBoxes(10) : MiniMin.Image = MiniBoxes(10) : MiniMax.Image = MiniBoxes(10)
            Else
                CloseBox.Image = CaptionBoxes(10) : MinBox.Image = CaptionBoxes(10) : MaxBox.Image = CaptionBoxes(10)
                Using g As Graphics = Me.CreateGraphics, BmpInactive As Image = Bitmap.FromFile(iTunesPath & "\skin\Text_Inactive.bmp"), BmpText As Image = Bitmap.FromFile(iTunesPath & "\skin\Text.bmp")
                    ' The inactive text is scaled to the active text's size and centered by the
                    ' same formula.
                    g.DrawImage(BmpInactive, CInt((r.Right - r.Left) / 2) - CInt(BmpText.Width / 2), 6, BmpText.Width, BmpText.Height)
                End Using
            End If
            iEnabled = False : TopMost = False
            BringWindowToTop(Foreground)
            Exit Sub
        ElseIf m.Msg = 2002 Then
            End
        ElseIf m.Msg = 2006 Then
            If MiniMode = True Then
                MiniClose.Image = MiniBoxes(1) : MiniMin.Image = MiniBoxes(4) : MiniMax.Image = MiniBoxes(7)
            Else
                CloseBox.Image = CaptionBoxes(1) : MinBox.Image = CaptionBoxes(4) : MaxBox.Image = CaptionBoxes(7)
            End If
            ' Restores the normal button images and puts the form back on top.
            iEnabled = True : TopMost = True
            Exit Sub
        ElseIf m.Msg = WM_KILLFOCUS Then
        ElseIf m.Msg = WM_ACTIVATE Then
            ' If this form took the foreground instead of the player, foreground is handed back to
            ' the player.
            If GetForegroundWindow() <> PlayerHandle And GetForegroundWindow() = Me.Handle.ToInt32() Then SetForegroundWindow(PlayerHandle)
        End If
        MyBase.WndProc(m)
    End Sub


    Private Sub Form1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        If MiniMode = False Then
            Using BmpMiddle As Image = Bitmap.FromFile(iTunesPath & "\skin\Middle.bmp"), BmpLeft As Image = Bitmap.FromFile(iTunesPath & "\skin\Left.bmp"), BmpRight As Image = Bitmap.FromFile(iTunesPath & "\skin\Right.bmp"), BmpText As Image = Bitmap.FromFile(iTunesPath & "\skin\Text.bmp")
                ' Stretches the middle bitmap from x = 9 to the same computed middle width iResize
                ' uses.
                e.Graphics.DrawImage(BmpMiddle, 9, 0, ((r.Right - r.Left) - BmpLeft.Width) - BmpRight.Width, BmpMiddle.Height)
                e.Graphics.DrawImage(BmpText, CInt((r.Right - r.Left) / 2) - CInt(BmpText.Width / 2), 6, BmpText.Width, BmpText.Height)
            End Using
        End If
        ' Painting can leave this form in the foreground, so it is handed back to the player.
        If Me.Handle.ToInt32() = GetForegroundWindow() Then SetForegroundWindow(PlayerHandle)
    End Sub
End Class
