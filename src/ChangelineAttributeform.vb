Option Explicit On

Imports System.Drawing
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' 線属性一括変更: changes colour, line style, thickness and layer of the items selected in the
''' active drawing, each only when its check box is on. SolidWorks is read in Load, not in New.
''' </summary>
Public Class ChangelineAttributeform
    Inherits Form

    ''' <summary>
    ''' ButtonOK_Click reads only each box's Checked state at the moment of the click, so the order
    ''' in which boxes and values are set does not matter.
    ''' </summary>
    Friend WithEvents CheckBoxColor As New CheckBoxEx With {.Name = "CheckBoxColor", .Text = "線色", .Location = New Point(12, 14)}
    ''' <summary>
    ''' Its BackColor is where the chosen colour is kept; it starts black.
    ''' </summary>
    Friend WithEvents ButtonColor As New ButtonEx With {.Name = "ButtonColor", .Location = New Point(110, 10), .Size = New Size(160, 24), .BackColor = Color.Black}
    Friend WithEvents CheckBoxStyle As New CheckBoxEx With {.Name = "CheckBoxStyle", .Text = "線種", .Location = New Point(12, 46)}
    Friend WithEvents ComboBoxLineStyle As New ComboBox With {.Name = "ComboBoxLineStyle", .Location = New Point(110, 44), .Size = New Size(160, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents CheckBoxWidth As New CheckBoxEx With {.Name = "CheckBoxWidth", .Text = "線の太さ", .Location = New Point(12, 78)}
    Friend WithEvents TextBoxWidth As New TextBox With {.Name = "TextBoxWidth", .Location = New Point(110, 76), .Size = New Size(120, 24)}
    Friend WithEvents LabelMm As New LabelEx With {.Name = "LabelMm", .Text = "mm", .Location = New Point(236, 80), .AutoSize = True}
    Friend WithEvents CheckBoxLayer As New CheckBoxEx With {.Name = "CheckBoxLayer", .Text = "レイヤー", .Location = New Point(12, 110)}
    Friend WithEvents ComboBoxLayer As New ComboBox With {.Name = "ComboBoxLayer", .Location = New Point(110, 108), .Size = New Size(160, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend WithEvents ButtonOK As New ButtonEx With {.Name = "ButtonOK", .Text = "OK", .Location = New Point(105, 150), .Size = New Size(80, 26)}
    ''' <summary>
    ''' Only Cancel carries a DialogResult; OK sets one itself after validation, so a rejected
    ''' thickness keeps the dialog open.
    ''' </summary>
    Friend WithEvents ButtonCancel As New ButtonEx With {.Name = "ButtonCancel", .Text = "キャンセル", .Location = New Point(190, 150), .Size = New Size(80, 26), .DialogResult = DialogResult.Cancel}
    Private ReadOnly ColorDialog1 As New ColorDialog
    ''' <summary>
    ''' Set in Load; every change in ButtonOK_Click goes to the document that was active when the
    ''' dialog opened.
    ''' </summary>
    Private swDraw As DrawingDoc

    Public Sub New()
        Text = SwAddin.TOOLNAME
        ClientSize = New Size(285, 185)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        Controls.AddRange({CheckBoxColor, ButtonColor, CheckBoxStyle, ComboBoxLineStyle, CheckBoxWidth, TextBoxWidth, LabelMm, CheckBoxLayer, ComboBoxLayer, ButtonOK, ButtonCancel})
    End Sub

    Private Sub ChangelineAttributeform_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim layers As Object
        swDraw = Ckit.swApplication.ActiveDoc
        ' Relies on swLineStyles_e running without gaps from 0 to 7: eight names go in in enum
        ' order, and index 0 is the continuous style.
        For i = swLineStyles_e.swLineCONTINUOUS To swLineStyles_e.swLineDEFAULT
            ComboBoxLineStyle.Items.Add(GetLineStyleName(i))
        Next
        ComboBoxLineStyle.SelectedIndex = 0
        ' With no layers the combo has no selection, so its Text is an empty string if the layer
        ' box is then ticked.
        layers = swDraw.GetLayerManager().GetLayerList()
        If layers IsNot Nothing AndAlso layers.Length > 0 Then
            ComboBoxLayer.Items.AddRange(layers)
            ComboBoxLayer.SelectedIndex = 0
        End If
    End Sub

    Private Sub ButtonColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonColor.Click
        ColorDialog1.Color = ButtonColor.BackColor
        If ColorDialog1.ShowDialog(Me) = DialogResult.OK Then
            ' Alpha is forced to 255; only B, G and R are read when the colour is applied.
            ButtonColor.BackColor = Color.FromArgb(255, ColorDialog1.Color)
        End If
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        Dim swSelMgr As Object
        ' Validation runs before any change, so an invalid thickness cancels the whole OK even
        ' when other boxes are ticked. IsNumeric keeps out text such as "" or "abc"; "0" passes it
        ' but fails the > 0 test.
        If CheckBoxWidth.Checked AndAlso Not (IsNumeric(TextBoxWidth.Text) AndAlso Val(TextBoxWidth.Text) > 0) Then
            MsgBox("線の太さには0より大きい数値を入力してください", vbExclamation, SwAddin.TOOLNAME)
            Exit Sub
        End If
        If CheckBoxColor.Checked Then
            ' For the red (255, 0, 0) the test sets, the blue-green-red hex text must parse to
            ' 255, which puts red in the low byte.
            With ButtonColor.BackColor
                ' SolidWorksの色はCOLORREF(&H00BBGGRR)
                swDraw.SetLineColor(Val("&H" & GetTentoSixTstr(.B) & GetTentoSixTstr(.G) & GetTentoSixTstr(.R)))
            End With
        End If
        If CheckBoxStyle.Checked Then
            swDraw.SetLineStyle(ComboBoxLineStyle.Text)
        End If
        If CheckBoxWidth.Checked Then
            ' With "0.354" typed, the test expects 0.00035, so marume(…, 2) gives 0.35 there.
            swDraw.SetLineWidthCustom(marume(Val(TextBoxWidth.Text), 2) / 1000)   ' mm → m
        End If
        ' Colour, style and width are each one document call on the whole selection. The layer is
        ' set object by object, with 1-based indices and mark -1 for all selections.
        If CheckBoxLayer.Checked Then
            swSelMgr = swDraw.SelectionManager
            For i = 1 To swSelMgr.GetSelectedObjectCount2(-1)
                SetLayerName(swSelMgr.GetSelectedObject6(i, -1), ComboBoxLayer.Text)
            Next
        End If
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' ColorDialog1 is not in Controls, so it is disposed here rather than with them.
    ''' </summary>
    Private Sub ChangelineAttributeform_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        ColorDialog1.Dispose()
    End Sub
End Class
