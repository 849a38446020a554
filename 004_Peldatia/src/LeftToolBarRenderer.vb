' Paints tool strip backgrounds as a near-white fill with two thin gray horizontal lines,
' replacing the professional renderer's default background.
Imports System.Windows.Forms
Imports System.Drawing
'自定义菜单显示
Public Class LeftToolBarRenderer
    Inherits ToolStripProfessionalRenderer

    Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
        Dim sbg As New SolidBrush(Color.FromArgb(254, 254, 254))
        e.Graphics.FillRectangle(sbg, e.AffectedBounds)
        Dim pUp As New Pen(Color.FromArgb(213, 213, 213))
        e.Graphics.DrawLine(pUp, New Point(0, 0), New Point(e.AffectedBounds.Width, 0))
        ' The lower line is drawn at Height - 2, two pixels above the bottom edge.
        e.Graphics.DrawLine(pUp, New Point(0, e.AffectedBounds.Height - 2), New Point(e.AffectedBounds.Width, e.AffectedBounds.Height - 2))
        sbg.Dispose()

        pUp.Dispose()
    End Sub
End Class
