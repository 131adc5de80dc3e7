' Stand-in for the Resco SmartGrid control, a third-party grid that no package registry serves.
' It holds only the members that pelritoSIPControl and its designer file use: it paints the rows
' (row heights honoured, zero-height rows hidden, selection and alternating colours), a press
' selects the row under the pointer and raises MouseDown, a release without a drag raises Click,
' CustomizeCell is raised for columns whose CustomizeCells is True, and rows past the visible area
' are reached with the mouse wheel or by dragging.

Public Enum Alignment
    ''' <summary>
    ''' Rows stack from the top at the scroll offset, each as tall as its own Height, or as
    ''' RowHeight when that is negative. OnPaint, RowAt and ScrollBy walk the rows in the same way,
    ''' so a row of Height 0 takes no space, cannot be hit and adds nothing to the scroll range.
    ''' Alternating colours count only the rows that are shown. Adding to or clearing either
    ''' collection repaints the grid, and clearing Rows also sets ActiveRowIndex to -1, which raises
    ''' SelectionChanged.
    ''' </summary>
    Left
    Center
End Enum

Public Class CellStyle
    Public Property TextAlignment As Alignment = Alignment.Left
End Class

Public Class Cell
    Public Property Style As New CellStyle
End Class

Public Class CustomizeCellEventArgs
    Inherits EventArgs
    Public Property Cell As New Cell
End Class

Public Class Column
    Public Property Name As String = ""
    Public Property Width As Integer = 100
    Public Property GridLine As Boolean
    Public Property CustomizeCells As Boolean
End Class

