' Working replacement for the maker's OrganizicaLib, which can't be had: a 3x3 orientation picker.
Imports System.ComponentModel

''' <summary>
''' The nine parts of an area, row by row from the top left.
''' </summary>
Public Enum Orientations As Integer
    TopLeft
    TopCenter
    TopRight
    MiddleLeft
    Center
    MiddleRight
    BottomLeft
    BottomCenter
    BottomRight
End Enum

''' <summary>
''' A 3x3 grid of cells; a click on a cell selects that orientation.
''' </summary>
Public Class OrientationGrid
    Inherits Control

    Private Current As Orientations = Orientations.Center

    ''' <summary>
    ''' Raised on any change of Orientation, by click or by code.
    ''' </summary>
    Public Event OrientationChanged As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    <DefaultValue(GetType(Orientations), "Center")>
    Public Property Orientation As Orientations
        Get
            Return Current
        End Get
        Set(NewOrientation As Orientations)
            If NewOrientation = Current Then Return
            Current = NewOrientation
            Invalidate()
            RaiseEvent OrientationChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Private Function CellBounds(Index As Integer) As Rectangle
        Dim CellW As Integer = ClientSize.Width \ 3
        Dim CellH As Integer = ClientSize.Height \ 3
        Return New Rectangle((Index Mod 3) * CellW, (Index \ 3) * CellH, CellW - 1, CellH - 1)
    End Function

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If Not Enabled Then Return
        Dim Column As Integer = Math.Min(2, e.X * 3 \ Math.Max(1, ClientSize.Width))
        Dim Row As Integer = Math.Min(2, e.Y * 3 \ Math.Max(1, ClientSize.Height))
        If Column >= 0 AndAlso Row >= 0 Then Orientation = CType(Row * 3 + Column, Orientations)
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim LineColor As Color = If(Enabled, ForeColor, Color.Gray)
        Using LinePen As New Pen(LineColor), MarkBrush As New SolidBrush(LineColor)
            For Index As Integer = 0 To 8
                Dim Cell As Rectangle = CellBounds(Index)
                If Index = Current Then e.Graphics.FillRectangle(MarkBrush, Cell) Else e.Graphics.DrawRectangle(LinePen, Cell)
            Next
        End Using
    End Sub

End Class
