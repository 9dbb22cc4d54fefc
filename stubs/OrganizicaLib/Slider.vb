' Working replacement for the maker's OrganizicaLib, which can't be had: a slider control.
Imports System.ComponentModel

''' <summary>
''' A track with a thumb, drawn with "ValueName ValueDisplay" above it. With Items, the user can
''' only choose the values of enabled items, and the ticks are labelled with the items' texts.
''' </summary>
Public Class Slider
    Inherits Control

    ''' <summary>
    ''' One choosable value on the track.
    ''' </summary>
    Public Class SliderItem
        Public Property Value As Integer
        Public Property Text As String
        Public Property Enabled As Boolean

        ''' <summary>
        ''' Tag is accepted as the callers pass it (Nothing); nothing here reads it.
        ''' </summary>
        Public Sub New(Value As Integer, Text As String, Tag As Object, Enabled As Boolean)
            Me.Value = Value
            Me.Text = Text
            Me.Enabled = Enabled
        End Sub
    End Class

    Private Const TrackMargin As Integer = 8
    Private MinimumValue As Integer = 0
    Private MaximumValue As Integer = 100
    Private CurrentValue As Integer = 0
    Private DisplayText As String = "0"
    Private NameText As String = ""
    Private Accent As Color = Color.DodgerBlue

    Public Event ValueChanged As EventHandler

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
    Public ReadOnly Property Items As New List(Of SliderItem)

    Public Property SmallChange As Integer = 1
    Public Property TickFrequency As Integer = 1
    Public Property ShowTicks As Boolean = True
    Public Property ShowTickLabels As Boolean = True

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
    End Sub

    Public Property Minimum As Integer
        Get
            Return MinimumValue
        End Get
        Set(NewMinimum As Integer)
            MinimumValue = NewMinimum
            If MaximumValue < NewMinimum Then MaximumValue = NewMinimum
            Value = CurrentValue
            Invalidate()
        End Set
    End Property

    Public Property Maximum As Integer
        Get
            Return MaximumValue
        End Get
        Set(NewMaximum As Integer)
            MaximumValue = NewMaximum
            If MinimumValue > NewMaximum Then MinimumValue = NewMaximum
            Value = CurrentValue
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Kept within Minimum..Maximum. A change sets ValueDisplay to the value's text and then
    ''' raises ValueChanged, so a handler can put its own text.
    ''' </summary>
    Public Property Value As Integer
        Get
            Return CurrentValue
        End Get
        Set(NewValue As Integer)
            NewValue = Math.Max(MinimumValue, Math.Min(MaximumValue, NewValue))
            If NewValue = CurrentValue Then Return
            CurrentValue = NewValue
            DisplayText = NewValue.ToString()
            Invalidate()
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property ValueDisplay As String
        Get
            Return DisplayText
        End Get
        Set(Text As String)
            DisplayText = Text
            Invalidate()
        End Set
    End Property

    Public Property ValueName As String
        Get
            Return NameText
        End Get
        Set(Text As String)
            NameText = Text
            Invalidate()
        End Set
    End Property

    Public Property AccentColor As Color
        Get
            Return Accent
        End Get
        Set(NewColor As Color)
            Accent = NewColor
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The item whose Value equals Value, else Nothing.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property SelectedItem As SliderItem
        Get
            Return Items.FirstOrDefault(Function(Item) Item.Value = CurrentValue)
        End Get
    End Property

    '----------------------------------------------------------------------------------------------------------------------------------
    ' User input
    '----------------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' The nearest value the user may choose: any value in range, or with items the nearest
    ''' enabled item's value (the current value when none is enabled).
    ''' </summary>
    Private Function Choosable(Wanted As Integer) As Integer
        If Items.Count = 0 Then Return Wanted
        Dim Nearest As SliderItem = UserItems().OrderBy(Function(Item) Math.Abs(Item.Value - Wanted)).FirstOrDefault()
        Return If(Nearest Is Nothing, CurrentValue, Nearest.Value)
    End Function

    ''' <summary>
    ''' The enabled items within Minimum..Maximum: the only values the user may choose.
    ''' </summary>
    Private Function UserItems() As IEnumerable(Of SliderItem)
        Return Items.Where(Function(Item) Item.Enabled AndAlso Item.Value >= MinimumValue AndAlso Item.Value <= MaximumValue)
    End Function

    Private Sub MoveBy(Direction As Integer)
        If Items.Count = 0 Then
            Value = CurrentValue + Direction * SmallChange
            Return
        End If
        Dim NextItem As SliderItem = UserItems().Where(Function(Item) Math.Sign(Item.Value - CurrentValue) = Direction).
                                                 OrderBy(Function(Item) Math.Abs(Item.Value - CurrentValue)).FirstOrDefault()
        If NextItem IsNot Nothing Then Value = NextItem.Value
    End Sub

    Private Function ValueAt(X As Integer) As Integer
        Dim Track As Rectangle = TrackBounds()
        Dim Fraction As Double = Math.Max(0.0, Math.Min(1.0, (X - Track.Left) / Math.Max(1, Track.Width)))
        Return CInt(Math.Round(MinimumValue + Fraction * (MaximumValue - MinimumValue)))
    End Function

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If Not Enabled OrElse e.Button <> MouseButtons.Left Then Return
        Focus()
        Value = Choosable(ValueAt(e.X))
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Enabled AndAlso e.Button = MouseButtons.Left Then Value = Choosable(ValueAt(e.X))
    End Sub

    Protected Overrides Function IsInputKey(KeyData As Keys) As Boolean
        Select Case KeyData
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down : Return True
        End Select
        Return MyBase.IsInputKey(KeyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If Not Enabled Then Return
        Select Case e.KeyCode
            Case Keys.Left, Keys.Down : MoveBy(-1) : e.Handled = True
            Case Keys.Right, Keys.Up : MoveBy(1) : e.Handled = True
        End Select
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------
    ' Drawing
    '----------------------------------------------------------------------------------------------------------------------------------

    Private Function TrackBounds() As Rectangle
        Return New Rectangle(TrackMargin, Font.Height + 2, Math.Max(1, Width - 2 * TrackMargin), 4)
    End Function

    Private Function XOf(AtValue As Integer) As Integer
        Dim Track As Rectangle = TrackBounds()
        If MaximumValue = MinimumValue Then Return Track.Left
        Return Track.Left + CInt((AtValue - MinimumValue) / (MaximumValue - MinimumValue) * Track.Width)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim G As Graphics = e.Graphics
        G.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim TextColor As Color = If(Enabled, ForeColor, Color.Gray)
        Dim FillColor As Color = If(Enabled, Accent, Color.DarkGray)
        Dim Track As Rectangle = TrackBounds()

        TextRenderer.DrawText(G, $"{NameText} {DisplayText}".Trim(), Font, New Point(TrackMargin - 4, 0), TextColor)

        Using TrackBrush As New SolidBrush(Color.FromArgb(120, Color.Gray)), FillBrush As New SolidBrush(FillColor)
            G.FillRectangle(TrackBrush, Track)
            G.FillRectangle(FillBrush, New Rectangle(Track.Left, Track.Top, XOf(CurrentValue) - Track.Left, Track.Height))
        End Using

        If ShowTicks OrElse ShowTickLabels Then
            Using TickPen As New Pen(TextColor)
                For Each Tick As KeyValuePair(Of Integer, SliderItem) In TickValues()
                    Dim X As Integer = XOf(Tick.Key)
                    Dim Greyed As Boolean = Not Enabled OrElse (Tick.Value IsNot Nothing AndAlso Not Tick.Value.Enabled)
                    If ShowTicks Then G.DrawLine(If(Greyed, Pens.Gray, TickPen), X, Track.Bottom + 1, X, Track.Bottom + 4)
                    If ShowTickLabels Then
                        Dim TickText As String = If(Tick.Value Is Nothing, Tick.Key.ToString(), Tick.Value.Text)
                        Dim TextSize As Size = TextRenderer.MeasureText(TickText, Font)
                        TextRenderer.DrawText(G, TickText, Font, New Point(Math.Max(0, Math.Min(Width - TextSize.Width, X - TextSize.Width \ 2)), Track.Bottom + 4), If(Greyed, Color.Gray, TextColor))
                    End If
                Next
            End Using
        End If

        Dim Thumb As New Rectangle(XOf(CurrentValue) - 5, Track.Top - 5, 10, Track.Height + 10)
        Using ThumbBrush As New SolidBrush(If(Enabled, Color.WhiteSmoke, Color.Silver)), ThumbPen As New Pen(FillColor, 2)
            G.FillEllipse(ThumbBrush, Thumb)
            G.DrawEllipse(ThumbPen, Thumb)
        End Using
        If Focused Then ControlPaint.DrawFocusRectangle(G, ClientRectangle)
    End Sub

    ''' <summary>
    ''' The items within range when there are any, else every TickFrequency from Minimum.
    ''' </summary>
    Private Function TickValues() As List(Of KeyValuePair(Of Integer, SliderItem))
        Dim Ticks As New List(Of KeyValuePair(Of Integer, SliderItem))
        If Items.Count > 0 Then
            For Each Item As SliderItem In Items
                If Item.Value >= MinimumValue AndAlso Item.Value <= MaximumValue Then Ticks.Add(New KeyValuePair(Of Integer, SliderItem)(Item.Value, Item))
            Next
        Else
            For Tick As Integer = MinimumValue To MaximumValue Step Math.Max(1, TickFrequency)
                Ticks.Add(New KeyValuePair(Of Integer, SliderItem)(Tick, Nothing))
            Next
        End If
        Return Ticks
    End Function

End Class
