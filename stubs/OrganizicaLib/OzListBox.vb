' Working replacement for the maker's OrganizicaLib, which can't be had: an owner-drawn list box.

''' <summary>
''' A ListBox that draws its own items (with DrawMode set to an owner-drawn mode): each item's text
''' in ForeColor, the selected one highlighted.
''' </summary>
Public Class OzListBox
    Inherits ListBox

    Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= Items.Count Then Return
        Dim Selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Using Back As New SolidBrush(If(Selected, SystemColors.Highlight, BackColor))
            e.Graphics.FillRectangle(Back, e.Bounds)
        End Using
        Dim TextColor As Color = If(Not Enabled, SystemColors.GrayText, If(Selected, SystemColors.HighlightText, ForeColor))
        TextRenderer.DrawText(e.Graphics, GetItemText(Items(e.Index)), Font, e.Bounds, TextColor,
                              TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
        MyBase.OnDrawItem(e)
    End Sub

End Class
