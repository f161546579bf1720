' Places a Windows Forms dialog either as a free-floating top-level window or as a child of the
' Solid Edge application window, using the Win32 SetParent and GetWindowRect calls. SetFormMode
' switches between the two modes. It passes the remembered left/top position in and out through
' ByRef arguments and checks it against the screen bounds or the application window rectangle.
' When that check zeroes both values, it falls back to FORM_DEF_X/FORM_DEF_Y. The shared
' TopDelta/LeftDelta offsets are recorded during docked placement and reused by
' GetCurrentLocation.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports SolidEdgeFramework_VALRETIA

Friend Class DialogPosition
    Public Const FORM_DEF_X As Integer = 10
    Public Const FORM_DEF_Y As Integer = 120

    <StructLayout(LayoutKind.Sequential)> Public Structure RECT
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function SetParent(ByVal hWndChild As Int32, ByVal hWndNewParent As Int32) As Integer
    End Function
    <DllImport("user32.dll", ExactSpelling:=True, SetLastError:=True, CharSet:=CharSet.Ansi)> _
    Private Shared Function GetWindowRect(ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    End Function
    ''' <summary>
    ''' Difference between the position requested while docked and what the form reports back. These
    ''' are shared by every form, so GetCurrentLocation uses whatever the most recent docked
    ''' SetFormMode call stored.
    ''' </summary>
    Private Shared TopDelta, LeftDelta As Int32

    ''' <summary>
    ''' Change=True is a mode switch, and the form's current Left/Top is captured before
    ''' re-parenting. Change=False restores the saved FrmLeft/FrmTop after validating it.
    ''' </summary>
    Public Shared Sub SetFormMode(ByRef ThisForm As Form, SEAppl As SolidEdgeFramework_VALRETIA.Application, Change As Boolean, FrmFloating As Boolean, ByRef FrmLeft As Int32, ByRef FrmTop As Int32)
        If FrmFloating Then
            If Change Then
                FrmLeft = ThisForm.Left
                FrmTop = ThisForm.Top
            End If
            ' Parent handle 0 detaches the form so its Left/Top become screen coordinates.
            SetParent(ThisForm.Handle, 0)
            GetFormScreenPosition(FrmLeft, FrmTop)
            ' (0,0) is the value GetFormScreenPosition writes for an off-screen point. A saved
            ' position of exactly 0,0 is therefore also replaced by the default 10,120.
            If FrmLeft = 0 And FrmTop = 0 Then
                FrmLeft = FORM_DEF_X
                FrmTop = FORM_DEF_Y
            End If
            ThisForm.Top = FrmTop
            ThisForm.Left = FrmLeft

        Else
            If SEAppl IsNot Nothing Then
                If Change Then
                    FrmLeft = ThisForm.Left
                    FrmTop = ThisForm.Top
                End If
                SetParent(ThisForm.Handle, SEAppl.hWnd)
                If Change = False Then
                    GetFormAppPosition(SEAppl, FrmLeft, FrmTop)
                    If FrmLeft = 0 And FrmTop = 0 Then
                        FrmLeft = FORM_DEF_X
                        FrmTop = FORM_DEF_Y
                    End If
                End If
                ThisForm.Top = FrmTop
                ThisForm.Left = FrmLeft
                ' If the form reports Top 190 after being asked for 200, TopDelta becomes 10.
                TopDelta = FrmTop - ThisForm.Top
                LeftDelta = FrmLeft - ThisForm.Left
                ' On a switch, the captured coordinates are shifted by the deltas and then checked
                ' against the application window before the form is moved.
                If Change Then
                    Dim NewTop, NewLeft As Int32
                    NewTop = FrmTop + TopDelta
                    NewLeft = FrmLeft + LeftDelta
                    GetFormAppPosition(SEAppl, NewLeft, NewTop)
                    If NewLeft = 0 And NewTop = 0 Then
                        NewLeft = FORM_DEF_X
                        NewTop = FORM_DEF_Y
                    End If
                    ThisForm.Top = NewTop
                    ThisForm.Left = NewLeft
                    FrmLeft = ThisForm.Left
                    FrmTop = ThisForm.Top
                End If
            End If
        End If
    End Sub
    Public Shared Sub RemoveFormFromParent(ByRef ThisForm As Form)
        If ThisForm IsNot Nothing Then
            SetParent(ThisForm.Handle, 0)
        End If
    End Sub
    ''' <summary>
    ''' When docked, the deltas are added so the result is on the same basis SetFormMode used when
    ''' placing the form.
    ''' </summary>
    Public Shared Sub GetCurrentLocation(ByRef ThisForm As Form, FrmFloating As Boolean, ByRef FrmLeft As Int32, ByRef FrmTop As Int32)
        If FrmFloating Then
            FrmTop = ThisForm.Top
            FrmLeft = ThisForm.Left
        Else
            FrmTop = ThisForm.Top + TopDelta
            FrmLeft = ThisForm.Left + LeftDelta
        End If


    End Sub
    ''' <summary>
    ''' Turns the RECT edges into origin plus size. On failure it returns an empty Rectangle, which
    ''' GetFormAppPosition treats as zero size.
    ''' </summary>
    Public Shared Function GetWindowRectangle(WinHandle As Int32) As Rectangle
        Dim tmpRectPoint As RECT
        If GetWindowRect(WinHandle, tmpRectPoint) = 0 Then
            GetWindowRectangle = Nothing
        Else
            GetWindowRectangle = New Rectangle(tmpRectPoint.Left, tmpRectPoint.Top, tmpRectPoint.Right - tmpRectPoint.Left, tmpRectPoint.Bottom - tmpRectPoint.Top)
        End If
    End Function
    ''' <summary>
    ''' Keeps the point if any monitor's bounds contain it; otherwise both values are zeroed.
    ''' </summary>
    Private Shared Sub GetFormScreenPosition(ByRef xPos As Int32, ByRef yPos As Int32)
        Dim curPoint As Point
        curPoint = New Point(xPos, yPos)

        ' check Point is inside the screens
        Dim inScreens As Boolean = False
        For Each s As Screen In Screen.AllScreens
            If s.Bounds.Contains(curPoint) Then inScreens = True
        Next
        'adjust Points if no inside screen
        If Not inScreens Then
            xPos = 0
            yPos = 0
        End If

    End Sub
    Private Shared Sub GetFormAppPosition(ByRef oApp As SolidEdgeFramework_VALRETIA.Application, ByRef xPos As Int32, ByRef yPos As Int32)
        Dim tmpRectangle As Rectangle
        tmpRectangle = GetWindowRectangle(oApp.hWnd)
        Dim curPoint As Point
        ' Converts to screen coordinates: with the window at (100,50), xPos 10 and yPos 120 become
        ' the point (114,235).
        curPoint = New Point(xPos + 4 + tmpRectangle.Left, yPos + 65 + tmpRectangle.Top)
        ' check Point is inside the Solid Edge window
        If tmpRectangle.Width = 0 And tmpRectangle.Height = 0 Then
            xPos = 0
            yPos = 0
        Else
            ' adust rectangle for default width
            If tmpRectangle.Width > FORM_DEF_X Then tmpRectangle.Width = tmpRectangle.Width - FORM_DEF_X
            If tmpRectangle.Height > FORM_DEF_X Then tmpRectangle.Height = tmpRectangle.Height - FORM_DEF_X

            If tmpRectangle.Contains(curPoint) Then
            Else
                xPos = 0
                yPos = 0
            End If
        End If
        tmpRectangle = Nothing
        curPoint = Nothing
    End Sub

End Class
