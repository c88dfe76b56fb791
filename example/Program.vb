''' <summary>
''' A short caller of lorsaRel: lists the device's processes, then shows the window that has the
''' title given as the argument, brings it to the front, and reads the device's power and uptime.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        If args.Length <> 1 Then
            Console.WriteLine("usage: mono lorsaDemo.exe ""<window title>""")
            Return
        End If
        Using device As New lorsaRel.lorsaRel
            For Each name As String In device.GetProcesses()
                Console.WriteLine("process {0,6}  {1}", lorsaRel.lorsaRel.GetProcessHandle(name), name)
            Next
            Dim hWnd As Integer = device.GetWindowHandle("NULL", args(0))
            If hWnd = 0 Then
                Console.WriteLine("no window has the title ""{0}""", args(0))
                Return
            End If
            Dim r() As Integer = device.GetWindowRect(hWnd)
            Console.WriteLine("window {0}: class {1}, text ""{2}"", rect ({3},{4})-({5},{6}), parent {7}", _
                hWnd, device.GetClassName(hWnd, 256), device.GetWindowText(hWnd, 256), r(0), r(1), r(2), r(3), device.GetParent(hWnd))
            device.BringWindowToFront(args(0))
            Console.WriteLine("active window {0}", device.GetActiveWindowHandle())
            Console.WriteLine("AC line {0}, battery {1}%, up {2} ms", _
                device.GetACLineStatus(), device.GetBatteryLifePercent(), device.GetTickCount())
        End Using
    End Sub
End Module
