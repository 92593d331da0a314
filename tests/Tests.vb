Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

''' <summary>
''' The jobs, run through ValdaTix's own code against the SolidWorks and licence stand-ins.
''' Each test starts and ends with the add-in's registry keys removed.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Registry key under HKCU where the licence values these tests read ("01", "02", "03", "99")
    ''' live.
    ''' </summary>
    Private Const CkitKey = "Software\CKIT\BTKIT0010100SWCK2010"
    ''' <summary>
    ''' Item text is the tool name, "@", then the parent menu, the form the stub's Frame splits on.
    ''' </summary>
    Private Const MenuItem = SwAddin.TOOLNAME & "@コレクションキットR"
    Private ReadOnly addinGuid As String = "{" & GetType(SwAddin).GUID.ToString() & "}"

    Public Sub New()
        ' xUnit makes a new instance per test and disposes it afterwards; cleaning here as well
        ' clears whatever a stopped run left behind.
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' With False, DeleteSubKeyTree does nothing for a missing key instead of throwing.
        Registry.CurrentUser.DeleteSubKeyTree(CkitKey, False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\BTINFOX\BTKIT0010100SWCK2010", False)
        Registry.CurrentUser.DeleteSubKeyTree("Software\SolidWorks\AddInsStartup\" & addinGuid, False)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\SolidWorks\Addins\" & addinGuid, False)
    End Sub

    ''' <summary>Runs act, answering each message box it opens; returns their captions.</summary>
    Friend Shared Function Answering(ByVal act As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As List(Of String)
        Dim captions As New List(Of String)
        ' A Windows Forms timer ticks on the UI thread through the message loop that a modal
        ' message box runs, so it can answer while act is still blocked.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    ' Skipping boxes already answered but not yet closed keeps captions from
                    ' repeating; ToArray copies OpenForms because answering closes forms.
                    For Each f In Application.OpenForms.Cast(Of Form).Where(Function(o) o.GetType().Name = "MessageBoxForm" AndAlso o.DialogResult = DialogResult.None).ToArray()
                        captions.Add(f.Text)
                        f.DialogResult = answer
                    Next
                End Sub
            timer.Start()
            act()
        End Using
        Return captions
    End Function

    Private Shared Function CkitValue(ByVal name As String) As Object
        Return Registry.CurrentUser.OpenSubKey(CkitKey)?.GetValue(name)
    End Function

    <Fact>
    Public Sub RegisterWritesBothKeysAndUnregisterRemovesThem()
        SwAddin.RegisterFunction(GetType(SwAddin))
        Using machine = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & addinGuid),
              user = Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & addinGuid)
            Assert.Equal("ValdaTix description", machine.GetValue("Description"))
            Assert.Equal("ValdaTix", machine.GetValue("Title"))
            ' The AddInsStartup key's default value must be a DWORD 1.
            Assert.Equal(RegistryValueKind.DWord, user.GetValueKind(""))
            Assert.Equal(1, user.GetValue(""))
        End Using

        SwAddin.UnregisterFunction(GetType(SwAddin))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & addinGuid))
        Assert.Null(Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & addinGuid))
    End Sub

    <Fact>
    Public Sub UnsupportedRevisionWarnsOnceThenRefusesSilently()
        Dim loaded As Boolean = True
        ' Revision 30.0.0 is refused with exactly one warning, and "99" is written.
        Assert.Equal({"ＣＡＤ便利ツール"}, Answering(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("30.0.0"), 1)))
        Assert.False(loaded)
        Assert.NotNull(CkitValue("99"))

        ' The second attempt, over a second later and with "99" in place, refuses revision 34.0.0
        ' without any message.
        Threading.Thread.Sleep(1100)
        Assert.Empty(Answering(Sub() loaded = New SwAddin().ConnectToSW(New SldWorks("34.0.0"), 1)))
        Assert.False(loaded)
    End Sub

    <Fact>
    Public Sub SupportedRevisionStopsAtTheRefusedLicence()
        Dim swApp As New SldWorks("32.0.0")
        ' 32.0.0 passes the revision check but the licence is refused, so ConnectToSW stops after
        ' writing "02" and before adding menus.
        Assert.False(New SwAddin().ConnectToSW(swApp, 1))
        Assert.Equal("Colection Kit", CkitValue("02"))
        Assert.Empty(swApp.Menus)
    End Sub

    <Fact>
    Public Sub DisconnectRemovesTheDrawingMenuItem()
        Dim swApp As New SldWorks("32.0.0")
        Dim addin As New SwAddin
        addin.ConnectToSW(swApp, 1)
        ' Added by hand because the refused licence stops ConnectToSW before it adds menus; the
        ' empty list after the throw shows the removal happens before the release.
        swApp.AddMenuItem3(swDocumentTypes_e.swDocDRAWING, 1, MenuItem, 0, "DrawItem", "", "線属性一括変更", "")
        ' ReleaseComObject needs a real COM object: Mono throws for the stand-in.
        Assert.Throws(Of ArgumentException)(Function() addin.DisconnectFromSW())
        Assert.Empty(swApp.Menus)
    End Sub

    <Fact>
    Public Sub RemainingDaysRecords03()
        ' "03" must then hold the current time within five seconds.
        Call New SwAddin().PririmexLkcheck()
        Assert.InRange(CDate(CkitValue("03")), Now.AddSeconds(-5), Now)
    End Sub

    <Fact>
    Public Sub LicenceReturnAsksFirstAndReportsTheRefusal()
        ' Answering No shows only the confirmation; answering Yes goes on, and a second box
        ' reports the refusal.
        Assert.Equal({"ライセンス返却（アドイン解除）"}, Answering(Sub() Call New SwAddin().PririmexLHenkyaku(), DialogResult.No))
        Assert.Equal({"ライセンス返却（アドイン解除）", "ライセンス返却中止"}, Answering(Sub() Call New SwAddin().PririmexLHenkyaku(), DialogResult.Yes))
    End Sub

    <Fact>
    Public Sub DrawItemStopsAtTheLicenceMessage()
        Assert.Equal({"ＣＡＤ便利ツール"}, Answering(Sub() Call New SwAddin().DrawItem()))
    End Sub

    <Fact>
    Public Sub LicCheckFirstRunCreatesItsValues()
        ' On an empty registry the check fails yet still creates "01" to "03" and the countdown
        ' setting under the second key.
        Assert.False(LicCheck(False))
        Assert.NotNull(CkitValue("01"))
        Assert.Equal("Colection Kit", CkitValue("02"))
        Assert.NotNull(CkitValue("03"))
        Assert.Equal("1", Registry.CurrentUser.OpenSubKey("Software\BTINFOX\BTKIT0010100SWCK2010").GetValue("SupressCountDownMessage"))
    End Sub

    <Theory>
    <InlineData(True, "2026/01/01 00:00:00")>   ' the licence library refuses
    <InlineData(True, "now")>                   ' boot within 30 s of a failure: skipped
    <InlineData(False, "not a date")>           ' unreadable "01": caught
    Public Sub LicCheckRewrites01OnEveryRoute(ByVal boot As Boolean, ByVal last As String)
        Dim key = Registry.CurrentUser.CreateSubKey(CkitKey)
        ' For "now", "01" is set to two seconds ago; the quoted separators keep "/" and ":"
        ' whatever the culture.
        key.SetValue("01", If(last = "now", Format(Now.AddSeconds(-2), "yyyy'/'MM'/'dd HH':'mm':'ss"), last))
        key.SetValue("02", "Colection Kit")
        Assert.False(LicCheck(boot))
        ' The 1.5-second window means the two-second-old seed of the "now" case fails unless "01"
        ' is rewritten.
        Assert.InRange(CDate(CkitValue("01")), Now.AddSeconds(-1.5), Now)
    End Sub
End Class

''' <summary>線属性一括変更 behind the licence check: the selection helpers and the dialog.</summary>
Public Class LineAttributeTests
    Private ReadOnly swApp As New SldWorks("32.0.0")
    Private ReadOnly drawing As New DrawingDoc
    ''' <summary>
    ''' Only the first two are selected; items(2) is the unselected control.
    ''' </summary>
    Private ReadOnly items As SketchSegment() = {New SketchSegment, New SketchSegment, New SketchSegment}

    Public Sub New()
        drawing.Layers.Names.AddRange({"0", "寸法", "外形"})
        drawing.Selection.Selected.AddRange({items(0), items(1)})
        swApp.Document = drawing
        ' Load reads the active document through Ckit.swApplication, so the dialog finds this
        ' drawing.
        Ckit.swApplication = swApp
    End Sub

    ''' <summary>Shows the dialog as DrawItem does, driving it with drive once it is shown.</summary>
    Private Sub ShowDialog(ByVal drive As Action(Of ChangelineAttributeform))
        Using form As New ChangelineAttributeform
            ' Shown fires once the modal loop runs; drive must close the form, or ShowDialog never
            ' returns.
            AddHandler form.Shown, Sub() drive(form)
            form.ShowDialog()
        End Using
    End Sub

    <Fact>
    Public Sub CkSelectEdgeCountsAndSetDisSelClears()
        Assert.Equal(0, CkSelectEdge(New SldWorks("32.0.0")))
        Assert.Equal(2, CkSelectEdge(swApp))
        SetDisSel(swApp)
        Assert.Equal(0, CkSelectEdge(swApp))
    End Sub

    <Fact>
    Public Sub DialogChangesTheSelectedItemsOnly()
        ShowDialog(
            Sub(form)
                form.ButtonColor.BackColor = Color.FromArgb(255, 0, 0)
                Using timer As New Timer With {.Interval = 100}
                    ' ButtonColor_Click blocks in the colour dialog, so this clicks OK on the
                    ' last-opened form, which keeps the preset red.
                    AddHandler timer.Tick, Sub() Application.OpenForms.Cast(Of Form).Last().Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                    timer.Start()
                    form.ButtonColor.PerformClick()
                End Using
                form.CheckBoxColor.Checked = True
                form.ComboBoxLineStyle.SelectedItem = "HIDDEN"
                form.CheckBoxWidth.Checked = True
                form.TextBoxWidth.Text = "0.354"
                form.CheckBoxLayer.Checked = True
                form.ComboBoxLayer.SelectedItem = "外形"
                form.CheckBoxStyle.Checked = True
                form.ButtonOK.PerformClick()
            End Sub)

        For Each item In {items(0), items(1)}
            Assert.Equal(&HFF, item.Color)
            Assert.Equal("HIDDEN", item.Style)
            ' Compared to 10 decimal places: 0.354 mm is expected as 0.00035 m.
            Assert.Equal(0.00035, item.Width, 10)
            Assert.Equal("外形", item.Layer)
        Next
        Assert.Equal(0, items(2).Color)
        Assert.Equal("CONTINUOUS", items(2).Style)
        Assert.Equal("", items(2).Layer)
    End Sub

    <Fact>
    Public Sub EmptyThicknessKeepsTheDialogOpenAndCancelChangesNothing()
        Dim captions As List(Of String) = Nothing
        ShowDialog(
            Sub(form)
                form.CheckBoxColor.Checked = True
                form.CheckBoxStyle.Checked = True
                form.CheckBoxWidth.Checked = True
                form.CheckBoxLayer.Checked = True
                ' An empty thickness with every box ticked gives one warning, captioned with the
                ' tool name, and the form stays shown.
                captions = JobTests.Answering(Sub() form.ButtonOK.PerformClick())
                Assert.True(form.Visible)
                form.ButtonCancel.PerformClick()
            End Sub)
        Assert.Equal({SwAddin.TOOLNAME}, captions)
        ' An unset Width of 0 prints as "0", so every item, selected or not, is unchanged.
        Assert.All(items, Sub(item) Assert.Equal("CONTINUOUS|0|0|", item.Style & "|" & item.Color & "|" & item.Width & "|" & item.Layer))
    End Sub
End Class
