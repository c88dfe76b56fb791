''' <summary>
''' What lorsaRel does, called as a caller would, on the sample device (stubs/coredll/device.txt):
''' processes NK.EXE 1, device.exe 35, shell32.exe 42, RobotPanel.exe 77; top-level windows 100
''' HHTaskBar, 200 RobotMain "Robot Panel" (children 201 "Start", 202 "Stop" hidden), 300 Desktop;
''' modules 4096 lorsaDemo.exe, 8192 coredll.dll; AC line 1, battery 87. Each test starts on a
''' device soft-reset back to that file.
''' </summary>
Public Class LorsaRelTests
    Implements System.IDisposable

    ''' <summary>
    ''' Message number posted by the close tests below; posting it destroys the target window, and
    ''' the asserts show that closing a parent also takes its children.
    ''' </summary>
    Const WM_CLOSE = &H10
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own device object, which
    ''' the constructor resets and Dispose releases.
    ''' </summary>
    Private ReadOnly l As New lorsaRel.lorsaRel

    Public Sub New()
        ' Resetting here means processes killed or windows closed by one test never leak into the
        ' next, whatever order xUnit runs them in.
        l.SoftReset()
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        l.Dispose()
    End Sub

    <Fact>
    Public Sub ListsTheProcesses()
        Assert.Equal(New String() {"NK.EXE", "device.exe", "shell32.exe", "RobotPanel.exe"}, l.GetProcesses())
    End Sub

    <Fact>
    Public Sub FindsAProcessIdByNameWithoutPathExtensionOrCase()
        ' GetProcessHandle is Shared and matches on the bare name, ignoring directory, extension
        ' and case, so "\Windows\robotpanel.EXE" finds RobotPanel.exe, id 77.
        Assert.Equal(77, lorsaRel.lorsaRel.GetProcessHandle("\Windows\robotpanel.EXE"))
    End Sub

    <Fact>
    Public Sub KillsAProcessByName()
        Assert.True(l.KillProcess("RobotPanel.exe"))
        ' A killed process is gone both from lookup, which gives 0, and from the list, which drops
        ' from 4 names to 3.
        Assert.Equal(0, lorsaRel.lorsaRel.GetProcessHandle("RobotPanel"))
        Assert.Equal(3, l.GetProcesses().Length)
    End Sub

    <Fact>
    Public Sub FindsAWindowByClassAndTitle()
        Assert.Equal(200, l.GetWindowHandle("RobotMain", "Robot Panel"))
        Assert.Equal(300, l.GetWindowHandle("NULL", "Desktop"))
        ' Both class and title must match, with "NULL" as a wildcard, so class "Desktop" with
        ' title "Robot Panel" finds nothing and gives 0.
        Assert.Equal(0, l.GetWindowHandle("Desktop", "Robot Panel"))
    End Sub

    <Fact>
    Public Sub ReadsClassAndTextAndSetsText()
        Assert.Equal("RobotMain", l.GetClassName(200, 64))
        Assert.Equal("Robot Panel", l.GetWindowText(200, 64))
        ' SetWindowText reports success as the string "1", not as a Boolean.
        Assert.Equal("1", l.SetWindowText(200, "Robot Idle"))
        Assert.Equal("Robot Idle", l.GetWindowText(200, 64))
    End Sub

    <Fact>
    Public Sub ReadsAndSetsWindowLongValues()
        ' SetWindowLong returns the value it replaced: 0 when first set, then &H10000000 when
        ' overwritten with 7. Each index is stored apart, so the unset index -20 still reads 0.
        Assert.Equal(0, l.SetWindowLong(200, -16, &H10000000))
        Assert.Equal(&H10000000, l.GetWindowLong(200, -16))
        Assert.Equal(&H10000000, l.SetWindowLong(200, -16, 7))
        Assert.Equal(0, l.GetWindowLong(200, -20))
    End Sub

    <Fact>
    Public Sub MovesSizesAndReordersAWindow()
        ' The rect is left, top, right and bottom, then a fifth value: 5+100=105 and 6+50=56.
        ' Insert-after 1 puts 200 last among its siblings, so it has no next window.
        Assert.Equal(1, l.SetWindowPos(200, 1, 5, 6, 100, 50, 0))
        Assert.Equal(New Integer() {5, 6, 105, 56, 0}, l.GetWindowRect(200))
        Assert.Equal(0, l.GetWindowNext(200))
        ' SWP_NOSIZE keeps the size, SWP_NOZORDER the order.
        l.SetWindowPos(200, 0, 20, 30, 0, 0, 1 Or 4)
        ' With SWP_NOSIZE the 100x50 size from before stays, so the rect becomes 20,30 to 120,80.
        Assert.Equal(New Integer() {20, 30, 120, 80, 0}, l.GetWindowRect(200))
        Assert.Equal(0, l.GetWindowNext(200))
    End Sub

    <Fact>
    Public Sub AsksAboutAWindow()
        Assert.True(l.IsWindow(201))
        Assert.False(l.IsWindow(999))
        Assert.True(l.IsWindowVisible(201))
        Assert.False(l.IsWindowVisible(202))
        Assert.Equal(200, l.GetParent(201))
        Assert.Equal(0, l.GetParent(200))
    End Sub

    <Fact>
    Public Sub ShowsAndHidesAWindow()
        Assert.Equal(0, l.ShowWindow(202, 5))
        Assert.True(l.IsWindowVisible(202))
        ' ShowWindow returns the earlier visibility: 202 was hidden, so 0, and 200 was shown, so
        ' 1. Hiding parent 200 makes child 201 read as hidden too.
        Assert.Equal(1, l.ShowWindow(200, 0))
        Assert.False(l.IsWindowVisible(201))
    End Sub

    <Fact>
    Public Sub WalksTheWindows()
        ' GetWindowFirst gives the top sibling of any window, and the last sibling and a window
        ' with no children give 0.
        Assert.Equal(100, l.GetWindowFirst(300))
        Assert.Equal(200, l.GetWindowNext(100))
        Assert.Equal(0, l.GetWindowNext(300))
        Assert.Equal(201, l.GetWindowChild(200))
        Assert.Equal(202, l.GetWindowNext(201))
        Assert.Equal(0, l.GetWindowChild(201))
    End Sub

    <Fact>
    Public Sub PostsMessagesAndWmCloseClosesTheWindow()
        ' Messages other than WM_CLOSE are accepted without effect. Once 201 is closed, posting to
        ' it fails.
        Assert.True(l.PostMessage(201, &H100, 0, 0))
        Assert.True(l.IsWindow(201))
        Assert.True(l.PostMessage(201, WM_CLOSE, 0, 0))
        Assert.False(l.IsWindow(201))
        Assert.False(l.PostMessage(201, WM_CLOSE, 0, 0))
        ' The plain form finds its window by title, the C form by class; closing 200 also removes
        ' its child 202.
        Assert.True(l.PostMessageToWindow("Robot Panel", WM_CLOSE, 0, 0))
        Assert.False(l.IsWindow(202))
        Assert.True(l.PostMessageToWindowC("Desktop", WM_CLOSE, 0, 0))
        Assert.Equal(0, l.GetWindowHandle("NULL", "Desktop"))
    End Sub

    <Fact>
    Public Sub BringsAWindowToTheFront()
        Assert.Equal(0, l.GetActiveWindowHandle())
        Assert.True(l.BringWindowToFront("Desktop"))
        ' Bringing a window to the front also makes it the top sibling, so the first window after
        ' 100 is now 300.
        Assert.Equal(300, l.GetActiveWindowHandle())
        Assert.Equal(300, l.GetWindowFirst(100))
        Assert.True(l.BringWindowToFrontC("RobotMain"))
        Assert.Equal(200, l.GetActiveWindowHandle())
    End Sub

    <Fact>
    Public Sub GetsAModuleHandle()
        ' "NULL" gives the running program's module, 4096. Module names match without regard to
        ' case.
        Assert.Equal(4096, l.GetModuleHandle("NULL"))
        Assert.Equal(8192, l.GetModuleHandle("COREDLL.dll"))
    End Sub

    <Fact>
    Public Sub SoftResetBringsTheDeviceBackToItsFile()
        l.KillProcess("device")
        l.PostMessage(200, WM_CLOSE, 0, 0)
        l.BringWindowToFront("Desktop")
        ' SoftReset returns 1 and undoes all three changes: process 35 is back, 201 exists again
        ' with its parent, no window is active, and 100 heads the order again.
        Assert.Equal(1, l.SoftReset())
        Assert.Equal(35, lorsaRel.lorsaRel.GetProcessHandle("device"))
        Assert.True(l.IsWindow(201))
        Assert.Equal(0, l.GetActiveWindowHandle())
        Assert.Equal(100, l.GetWindowFirst(300))
    End Sub

    <Fact>
    Public Sub SoundsAMessageBeep()
        Assert.Equal(1, l.MessageBeep(&H40))
    End Sub

    <Fact>
    Public Sub ReadsTheTickCount()
        Dim before As Integer = l.GetTickCount()
        System.Threading.Thread.Sleep(100)
        ' After 100 ms of sleep the difference must be at least 99, which leaves room for timer
        ' rounding, and the upper bound is kept loose.
        Assert.InRange(l.GetTickCount() - before, 99, 10000)
    End Sub

    <Fact>
    Public Sub ReadsThePowerStatus()
        Assert.Equal(1, l.GetACLineStatus())
        Assert.Equal(87, l.GetBatteryLifePercent())
    End Sub

    <Fact>
    Public Sub SwitchesTheInputPanel()
        l.InputPanel = True
        Assert.True(l.InputPanel)
        l.InputPanel = False
        Assert.False(l.InputPanel)
    End Sub

    <Fact>
    Public Sub NamesThatMatchNothingGiveZeroOrFalse()
        Assert.Equal(0, lorsaRel.lorsaRel.GetProcessHandle("NoSuch.exe"))
        Assert.False(l.KillProcess("NoSuch.exe"))
        Assert.Equal(4, l.GetProcesses().Length)
        Assert.Equal(0, l.GetWindowHandle("NULL", "No such"))
        Assert.Equal(0, l.GetModuleHandle("nosuch.dll"))
        Assert.False(l.PostMessageToWindow("No such", WM_CLOSE, 0, 0))
        Assert.False(l.PostMessageToWindowC("NoSuch", WM_CLOSE, 0, 0))
        Assert.False(l.BringWindowToFront("No such"))
        Assert.False(l.BringWindowToFrontC("NoSuch"))
        Assert.Equal(0, l.GetActiveWindowHandle())
    End Sub

    <Fact>
    Public Sub NullInAnyCaseMatchesAny()
        ' "NULL" is a wildcard in any case, for class, title and module alike. With both wildcards
        ' the first top-level window, 100, matches.
        Assert.Equal(100, l.GetWindowHandle("null", "NuLl"))
        Assert.Equal(200, l.GetWindowHandle("RobotMain", "Null"))
        Assert.Equal(4096, l.GetModuleHandle("Null"))
    End Sub

    <Fact>
    Public Sub TextIsCutAtStrLenLessOne()
        ' The length counts a terminating null, so 6 keeps 5 characters, "Robot", and 4 keeps
        ' "Rob". An unknown handle gives an empty string.
        Assert.Equal("Robot", l.GetWindowText(200, 6))
        Assert.Equal("Rob", l.GetClassName(200, 4))
        Assert.Equal("", l.GetWindowText(999, 64))
    End Sub
End Class
