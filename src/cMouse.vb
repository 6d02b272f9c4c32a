' Wraps user32 calls for the cursor, the mouse buttons and a few keys in a COM-visible object.
' Position members work in screen coordinates through GetCursorPos and SetCursorPos, while
' ClientX, ClientY and mouseput measure against the handle stored in Parent, so Parent has to be
' set first. The clip members centre the cursor in a rectangle before ClipCursor confines it, and
' ClipToDesktop or the termination routine widens it again. Button and key queries read
' GetAsyncKeyState twice and test the second result. The Sub and Function members show runtime
' errors through ShowErrorMessage and resume at the next statement, so a failed query returns its
' default value.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
<System.Runtime.InteropServices.ProgId("cMouse_NET.cMouse")> Public Class cMouse

    ''' <summary>
    ''' Index values passed to GetSystemMetrics: 43 asks for the number of mouse buttons, 19 whether
    ''' a mouse is present and 23 whether left and right are swapped.
    ''' </summary>
    Private Const SM_CMOUSEBUTTONS As Short = 43
    Private Const SM_MOUSEPRESENT As Short = 19
    Private Const SM_SWAPBUTTON As Short = 23

    ''' <summary>
    ''' Window handle set through Parent; ClientX, ClientY and mouseput measure against this window,
    ''' and it stays 0 until Parent is assigned.
    ''' </summary>
    Private m_hWnd As Integer

    Private Declare Function SetCursorPos Lib "user32"  (ByVal x As Integer, ByVal y As Integer) As Integer
    Private Declare Function GetCursorPos Lib "user32"  (ByRef lpPoint As POINTAPI) As Integer
    Private Declare Function GetKeyboardState Lib "user32"  (ByRef pbKeyState As Byte) As Integer
    Private Declare Function ScreenToClient Lib "user32"  (ByVal hwnd As Integer, ByRef lpPoint As POINTAPI) As Integer
    Private Declare Function GetSystemMetrics Lib "user32"  (ByVal nIndex As Integer) As Integer
    Private Declare Function ChildWindowFromPoint Lib "user32"  (ByVal hwnd As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
    Private Declare Function ShowCursor Lib "user32"  (ByVal bShow As Integer) As Integer
    ''' <summary>
    ''' The returned Short has its high bit set while the key is down and its low bit set if the key
    ''' was pressed since the previous call.
    ''' </summary>
    Private Declare Function GetAsyncKeyState Lib "user32"  (ByVal vKey As Integer) As Short
    Private Declare Function GetWindowRect Lib "user32"  (ByVal hwnd As Integer, ByRef lpRect As RECT_TYPE) As Integer
    Private Declare Function ClipCursor Lib "user32"  (ByRef lpRect As RECT_TYPE) As Integer
    Private Declare Function GetDesktopWindow Lib "user32"  () As Integer
    Private Declare Function SwapMouseButton Lib "user32"  (ByVal bSwap As Integer) As Integer
    Private Declare Function WindowFromPoint Lib "user32"  (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer

#Region "Types"
    ''' <summary>
    ''' Same layout as the Win32 POINT: two 32-bit coordinates.
    ''' </summary>
    Private Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' Same field order as the Win32 RECT: left, top, right and bottom edges.
    ''' </summary>
    Private Structure RECT_TYPE
        Dim rtLeft As Integer
        Dim rtTop As Integer
        Dim rtRight As Integer
        Dim rtBottom As Integer
    End Structure
#End Region

#Region "Public Properties"
    Public Property Parent() As Integer
        Get
            Parent = m_hWnd
        End Get
        Set(ByVal Value As Integer)
            m_hWnd = Value
        End Set
    End Property

    Public Property CurrentX() As Integer
        Get
            ' Return the current x-coordinate.
            Dim cur As POINTAPI
            Call GetCursorPos(cur)
            CurrentX = cur.x
        End Get
        Set(ByVal Value As Integer)
            ' Set the current x-coordinate.
            Dim cur As POINTAPI
            ' Reading the position first keeps y unchanged, so only the horizontal coordinate
            ' moves.
            Call GetCursorPos(cur)
            cur.x = Value
            Call SetCursorPos(cur.x, cur.y)
        End Set
    End Property

    Public Property CurrentY() As Integer
        Get
            ' Return the current y-coordinate.
            Dim cur As POINTAPI
            Call GetCursorPos(cur)
            CurrentY = cur.y
        End Get
        Set(ByVal Value As Integer)
            ' Set the current y-coordinate.
            Dim cur As POINTAPI
            ' Reading first keeps x unchanged, so only the vertical coordinate moves.
            Call GetCursorPos(cur)
            cur.y = Value
            Call SetCursorPos(cur.x, cur.y)
        End Set
    End Property

    Public ReadOnly Property ClientY() As Integer
        Get
            ' Gets the current client area coordinate.  Negative values indicate a Y-coordinate above the client area. O.W. returns-1
            Dim x, y As Integer, cur As POINTAPI

            Call GetCursorPos(cur)
            ' ScreenToClient turns the screen position into coordinates relative to the client
            ' area of m_hWnd.
            Call ScreenToClient(m_hWnd, cur)

            y = cur.y
            ' Anything above &H7FFF (32767) reads as -1, so a client y of 40000 gives -1 while 120
            ' gives 120 and -15 gives -15.
            If y > &H7FFF Then
                ClientY = -1
            Else
                ClientY = y
            End If

        End Get
    End Property

    Public ReadOnly Property ClientX() As Integer
        Get
            ' Gets the current client area coordinate.  Negative values indicate a X-coordinate to the left area. O.W. returns -1
            Dim x, y As Integer, cur As POINTAPI

            Call GetCursorPos(cur)
            Call ScreenToClient(m_hWnd, cur)

            x = cur.x
            ' Same cut as ClientY: a client x of 32768 or more reads as -1.
            If x > &H7FFF Then
                ClientX = -1
            Else
                ClientX = x
            End If

        End Get
    End Property

    Public Property Visible() As Boolean
        Get
            ' ShowCursor(-1) raises the display counter and returns it, and the next call lowers
            ' it back, leaving the counter as it was. The cursor shows while the counter is 0 or
            ' more, so a returned 1 (counter 0) gives True and a returned 0 (counter -1) gives
            ' False.
            Dim n As Short
            n = ShowCursor(-1)
            Call ShowCursor(0)
            Visible = (n > 0)
        End Get
        Set(ByVal Value As Boolean)
            Dim n As Short

            ' Each loop runs at least once and stops on the returned counter: showing raises it
            ' until it is 1 or more, e.g. -2 goes to -1, 0, 1; hiding lowers it until it is below
            ' 0, e.g. 2 goes to 1, 0, -1.
            If Value = True Then
                n = -1
                Do While n < 1
                    n = ShowCursor(-1)
                Loop
            Else
                n = 1
                Do While n >= 0
                    n = ShowCursor(0)
                Loop
            End If

        End Set
    End Property

#End Region

#Region "Public Functions & subs"

    Public Sub ButtonsSwap()
        On Error GoTo err_Sub

        ' A nonzero argument swaps the primary and secondary buttons for the whole system, not
        ' only this program; ButtonsUnswap passes 0 to restore them.
        Call SwapMouseButton(-1)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub ButtonsSwap", "cMouse.vb")
        Resume Next
    End Sub

    Public Function IsPresent() As Boolean
        On Error GoTo err_Function

        IsPresent = (GetSystemMetrics(SM_MOUSEPRESENT) = 1)

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function IsPresent", "cMouse.vb")
        Resume Next
    End Function

    Public Sub ButtonsUnswap()
        On Error GoTo err_Sub

        Call SwapMouseButton(0)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub ButtonsUnswap", "cMouse.vb")
        Resume Next
    End Sub

    Public Function ButtonsSwapped() As Boolean
        On Error GoTo err_Function

        ButtonsSwapped = (GetSystemMetrics(SM_SWAPBUTTON) = 1)

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function ButtonsSwapped", "cMouse.vb")
        Resume Next
    End Function

    Public Function MouseIsInMyWindow(ByRef myhWnd As Integer, ByRef x As Integer, ByRef y As Integer) As Boolean
        On Error GoTo err_Function

        Dim n As Integer

        ' ChildWindowFromPoint takes x and y in client coordinates of myhWnd and returns myhWnd
        ' itself only when the point is inside it but not over a child, so a point on a child
        ' control or outside the window gives False.
        n = ChildWindowFromPoint(myhWnd, x, y)
        If n = myhWnd Then
            MouseIsInMyWindow = True
        Else
            MouseIsInMyWindow = False
        End If

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function MouseIsInMyWindow", "cMouse.vb")
        Resume Next
    End Function

    Public Function ButtonDownLeft() As Boolean
        On Error GoTo err_Function

        ' GetAsyncKeyState reports physical buttons, so with the system swap on, the logical left
        ' button is read through the right-button key code.
        If ButtonsSwapped() = False Then
            ' The first call clears the "pressed since last call" bit, so the masked second result
            ' is nonzero mainly when the button is down right now.
            Call GetAsyncKeyState(Keys.LButton)
            ButtonDownLeft = (GetAsyncKeyState(Keys.LButton) And &HFFFF) <> 0
        Else
            Call GetAsyncKeyState(Keys.RButton)
            ButtonDownLeft = (GetAsyncKeyState(Keys.RButton) And &HFFFF) <> 0
        End If

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function ButtonDownLeft", "cMouse.vb")
        Resume Next
    End Function

    Public Function ButtonDownMiddle() As Boolean
        On Error GoTo err_Function

        Call GetAsyncKeyState(Keys.MButton)
        ButtonDownMiddle = (GetAsyncKeyState(Keys.MButton) And &HFFFF) <> 0

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function ButtonDownMiddle", "cMouse.vb")
        Resume Next
    End Function

    Public Function ButtonDownRight() As Boolean
        On Error GoTo err_Function

        If ButtonsSwapped() = False Then
            Call GetAsyncKeyState(Keys.RButton)
            ButtonDownRight = (GetAsyncKeyState(Keys.RButton) And &HFFFF) <> 0
        Else
            Call GetAsyncKeyState(Keys.LButton)
            ButtonDownRight = (GetAsyncKeyState(Keys.LButton) And &HFFFF) <> 0
        End If

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function ButtonDownRight", "cMouse.vb")
        Resume Next
    End Function

    Public Sub Move(ByRef x As Integer, ByRef y As Integer)
        On Error GoTo err_Sub

        Call SetCursorPos(x, y)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub Move", "cMouse.vb")
        Resume Next
    End Sub

    Public Sub mouseput(ByRef x As Integer, ByRef y As Integer)
        On Error GoTo err_Sub

        Dim r As RECT_TYPE

        ' GetWindowRect gives the outer window rectangle in screen coordinates, title bar and
        ' border included; with the window at (100, 50), x = 10 and y = 20 put the cursor at (110,
        ' 70).
        Call GetWindowRect(Parent, r)
        Call SetCursorPos(r.rtLeft + x, r.rtTop + y)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub mouseput", "cMouse.vb")
        Resume Next
    End Sub

    Public Sub ClipToControl(ByVal ctl As Object)
        On Error GoTo err_Sub
        ' Confine cursor movement to the supplied control.
        Dim r As RECT_TYPE
        Dim phwnd As Integer

        ' ctl is late bound, so any object exposing an hwnd member works; one without it raises an
        ' error handled by err_Sub.
        phwnd = ctl.hwnd
        Call GetWindowRect(phwnd, r)
        ' The cursor is moved to the rectangle's centre before clipping so it starts inside; the
        ' halves are Doubles rounded back to Integer, so a rectangle from 10 to 31 centres at
        ' 20.5, which rounds to 20.
        Call SetCursorPos(r.rtLeft + (r.rtRight - r.rtLeft) / 2, r.rtTop + (r.rtBottom - r.rtTop) / 2)
        ' The confinement lasts until another ClipCursor call replaces it, such as the one in
        ' ClipToDesktop.
        Call ClipCursor(r)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub ClipToControl", "cMouse.vb")
        Resume Next
    End Sub

    Public Sub ClipToDesktop()
        On Error GoTo err_Sub

        Dim r As RECT_TYPE
        ' Clipping to the desktop window's rectangle widens any confinement set by the other Clip
        ' members.
        Call GetWindowRect(GetDesktopWindow, r)
        Call ClipCursor(r)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub ClipToDesktop", "cMouse.vb")
        Resume Next
    End Sub

    Public Sub ClipToRectangle(ByRef rtLeft As Integer, ByRef Top As Integer, ByRef Width As Integer, ByRef Height As Integer)
        On Error GoTo err_Sub

        Dim r As RECT_TYPE

        r.rtLeft = rtLeft
        r.rtTop = Top
        ' Width and height become right and bottom edges: left 100, top 50, width 200 and height
        ' 100 give (100, 50, 300, 150), and the cursor lands at (200, 100).
        r.rtRight = rtLeft + Width
        r.rtBottom = Top + Height
        Call SetCursorPos(r.rtLeft + (r.rtRight - r.rtLeft) / 2, r.rtTop + (r.rtBottom - r.rtTop) / 2)
        Call ClipCursor(r)

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub ClipToRectangle", "cMouse.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Undoes the state this class can leave behind: clipping goes back to the desktop rectangle
    ''' and the cursor is forced visible, raising the display counter to at least 1.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        On Error GoTo err_Sub

        Call ClipToDesktop()
        Visible = True

        Exit Sub
err_Sub:
        Call ShowErrorMessage(Err.Description, "Sub Class_Terminate_Renamed", "cMouse.vb")
        Resume Next
    End Sub
    Public Function ButtonCount() As Integer
        On Error GoTo err_Function

        ' GetSystemMetrics gives 0 here when no mouse is installed.
        ButtonCount = GetSystemMetrics(SM_CMOUSEBUTTONS)

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function ButtonCount", "cMouse.vb")
        Resume Next
    End Function

    Public Function IsOver() As Integer
        On Error GoTo err_Function

        Dim mpos As POINTAPI
        Call GetCursorPos(mpos)
        ' Returns the handle of the window under the cursor, or 0 when there is none.
        IsOver = WindowFromPoint(mpos.x, mpos.y)

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function IsOver", "cMouse.vb")
        Resume Next
    End Function

    Public Function KeyState(ByRef keyarray() As Byte) As Boolean
        On Error GoTo err_Function

        Dim retval As Integer

        ' The first element of keyarray is handed to GetKeyboardState as its buffer, which the API
        ' fills with 256 key-state bytes, so the array needs at least that many elements.
        retval = GetKeyboardState(keyarray(0))
        ' A zero return from the API means failure and gives False.
        If retval > 0 Then KeyState = True Else KeyState = False

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function KeyState", "cMouse.vb")
        Resume Next
    End Function

    Public Function KeySpace() As Boolean
        On Error GoTo err_Function

        ' Same double read as the button functions; the second result is nonzero when Space is
        ' down.
        Call GetAsyncKeyState(Keys.Space)
        KeySpace = (GetAsyncKeyState(Keys.Space) And &HFFFF) <> 0

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function KeySpace", "cMouse.vb")
        Resume Next
    End Function

    Public Function KeyAlt() As Boolean
        On Error GoTo err_Function

        ' Keys.Menu is the Alt key code and is not tied to the left or the right Alt key.
        Call GetAsyncKeyState(Keys.Menu)
        KeyAlt = (GetAsyncKeyState(Keys.Menu) And &HFFFF) <> 0

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function KeyAlt", "cMouse.vb")
        Resume Next
    End Function

    Public Function KeyShift() As Boolean
        On Error GoTo err_Function

        ' ShiftKey and ControlKey match either the left or the right key.
        Call GetAsyncKeyState(Keys.ShiftKey)
        KeyShift = (GetAsyncKeyState(Keys.ShiftKey) And &HFFFF) <> 0

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function KeyShift", "cMouse.vb")
        Resume Next
    End Function

    Public Function KeyControl() As Boolean
        On Error GoTo err_Function

        Call GetAsyncKeyState(Keys.ControlKey)
        KeyControl = (GetAsyncKeyState(Keys.ControlKey) And &HFFFF) <> 0

        Exit Function
err_Function:
        Call ShowErrorMessage(Err.Description, "Function KeyControl", "cMouse.vb")
        Resume Next
    End Function
#End Region

End Class
