' Test helper for BWMonitorTests: looks at the X display the tests run on (xvfb-run) and acts on it
' as a user does, through libX11 and the XTEST extension: the windows with their names (Mono gives
' each control's X window its text as name), places, colours and window-manager states, mouse
' clicks and key presses.
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Class XWin
    Public Id As IntPtr
    Public Name As String = ""
    Public Bounds As Rectangle   ' on the screen
    Public Children As New List(Of XWin)

    ''' <summary>This window and all shown below it.</summary>
    Public Function All() As List(Of XWin)
        Dim list As New List(Of XWin) From {Me}
        For Each c In Children
            list.AddRange(c.All())
        Next
        Return list
    End Function

    Public Function Named() As List(Of XWin)
        Return All().FindAll(Function(w) w.Name <> "")
    End Function

    ''' <summary>The X client that made the window (the server gives each client a block of 2^21 ids).</summary>
    Public ReadOnly Property Client As Long
        Get
            Return Id.ToInt64() >> 21
        End Get
    End Property
End Class

Public Class XScreen

    Private Const X11 As String = "libX11.so.6"
    <DllImport(X11)> Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr
    End Function
    <DllImport(X11)> Private Shared Function XDefaultRootWindow(d As IntPtr) As IntPtr
    End Function
    <DllImport(X11)> Private Shared Function XDisplayWidth(d As IntPtr, screen As Integer) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XQueryTree(d As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef n As Integer) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XFetchName(d As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XGetWindowAttributes(d As IntPtr, w As IntPtr, attrs As IntPtr) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XTranslateCoordinates(d As IntPtr, src As IntPtr, dest As IntPtr, x As Integer, y As Integer, ByRef dx As Integer, ByRef dy As Integer, ByRef child As IntPtr) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XGetImage(d As IntPtr, w As IntPtr, x As Integer, y As Integer, width As UInteger, height As UInteger, planes As ULong, format As Integer) As IntPtr
    End Function
    <DllImport(X11)> Private Shared Function XGetPixel(image As IntPtr, x As Integer, y As Integer) As ULong
    End Function
    <DllImport(X11)> Private Shared Function XDestroyImage(image As IntPtr) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XWarpPointer(d As IntPtr, src As IntPtr, dest As IntPtr, sx As Integer, sy As Integer, sw As UInteger, sh As UInteger, x As Integer, y As Integer) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XKeysymToKeycode(d As IntPtr, keysym As ULong) As Byte
    End Function
    <DllImport(X11)> Private Shared Function XInternAtom(d As IntPtr, name As String, onlyIfExists As Integer) As IntPtr
    End Function
    <DllImport(X11)> Private Shared Function XGetAtomName(d As IntPtr, atom As IntPtr) As IntPtr
    End Function
    <DllImport(X11)> Private Shared Function XGetWindowProperty(d As IntPtr, w As IntPtr, prop As IntPtr, offset As IntPtr, length As IntPtr, delete As Integer, type As IntPtr, ByRef actualType As IntPtr, ByRef format As Integer, ByRef n As IntPtr, ByRef after As IntPtr, ByRef data As IntPtr) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XSync(d As IntPtr, discard As Integer) As Integer
    End Function
    <DllImport(X11)> Private Shared Function XFree(p As IntPtr) As Integer
    End Function
    Private Delegate Function ErrorHandler(d As IntPtr, e As IntPtr) As Integer
    <DllImport(X11)> Private Shared Function XSetErrorHandler(h As ErrorHandler) As IntPtr
    End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeButtonEvent(d As IntPtr, button As UInteger, press As Integer, delay As ULong) As Integer
    End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeKeyEvent(d As IntPtr, keycode As UInteger, press As Integer, delay As ULong) As Integer
    End Function

    Public Const Escape As ULong = &HFF1B
    ' Windows may go away while they are looked at: such errors are ignored instead of ending the process.
    Private Shared ReadOnly IgnoreErrors As ErrorHandler = Function(d, e) 0
    ' One connection for the whole run: Xvfb resets when its last client leaves and refuses connections meanwhile.
    Private Shared ReadOnly display As IntPtr = Open()
    Private Shared ReadOnly root As IntPtr = XDefaultRootWindow(display)

    Private Shared Function Open() As IntPtr
        For i = 1 To 50
            Dim d = XOpenDisplay(IntPtr.Zero)
            If d <> IntPtr.Zero Then
                XSetErrorHandler(IgnoreErrors)
                Return d
            End If
            Threading.Thread.Sleep(100)
        Next
        Throw New InvalidOperationException("no X display (run the tests under xvfb-run)")
    End Function

    Public ReadOnly Property ScreenWidth As Integer
        Get
            Return XDisplayWidth(display, 0)
        End Get
    End Property

    ''' <summary>The shown top-level windows with everything shown below them.</summary>
    Public Function TopLevels() As List(Of XWin)
        XSync(display, 0)
        Return Tree(root, True).Children
    End Function

    Private Function Tree(w As IntPtr, isRoot As Boolean) As XWin
        Dim win As New XWin With {.Id = w}
        If Not isRoot Then
            Dim attrs = Marshal.AllocHGlobal(256)
            Try
                ' map_state (offset 92 in XWindowAttributes) must be IsViewable (2)
                If XGetWindowAttributes(display, w, attrs) = 0 OrElse Marshal.ReadInt32(attrs, 92) <> 2 Then Return Nothing
                Dim x, y As Integer, child As IntPtr
                XTranslateCoordinates(display, w, root, 0, 0, x, y, child)
                win.Bounds = New Rectangle(x, y, Marshal.ReadInt32(attrs, 8), Marshal.ReadInt32(attrs, 12))
            Finally
                Marshal.FreeHGlobal(attrs)
            End Try
            Dim p As IntPtr
            If XFetchName(display, w, p) <> 0 AndAlso p <> IntPtr.Zero Then
                win.Name = Marshal.PtrToStringAnsi(p)
                XFree(p)
            End If
        End If
        Dim r, parent, list As IntPtr, n As Integer
        If XQueryTree(display, w, r, parent, list, n) <> 0 Then
            For i = 0 To n - 1
                Dim c = Tree(Marshal.ReadIntPtr(list, i * IntPtr.Size), False)
                If c IsNot Nothing Then win.Children.Add(c)
            Next
            If list <> IntPtr.Zero Then XFree(list)
        End If
        Return win
    End Function

    ''' <summary>Waits for a shown top-level window that holds a shown window named <paramref name="inner"/>.</summary>
    Public Function WaitFor(inner As String, Optional seconds As Integer = 30) As XWin
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            Dim t = TopLevels().Find(Function(w) w.Named().Exists(Function(c) c.Name = inner))
            If t IsNot Nothing Then Return t
            If Date.Now > until Then Throw New TimeoutException("no window shows """ & inner & """")
            Threading.Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>Whether a window manager runs: some client redirects the root (all_event_masks, at offset 96).</summary>
    Public Function WindowManagerRuns() As Boolean
        Dim attrs = Marshal.AllocHGlobal(256)
        XGetWindowAttributes(display, root, attrs)
        WindowManagerRuns = (Marshal.ReadInt64(attrs, 96) And (1L << 20)) <> 0
        Marshal.FreeHGlobal(attrs)
    End Function

    ''' <summary>Waits for a message box with the given button, in its frame if a window manager runs (framing unmaps it a moment
    ''' and gives it a new top-level), clicks the button as a user answers it and waits for the button to go.</summary>
    Public Sub Answer(button As String, Optional seconds As Integer = 30)
        Dim until = Date.Now.AddSeconds(seconds)
        Dim b As XWin
        Do
            Dim box = WaitFor(button, seconds)
            b = box.Named().Find(Function(w) w.Name = button)
            If box.Client <> b.Client OrElse Not WindowManagerRuns() Then Exit Do
            If Date.Now > until Then Throw New TimeoutException("""" & button & """ shows in no frame")
            Threading.Thread.Sleep(100)
        Loop
        Click(b.Bounds)
        Do While TopLevels().Exists(Function(t) t.All().Exists(Function(w) w.Id = b.Id))
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The atoms a window property holds (such as _NET_WM_STATE); the root window's when w is Nothing.</summary>
    Public Function Atoms(w As XWin, prop As String) As List(Of String)
        Dim type, n, after, data As IntPtr, format As Integer
        Dim list As New List(Of String)
        XGetWindowProperty(display, If(w Is Nothing, root, w.Id), XInternAtom(display, prop, 0), IntPtr.Zero, New IntPtr(1024), 0, IntPtr.Zero, type, format, n, after, data)
        If data = IntPtr.Zero Then Return list
        For i = 0 To n.ToInt32() - 1
            Dim a = XGetAtomName(display, Marshal.ReadIntPtr(data, i * IntPtr.Size))
            list.Add(Marshal.PtrToStringAnsi(a))
            XFree(a)
        Next
        XFree(data)
        Return list
    End Function

    ''' <summary>The small window an application docks in another client's window: its tray icon.</summary>
    Public Function TrayIcon(app As XWin) As XWin
        For Each t In TopLevels()
            Dim icon = t.All().Find(Function(w) t.Client <> app.Client AndAlso w.Client = app.Client AndAlso w.Bounds.Width <= 48 AndAlso w.Bounds.Height <= 48)
            If icon IsNot Nothing Then Return icon
        Next
        Throw New InvalidOperationException("no tray icon")
    End Function

    Public Function Pixel(x As Integer, y As Integer) As Color
        XSync(display, 0)
        Dim img = XGetImage(display, root, x, y, 1, 1, ULong.MaxValue, 2)
        Dim p = XGetPixel(img, 0, 0)
        XDestroyImage(img)
        Return Color.FromArgb(CInt((p >> 16) And &HFF), CInt((p >> 8) And &HFF), CInt(p And &HFF))
    End Function

    Public Sub Click(x As Integer, y As Integer, Optional times As Integer = 1, Optional button As UInteger = 1)
        XWarpPointer(display, IntPtr.Zero, root, 0, 0, 0, 0, x, y)
        For i = 1 To times
            XTestFakeButtonEvent(display, button, 1, 0)
            XTestFakeButtonEvent(display, button, 0, 0)
            XSync(display, 0)
        Next
    End Sub

    Public Sub Click(r As Rectangle, Optional times As Integer = 1, Optional button As UInteger = 1)
        Click(r.X + r.Width \ 2, r.Y + r.Height \ 2, times, button)
    End Sub

    ''' <summary>Presses a key with the pointer over a window.</summary>
    Public Sub Key(over As Rectangle, keysym As ULong)
        XWarpPointer(display, IntPtr.Zero, root, 0, 0, 0, 0, over.X + over.Width \ 2, over.Y + over.Height \ 2)
        Dim code = XKeysymToKeycode(display, keysym)
        XTestFakeKeyEvent(display, code, 1, 0)
        XTestFakeKeyEvent(display, code, 0, 0)
        XSync(display, 0)
    End Sub
End Class
