Imports OrganizicaLib

''' <summary>
''' The rules of the replacement controls that the window rests on, with user input as the
''' controls receive it.
''' </summary>
Public Class ControlTests

    Private Class UserSlider
        Inherits Slider
        Public Sub Press(Key As Keys)
            OnKeyDown(New KeyEventArgs(Key))
        End Sub
        Public Sub ClickAt(X As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, X, 20, 0))
        End Sub
    End Class

    Private Class UserGrid
        Inherits OrientationGrid
        Public Sub ClickAt(X As Integer, Y As Integer)
            OnMouseClick(New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub SliderKeepsValueInRangeAndReportsChanges()
        ' The initializer runs before the handler is attached, so its changes (Minimum 1 already
        ' clamps the starting 0 to 1) never reach Seen.
        Using Control As New UserSlider With {.Minimum = 1, .Maximum = 4, .Value = 4}
            Dim Seen As New List(Of String)
            ' ValueDisplay can be read here because the slider sets it before raising
            ' ValueChanged.
            AddHandler Control.ValueChanged, Sub() Seen.Add(Control.ValueDisplay)

            ' 0 clamps to 1 and 9 to 4, two changes; lowering Maximum to 2 pulls 4 down to 2, the
            ' third; the last Value = 2 changes nothing and raises nothing.
            Control.Value = 0
            Control.Value = 9
            Control.Maximum = 2
            Control.Value = 2

            Assert.Equal({"1", "4", "2"}, Seen)
            Assert.Equal(2, Control.Value)
        End Using
    End Sub

    <Fact>
    Public Sub SliderUserInputSkipsDisabledItems()
        ' The track starts at x 8 and spans 316 - 16 = 300 pixels, 100 pixels per step from 1 to
        ' 4.
        Using Control As New UserSlider With {.Minimum = 1, .Maximum = 4, .Size = New Size(316, 40)}
            For Bits As Integer = 1 To 4
                Control.Items.Add(New Slider.SliderItem(Bits, $"{Bits * 8}-bit", Nothing, Bits <> 2 AndAlso Bits <> 3))
            Next

            ' From 1, Right skips the disabled 2 and 3 and lands on 4.
            Control.Press(Keys.Right)
            Assert.Equal(4, Control.Value)
            ' A click at value 2, which is disabled, takes the nearest enabled item.
            Control.ClickAt(108)
            ' x 108 is (108 - 8) / 300 = 1/3 of the track, value 1 + 3 / 3 = 2; enabled 1 is one
            ' away and 4 two away, so 1 wins.
            Assert.Equal(1, Control.Value)
            Assert.Equal("8-bit", Control.SelectedItem.Text)

            ' A disabled slider ignores keys.
            Control.Enabled = False
            Control.Press(Keys.Right)
            Assert.Equal(1, Control.Value)
        End Using
    End Sub

    <Fact>
    Public Sub OrientationGridSelectsTheClickedCellUnlessDisabled()
        Using Grid As New UserGrid With {.Size = New Size(52, 52)}
            Dim Changes As Integer = 0
            AddHandler Grid.OrientationChanged, Sub() Changes += 1
            Assert.Equal(Orientations.Center, Grid.Orientation)

            ' Cells are found by X * 3 \ 52: x 50 gives 150 \ 52 = column 2, y 2 gives row 0,
            ' index 2, TopRight.
            Grid.ClickAt(50, 2)
            Assert.Equal(Orientations.TopRight, Grid.Orientation)
            Grid.Orientation = Orientations.BottomLeft
            Grid.Enabled = False
            ' The disabled click is ignored and disabling raises no OrientationChanged, so the
            ' count stays 2.
            Grid.ClickAt(25, 25)

            Assert.Equal(Orientations.BottomLeft, Grid.Orientation)
            Assert.Equal(2, Changes)
        End Using
    End Sub

End Class