Public Class Row
    Private _aItems() As Object

    Public Sub New(ByVal iColumns As Integer)
        ReDim _aItems(iColumns - 1)
    End Sub

    ''' <summary>
    ''' -1 takes the grid's RowHeight; 0 hides the row.
    ''' </summary>
    Public Property Height As Integer = -1

    Public Property Item(ByVal iColumn As Integer) As Object
        Get
            Return _aItems(iColumn)
        End Get
        Set(ByVal value As Object)
            _aItems(iColumn) = value
        End Set
    End Property
End Class

Public Class GridCollection(Of T)
    Inherits ObjectModel.Collection(Of T)
    Private _owner As SmartGrid

    Public Sub New(ByVal owner As SmartGrid)
        _owner = owner
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As T)
        MyBase.InsertItem(index, item)
        _owner.Invalidate()
    End Sub

    Protected Overrides Sub ClearItems()
        MyBase.ClearItems()
        ' Cleared rows leave the grid with no active row.
        If Me Is _owner.Rows Then _owner.ActiveRowIndex = -1
        _owner.Invalidate()
    End Sub
End Class

Public Class SmartGrid
    Inherits Control

    Public Event CustomizeCell As EventHandler(Of CustomizeCellEventArgs)
    Public Event SelectionChanged As EventHandler

    Private _iActiveRow As Integer = -1, _iScroll As Integer, _iPressY As Integer, _iLastY As Integer, _bDragged As Boolean

    Public Property AlternatingBackColor As Color = Color.White
    Public Property AlternatingForeColor As Color = Color.Black
    Public Property BackgroundColor As Color = Color.White
    Public Property SelectionBackColor As Color = SystemColors.Highlight
    Public Property SelectionForeColor As Color = SystemColors.HighlightText
    Public Property HeaderBackColor As Color
    Public Property HeaderForeColor As Color
    Public Property HeaderVistaStyle As Boolean
    Public Property ColumnHeadersVisible As Boolean
    Public Property BorderStyle As BorderStyle
    Public Property FullRowSelect As Boolean
    Public Property GridLines As Boolean
    Public Property RowHeight As Integer = 32
    Public Property ScrollHeight As Integer
    Public Property ScrollWidth As Integer
    Public Property TouchScrolling As Boolean = True
    Public Property TouchSensitivity As Integer = 10
    Public ReadOnly Property Columns As GridCollection(Of Column)
    Public ReadOnly Property Rows As GridCollection(Of Row)

    Public Sub New()
        Columns = New GridCollection(Of Column)(Me)
        Rows = New GridCollection(Of Row)(Me)
        ' Click is raised from OnMouseUp, so a drag that scrolls the list does not click a row.
        SetStyle(ControlStyles.StandardClick Or ControlStyles.StandardDoubleClick, False)
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    Public Shadows Property DoubleBuffered As Boolean
        Get
            Return MyBase.DoubleBuffered
        End Get
        Set(ByVal value As Boolean)
            MyBase.DoubleBuffered = value
        End Set
    End Property

    Public Property ActiveRowIndex As Integer
        Get
            Return _iActiveRow
        End Get
        Set(ByVal value As Integer)
            If value = _iActiveRow Then Return
            _iActiveRow = value
            Invalidate()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private Function HeightOf(ByVal r As Row) As Integer
        If r.Height < 0 Then Return RowHeight
        Return r.Height
    End Function

    Private Function RowAt(ByVal y As Integer) As Integer
        Dim iTop As Integer = -_iScroll
        For i As Integer = 0 To Rows.Count - 1
            Dim h As Integer = HeightOf(Rows(i))
            If h > 0 AndAlso y >= iTop AndAlso y < iTop + h Then Return i
            iTop += h
        Next
        Return -1
    End Function

    Private Sub ScrollBy(ByVal iPixels As Integer)
        Dim iTotal As Integer = 0
        For Each r As Row In Rows
            iTotal += HeightOf(r)
        Next
        _iScroll = Math.Max(0, Math.Min(_iScroll + iPixels, iTotal - ClientSize.Height))
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(BackgroundColor)
        Dim iTop As Integer = -_iScroll, iShown As Integer = 0
        For i As Integer = 0 To Rows.Count - 1
            Dim h As Integer = HeightOf(Rows(i))
            If h <= 0 Then Continue For
            If iTop + h > 0 AndAlso iTop < ClientSize.Height Then
                Dim cBack As Color = If(iShown Mod 2 = 1, AlternatingBackColor, BackColor)
                Dim cFore As Color = If(iShown Mod 2 = 1, AlternatingForeColor, ForeColor)
                If i = _iActiveRow Then
                    cBack = SelectionBackColor
                    cFore = SelectionForeColor
                End If
                Using b As New SolidBrush(cBack)
                    g.FillRectangle(b, 0, iTop, ClientSize.Width, h)
                End Using
                Dim iLeft As Integer = 0
                For c As Integer = 0 To Columns.Count - 1
                    Dim cell As New Cell
                    If Columns(c).CustomizeCells Then
                        Dim args As New CustomizeCellEventArgs With {.Cell = cell}
                        RaiseEvent CustomizeCell(Me, args)
                    End If
                    Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak
                    If cell.Style.TextAlignment = Alignment.Center Then flags = flags Or TextFormatFlags.HorizontalCenter
                    TextRenderer.DrawText(g, CStr(Rows(i).Item(c)), Font, New Rectangle(iLeft, iTop, Columns(c).Width, h), cFore, flags)
                    iLeft += Columns(c).Width
                Next
            End If
            iTop += h
            iShown += 1
        Next
        If BorderStyle <> BorderStyle.None Then ControlPaint.DrawBorder(g, ClientRectangle, Color.Black, ButtonBorderStyle.Solid)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        _iPressY = e.Y
        _iLastY = e.Y
        _bDragged = False
        Focus()
        Dim i As Integer = RowAt(e.Y)
        If i >= 0 Then ActiveRowIndex = i
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso TouchScrolling Then
            If Math.Abs(e.Y - _iPressY) > TouchSensitivity Then _bDragged = True
            If _bDragged Then ScrollBy(_iLastY - e.Y)
            _iLastY = e.Y
        End If
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not _bDragged AndAlso RowAt(e.Y) >= 0 Then OnClick(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        ScrollBy(-e.Delta \ 120 * 3 * RowHeight)
        MyBase.OnMouseWheel(e)
    End Sub
End Class
