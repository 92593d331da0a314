' Three WinForms controls that differ from their bases only in setting anti-aliased text rendering
' on the paint Graphics before the base class draws, so the base text drawing uses that hint.
Imports System.Drawing.Text

Public Class ButtonEx
    Inherits Button

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
        MyBase.OnPaint(e)
    End Sub
End Class

Public Class CheckBoxEx
    Inherits CheckBox

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
        MyBase.OnPaint(e)
    End Sub
End Class

Public Class LabelEx
    Inherits Label

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.TextRenderingHint = TextRenderingHint.AntiAlias
        MyBase.OnPaint(e)
    End Sub
End Class
