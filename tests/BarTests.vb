''' <summary>
''' Drives the real program, started by stubs/start on the test run's display, with the pointer
''' through xdotool, and reads the screen. The player opens at (100, 60), 800 x 600, so the bar's
''' client area starts there too.
''' </summary>
Public Class BarTests
    Implements IDisposable

    Declare Function FindWindowA Lib "user32" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Declare Function GetWindowRect Lib "user32" (ByVal hWnd As Integer, ByRef lpRect As iTunesLd.Form1.RECT) As Integer
    Declare Function EndTask Lib "user32" (ByVal hWnd As Integer, ByVal fShutDown As Boolean, ByVal fForce As Boolean) As Boolean

    Private Shared ReadOnly Normal As Color = Color.FromArgb(0, 160, 0), Hover As Color = Color.FromArgb(0, 0, 200)
    Private Shared ReadOnly Pressed As Color = Color.FromArgb(200, 0, 0), Inactive As Color = Color.FromArgb(128, 128, 128)
    Private Shared ReadOnly Text As Color = Color.FromArgb(255, 255, 255)
    ' Client points inside the caption boxes (close, min, max) and the mini boxes (max, min, close).
    Private Shared ReadOnly Boxes() As Point = {New Point(14, 12), New Point(35, 12), New Point(56, 12)}
    Private Shared ReadOnly MiniBoxes() As Point = {New Point(12, 13), New Point(12, 30), New Point(12, 47)}
    Private Const Left As Integer = 100, Top As Integer = 60
    Private program As Process

    Private Shared Function Sh(ByVal command As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", "-c """ & command & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(15)
        Do Until condition()
            If Now > limit Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ' Starts stubs/start in a session of its own, so that Dispose can end the player and the bar together.
    Private Sub Start(Optional ByVal arguments As String = "")
        Sh("xdotool mousemove 1000 900")
        Dim root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        program = Process.Start("bash", "-c ""exec setsid '" & root & "/stubs/start' " & arguments & " > /dev/null 2>&1""")
    End Sub

    Private Sub StartAndWaitForTheBar()
        Start()
        Assert.True(Show(Boxes, Normal), "the bar did not come up with the caption boxes in image 1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Sh("xdotool mouseup 1; kill -TERM -- -" & program.Id & " 2> /dev/null; pkill -x xev; true")
        Ended()
    End Sub

    Private Shared Function Player() As Rectangle
        Dim r As iTunesLd.Form1.RECT
        If GetWindowRect(FindWindowA("iTunes", "iTunes"), r) = 0 Then Return Rectangle.Empty
        Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
    End Function

    ' The bar's client window, as xwininfo lists it under the other top-level window titled iTunes.
    Private Shared Function BarClient(Optional ByRef id As String = Nothing) As Rectangle
        Dim m As Match = Regex.Match(Sh("xwininfo -root -tree"), """iTunes"": \(\).*\n\s+1 child:\n\s+(0x\w+) .*?(\d+)x(\d+)\S+\s+\+(-?\d+)\+(-?\d+)")
        If Not m.Success Then Return Rectangle.Empty
        id = m.Groups(1).Value
        Return New Rectangle(CInt(m.Groups(4).Value), CInt(m.Groups(5).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value))
    End Function

    ' The bar's own top-level window: the other one titled iTunes.
    Private Shared Function BarFrame() As String
        Return Sh("xdotool search --name '^iTunes$' | grep -v " & FindWindowA("iTunes", "iTunes")).Trim()
    End Function

    Private Shared Function Pixel(ByVal x As Integer, ByVal y As Integer) As Color
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            g.CopyFromScreen(x, y, 0, 0, New Size(1, 1))
            Return bmp.GetPixel(0, 0)
        End Using
    End Function

    Private Shared Function Client(ByVal bar As Rectangle, ByVal x As Integer, ByVal y As Integer) As Color
        Return Pixel(bar.X + x, bar.Y + y)
    End Function

    Private Shared Function Show(ByVal points() As Point, ByVal look As Color) As Boolean
        Return WaitFor(Function() Array.TrueForAll(points, Function(p) Client(BarClient(), p.X, p.Y) = look))
    End Function

    Private Shared Sub Pointer(ByVal action As String, ByVal p As Point)
        Sh("xdotool mousemove " & Left + p.X & " " & Top + p.Y & " " & action)
    End Sub

    ' No process of the started session, player or bar, is left.
    Private Function Ended() As Boolean
        Return WaitFor(Function() Sh("pgrep -s " & program.Id) = "")
    End Function

    <Fact>
    Public Sub Starts_WithItsClientAreaOnThePlayersTopLeft_AsWideAsThePlayer_InTheFullLayout()
        StartAndWaitForTheBar()
        Assert.Equal(New Rectangle(Left, Top, 800, 600), Player())
        Assert.Equal(New Rectangle(Left, Top, 800, 22), BarClient())
    End Sub

    <Fact>
    Public Sub WithoutDllLoad_ShowsTheErrorMessage_AndEndsOnceItIsAnswered()
        Start("--without-player")
        Assert.True(WaitFor(Function() Sh("xdotool search --name 'Error Loading iTunes Titlebar Skinner'") <> ""))
        ' Answered with a click on OK, again while the box is up, as a click before it is ready is lost.
        Assert.True(WaitFor(Function() Sh("xdotool search --name 'Error Loading iTunes Titlebar Skinner' mousemove --window %1 240 66 click 1; sleep 0.3; pgrep -s " & program.Id) = ""))
    End Sub

    <Fact>
    Public Sub Drag_MovesThePlayerByThePointersTravel_TheBarFollows_AndReleaseEndsIt()
        StartAndWaitForTheBar()
        Pointer("mousedown 1", New Point(300, 10))
        Pointer("", New Point(320, 20))
        Pointer("", New Point(350, 40))
        Assert.True(WaitFor(Function() Player().Location = New Point(Left + 50, Top + 30)))
        Assert.True(WaitFor(Function() BarClient().Location = Player().Location))
        Sh("xdotool mouseup 1")
        Threading.Thread.Sleep(200)
        Pointer("", New Point(400, 100))
        Threading.Thread.Sleep(300)
        Assert.Equal(New Point(Left + 50, Top + 30), Player().Location)
    End Sub

    ' The bar's resident memory in KB, as ps reads it.
    Private Function Memory() As Integer
        Return CInt(Sh("ps -o rss= -p $(pgrep -x -s " & program.Id & " mono)"))
    End Function

    ' Each move draws the title and repaints the moved bar. Freed, what they load leaves about 0.1 MB
    ' over 600 moves; kept, 4 MB from the title or 8 MB from the repaints. 100 moves warm up first.
    <Fact>
    Public Sub LongDrag_FreesTheImagesAndGraphicsItDrawsWith()
        StartAndWaitForTheBar()
        Dim before As Integer, steps As String = " mousemove " & Left + 300 & " " & Top + 10 & " mousedown 1"
        For i As Integer = 1 To 700
            If i = 100 Then Sh("xdotool" & steps) : before = Memory() : steps = ""
            steps &= " mousemove " & Left + 300 + i Mod 40 & " " & Top + 10 + i Mod 20 & " sleep 0.015"
        Next
        Sh("xdotool" & steps & " mouseup 1")
        Dim grown As Integer = Memory() - before
        Assert.True(grown < 1500, grown & " KB more")
    End Sub

    ' Over one box all show image 2, off them image 1; the close box pressed shows image 3, and
    ' released it closes the player, whose plug-in then ends the bar.
    Private Sub AssertLooks_AndCloseEndsThePlayerAndTheBar(ByVal points() As Point, ByVal over As Point, ByVal away As Point, ByVal close As Point)
        Pointer("", over)
        Assert.True(Show(points, Hover))
        Pointer("", away)
        Assert.True(Show(points, Normal))
        Pointer("mousedown 1", close)
        Assert.True(Show({close}, Pressed))
        Sh("xdotool mouseup 1")
        Assert.True(WaitFor(Function() FindWindowA("iTunes", "iTunes") = 0))
        Assert.True(Ended())
    End Sub

    <Fact>
    Public Sub CaptionBoxes_ShowHoverAndPressedImages_AndCloseEndsThePlayerAndTheBar()
        StartAndWaitForTheBar()
        AssertLooks_AndCloseEndsThePlayerAndTheBar(Boxes, Boxes(1), New Point(300, 10), Boxes(0))
    End Sub

    <Fact>
    Public Sub MiniBoxes_ShowHoverAndPressedImages_AndMiniCloseEndsThePlayerAndTheBar()
        StartAndWaitForTheBar()
        ' The player's own zoom control, at (width - 34, 15) above the bar.
        Pointer("click 1", New Point(766, 15))
        Assert.True(Show(MiniBoxes, Normal))
        AssertLooks_AndCloseEndsThePlayerAndTheBar(MiniBoxes, MiniBoxes(0), New Point(100, 300), MiniBoxes(2))
    End Sub

    <Fact>
    Public Sub MinimizeBoxes_MinimizeThePlayer()
        StartAndWaitForTheBar()
        Dim player As Integer = FindWindowA("iTunes", "iTunes")
        Pointer("click 1", Boxes(1))
        Assert.True(WaitFor(Function() Sh("xwininfo -id " & player).Contains("IsUnMapped")))
        Sh("xdotool windowmap " & player)
        Pointer("click 1", New Point(766, 15))
        Assert.True(Show(MiniBoxes, Normal))
        Pointer("click 1", MiniBoxes(1))
        Assert.True(WaitFor(Function() Sh("xwininfo -id " & player).Contains("IsUnMapped")))
    End Sub

    <Fact>
    Public Sub MaximizeBoxes_ClickThePlayersZoom_AndTheBarSwitchesLayout()
        StartAndWaitForTheBar()
        Pointer("click 1", Boxes(2))
        Assert.True(WaitFor(Function() Player().Size = New Size(300, 90)))
        Assert.True(WaitFor(Function() BarClient() = New Rectangle(Left, Top, 24, 56)))
        Assert.True(Show(MiniBoxes, Normal))
        Assert.True(WaitFor(Function() Sh("xdotool getmouselocation").StartsWith("x:" & Left + Boxes(2).X & " y:" & Top + Boxes(2).Y & " ")))
        Pointer("click 1", MiniBoxes(0))
        Assert.True(WaitFor(Function() Player().Size = New Size(800, 600)))
        Assert.True(WaitFor(Function() BarClient() = New Rectangle(Left, Top, 800, 22)))
        ' The caption boxes come back under the pointer.
        Assert.True(Show(Boxes, Hover))
    End Sub

    <Fact>
    Public Sub PlayerResized_TheBarIsRebuiltToTheNewWidth()
        StartAndWaitForTheBar()
        Sh("xdotool windowsize " & FindWindowA("iTunes", "iTunes") & " 600 600")
        Assert.True(WaitFor(Function() BarClient() = New Rectangle(Left, Top, 600, 22)))
    End Sub

    <Fact>
    Public Sub PlayerDeactivated_ShowsTheInactiveLook_RaisesTheNewFocus_AndActivatedRestoresIt()
        StartAndWaitForTheBar()
        Dim player As Integer = FindWindowA("iTunes", "iTunes")
        ' A third window, below the bar, takes the focus from the player.
        Sh("xdotool windowfocus --sync " & player & "; (xev -geometry 60x60+700+40 > /dev/null &); xdotool search --sync --name 'Event Tester'; xdotool windowraise " & BarFrame())
        Dim other As String = Sh("xdotool search --name 'Event Tester'").Trim()
        Sh("xdotool windowfocus " & other)
        Assert.True(Show(Boxes, Inactive))
        ' The title drawn from Text_Inactive.bmp, centred: 400 - 30 = 370, 6 down.
        Assert.True(WaitFor(Function() Client(BarClient(), 371, 7) = Color.FromArgb(180, 180, 0)))
        Assert.True(WaitFor(Function()
                                Dim stack As String = Sh("xwininfo -root -children")
                                Return stack.IndexOf("Event Tester") < stack.IndexOf("""iTunes"": ()")
                            End Function))
        Pointer("", Boxes(0))
        Threading.Thread.Sleep(300)
        Assert.True(Show(Boxes, Inactive))
        Sh("xdotool windowfocus " & player)
        Assert.True(Show(Boxes, Normal))
        Pointer("", Boxes(2))
        Assert.True(Show(Boxes, Hover))
    End Sub

    <Fact>
    Public Sub Title_MiddleAcrossTheBar_TextCentredSixDown_RedrawnWhileDragging()
        StartAndWaitForTheBar()
        ' Mono clips Form1_Paint to Form.Region as if it began at the client area, so only the
        ' lowest rows of Middle.bmp show; its stretched edges blend, hence the tolerance.
        Assert.True(WaitFor(Function() Math.Abs(Client(BarClient(), 400, 20).R - 60) < 12))
        Pointer("mousedown 1", New Point(300, 10))
        Pointer("", New Point(310, 12))
        Assert.True(WaitFor(Function() Client(BarClient(), 371, 7) = Text And Client(BarClient(), 428, 17) = Text))
        Assert.NotEqual(Text, Client(BarClient(), 368, 7))
        Assert.NotEqual(Text, Client(BarClient(), 400, 4))
    End Sub

    <Fact>
    Public Sub BarFocused_HandsTheFocusBackToThePlayer()
        StartAndWaitForTheBar()
        Dim bar As String = Nothing
        BarClient(bar)
        Sh("xdotool windowfocus --sync " & bar)
        ' The player covers the bar and the bar is raised again: the repaint hands the focus back.
        Sh("xdotool windowraise " & FindWindowA("iTunes", "iTunes") & " sleep 0.2 windowraise " & BarFrame())
        Assert.True(WaitFor(Function() Sh("xdotool getwindowfocus").Trim() = CStr(FindWindowA("iTunes", "iTunes"))))
    End Sub

    <Fact>
    Public Sub BarClosed_AsksThePlayerToClose()
        StartAndWaitForTheBar()
        Dim bar As String = Nothing
        BarClient(bar)
        EndTask(Convert.ToInt32(bar, 16), False, False)
        Assert.True(WaitFor(Function() FindWindowA("iTunes", "iTunes") = 0))
        Assert.True(Ended())
    End Sub
End Class
