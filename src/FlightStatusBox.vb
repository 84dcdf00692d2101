' A read-only RichTextBox for status lines that follows new text only while the view is already at
' the bottom. AppendStatusLine checks the scroll state through GetScrollInfo and saves the pixel
' scroll position with EM_GETSCROLLPOS before appending. Afterwards it either moves the caret to
' the end or puts the saved position back.
Imports System.Runtime.InteropServices

''' <summary>
''' Need a RichTextBox in the flight box so I can colour the status tag.
''' This has to auto scroll like a TextBox though. 
''' </summary>
Public Class FlightStatusBox
    Inherits RichTextBox

    Public Sub New()
        Me.ReadOnly = True
        Multiline = True
        ScrollBars = RichTextBoxScrollBars.Vertical
        BorderStyle = BorderStyle.None
        BackColor = SystemColors.Control
        DetectUrls = False
        HideSelection = True
        TabStop = False
    End Sub

    Public Sub AppendStatusLine(line As String)
        Dim wasAtBottom = IsScrolledToBottom()

        Dim oldPos As New Point
        ' Read before AppendText, which moves the view, so the user's place can be restored if
        ' they had scrolled up.
        SendMessage(Handle, EM_GETSCROLLPOS, IntPtr.Zero, oldPos)

        AppendText(line & Environment.NewLine)

        If wasAtBottom Then
            SelectionStart = TextLength
            ScrollToCaret()
        Else
            SendMessage(Handle, EM_SETSCROLLPOS, IntPtr.Zero, oldPos)
        End If
    End Sub

    Private Function IsScrolledToBottom() As Boolean
        Dim si As New SCROLLINFO()
        ' GetScrollInfo reads cbSize and fMask to know which fields to fill, so both must be set
        ' first.
        si.cbSize = Marshal.SizeOf(GetType(SCROLLINFO))
        si.fMask = SIF_ALL
        Try
            ' When the scroll state cannot be read, the box acts as if at the bottom and keeps
            ' auto-scrolling.
            If Not GetScrollInfo(Handle, SB_VERT, si) Then Return True
        Catch ex As EntryPointNotFoundException ' Mono has no GetScrollInfo
            Return True
        End Try
        If si.nMax <= si.nPage Then Return True
        ' Counts as bottom within one line height, e.g. nMax 500, nPage 200 and a 15-pixel font
        ' give bottom for nPos 285 and up.
        Return si.nPos + si.nPage >= si.nMax - CInt(Font.GetHeight())
    End Function


    <StructLayout(LayoutKind.Sequential)>
    Private Structure SCROLLINFO
        Public cbSize As Int32
        Public fMask As Int32
        Public nMin As Int32
        Public nMax As Int32
        Public nPage As Int32
        Public nPos As Int32
        Public nTrackPos As Int32
    End Structure

    Private Const SB_VERT As Int32 = 1
    Private Const SIF_ALL As Int32 = &H17
    Const WM_USER As Int32 = &H400
    Const EM_GETSCROLLPOS As Int32 = WM_USER + 221
    Const EM_SETSCROLLPOS As Int32 = WM_USER + 222

    <DllImport("user32.dll")>
    Private Shared Function GetScrollInfo(hwnd As IntPtr, nBar As Int32, ByRef lpsi As SCROLLINFO) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr,
           ByVal msg As Int32, ByVal wParam As IntPtr,
           ByRef lParam As Point) As IntPtr
    End Function

End Class
