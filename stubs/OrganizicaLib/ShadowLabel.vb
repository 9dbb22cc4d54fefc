' Working replacement for the maker's OrganizicaLib, which can't be had: a label with a shadow.

''' <summary>
''' A Label that paints its text in ShadowColor shifted by ShadowOffset pixels, then in ForeColor
''' on top.
''' </summary>
Public Class ShadowLabel
    Inherits Label

    Public Property ShadowColor As Color = Color.Black
    Public Property ShadowOffset As Integer = 1

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Flags As TextFormatFlags = TextFormatFlags.Left Or TextFormatFlags.Top Or TextFormatFlags.WordBreak
        Dim Area As Rectangle = ClientRectangle
        Area.Offset(ShadowOffset, ShadowOffset)
        TextRenderer.DrawText(e.Graphics, Text, Font, Area, ShadowColor, Flags)
        TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, ForeColor, Flags)
    End Sub

End Class
