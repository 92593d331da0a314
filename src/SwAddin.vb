' A COM-visible SolidWorks add-in. Registration writes an HKLM Addins key and an HKCU
' AddInsStartup key from the SwAddin attribute. On connect it first checks the SolidWorks major
' version, then LicCheck(True), and only then adds a drawing menu item and, once per shared parent
' menu, the license items. Menu callbacks are bound by method-name strings ("DrawItem",
' "PririmexLHenkyaku", "PririmexLkcheck"), so renaming those methods breaks the menus. DrawItem
' checks the license again, requires a selection, shows the form modally and clears the selection.
Option Explicit On

Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports SolidWorksTools
Imports SolidWorksTools.File
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Drawing
Imports System
Imports System.Math                      '//ライセンスチェック専用
Imports System.Collections.Generic       '//ライセンスチェック専用
Imports System.Linq                      '//ライセンスチェック専用
Imports System.Text                      '//ライセンスチェック専用
Imports ValdaTix.MTimeCheck


<Guid("39E19049-3678-409A-ADA1-7104C972D97A")> _
<ComVisible(True)> _
<SwAddin( _
    Description:="ValdaTix description", _
    Title:="ValdaTix", _
    LoadAtStartup:=True _
    )> _
Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    Private WithEvents iSwApp As SldWorks
    ''' <summary>
    ''' Cookie from SolidWorks that identifies this add-in; SetAddinCallbackInfo and AddMenuItem3
    ''' use it to route menu callbacks to this instance.
    ''' </summary>
    Private addinID As Integer

    Public Const TOOLNAME = "線属性一括変更ツール"

    '==========================================
    'Public property for the SolidWorks application
    Public ReadOnly Property SwApp As SldWorks
        Get
            Return iSwApp
        End Get
    End Property
    '==========================================

#Region "SolidWorks Registration"

    ''' <summary>
    ''' Called by COM registration. If the class had no SwAddin attribute, SWattr stays Nothing and
    ''' the Description write throws the NullReferenceException handled below. LoadAtStartup is
    ''' stored as a DWORD default value under AddInsStartup.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal t As Type)
        Dim SWattr As SwAddinAttribute = Nothing

        Dim attrs() As Object = System.Attribute.GetCustomAttributes(GetType(SwAddin), GetType(SwAddinAttribute))

        If attrs.Length > 0 Then
            SWattr = DirectCast(attrs(0), SwAddinAttribute)
        End If

        Try
            Dim rk As Microsoft.Win32.RegistryKey = Registry.LocalMachine
            Dim Addinkey As Microsoft.Win32.RegistryKey = Registry.CurrentUser

            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            Dim addinkey1 As Microsoft.Win32.RegistryKey = rk.CreateSubKey(keyname)
            addinkey1.SetValue(Nothing, 0)
            addinkey1.SetValue("Description", SWattr.Description)
            addinkey1.SetValue("Title", SWattr.Title)

            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"

            Dim addinkey2 As Microsoft.Win32.RegistryKey = Addinkey.CreateSubKey(keyname)
            addinkey2.SetValue(Nothing, SWattr.LoadAtStartup, Microsoft.Win32.RegistryValueKind.DWord)
        Catch nulE As NullReferenceException
            Console.WriteLine("There was a problem registering this dll: SWattr is null.\n " + nulE.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: SWattr is null.\n" + nulE.Message)
        Catch e As Exception
            Console.WriteLine("There was a problem registering this dll: " + e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem registering this dll: " + e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' DeleteSubKey throws when a key is absent, so a partly removed registration is reported
    ''' through the general handler.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Try
            Dim rk As Microsoft.Win32.RegistryKey = Registry.LocalMachine
            Dim Addinkey As Microsoft.Win32.RegistryKey = Registry.CurrentUser
            Dim keyname As String = "SOFTWARE\SolidWorks\Addins\{" + t.GUID.ToString() + "}"
            rk.DeleteSubKey(keyname)

            keyname = "Software\SolidWorks\AddInsStartup\{" + t.GUID.ToString() + "}"
            Addinkey.DeleteSubKey(keyname)
        Catch nulE As NullReferenceException
            Console.WriteLine("There was a problem unregistering this dll: SWattr is null.\n " + nulE.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: SWattr is null.\n" + nulE.Message)
        Catch e As Exception
            Console.WriteLine("There was a problem unregistering this dll: " + e.Message)
            System.Windows.Forms.MessageBox.Show("There was a problem unregistering this dll: " + e.Message)
        End Try
    End Sub

#End Region

#Region "SolidWorks Add-in Callbacks"

    ''' <summary>
    ''' Order matters: callback info first, then the version gate, then the license check, then
    ''' menus; each gate returns False, so a refused connect adds no menus.
    ''' </summary>
    Public Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW

        iSwApp = DirectCast(ThisSW, SldWorks)
        addinID = Cookie

        Ckit.swApplication = CType(ThisSW, SldWorks)   '//ライセンスチェック専用

        Dim RetB As Boolean                 '//ライセンスチェック専用
        Dim swVer As Double                 '//ライセンスチェック専用
        Dim StrMsg As String                '//ライセンスチェック専用
        Dim iWCount As Integer              '//ライセンスチェック専用
        Dim iWmain As Integer               '//ライセンスチェック専用
        Dim objTemp As Object               '//ライセンスチェック専用
        Dim dateInvalid = DefautDate

        ' Must precede AddMenuItem3, because the callback names given there are resolved against
        ' the object registered here.
        iSwApp.SetAddinCallbackInfo(0, Me, addinID)

        '=================================================
        ' License Check 06-20-2024
        '=================================================
        swVer = Val(Left(iSwApp.RevisionNumber(), 2))  ' SolidWorksのバージョン番号の取得
        ' Major numbers 31 to 33 pass; the message below treats 34 as 2026.
        If (swVer < 31) Or (swVer > 33) Then
            Dim rkey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If rkey IsNot Nothing Then
                dateInvalid = CDate(CStr(rkey.GetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))))
                Dim currDate As TimeSpan = (CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - dateInvalid)
                ' "99" holds the time of the last warning. A reload 0.5 to 30 seconds later
                ' refuses quietly without a message; a missing "99" defaults to now, giving about
                ' 0 seconds, so the message is shown.
                If (currDate.TotalSeconds >= 0.5) And (currDate.TotalSeconds <= 30) Then   ' 指定秒数(0.5～30秒)の間は表示しない
                    Return False
                End If
            End If

            StrMsg = "現在、使用中のツールはSolidWorks2025対応版です。" & vbCr & vbCr
            If swVer = 34 Then
                StrMsg = StrMsg & "SolidWorks2026は、未対応バージョンのため、組込を中止します。"
            Else
                StrMsg = StrMsg & "未対応バージョンのため、組込を中止します。"
            End If
            MsgBox(StrMsg, vbExclamation + 0, "ＣＡＤ便利ツール")
            ' rkey is Nothing when the product key does not exist yet, so the key is created just
            ' to store the warning time.
            If rkey IsNot Nothing Then
                rkey.SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            Else
                Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010").SetValue("99", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If

            Return False
        End If
        '//ライセンスチェックは最上流でチェックし引っかかればすぐリターン
        '読み込み時はカウントダウンのみ出力やツールバー、メニューバー等に表示しないためのオプションを追加
        RetB = LicCheck(True)
        If RetB = False Then
            Return False
        End If
        '//メニューバー関連
        'SolidWorksのメインメニュー(最上部に表示されるメニュー)に項目を追加
        iSwApp.AddMenuItem3(swDocumentTypes_e.swDocDRAWING, addinID, TOOLNAME & "@コレクションキットR", 0, "DrawItem", "", "線属性一括変更", "")

        Ckit.g_AddinMenuSW = 1   ' 登録するの意味
        ' If the parent menu already contains a "ライセンス返却" entry, the flag drops to 0 and the
        ' license items are not added a second time.
        iWCount = iSwApp.Frame().GetSubMenuCount(swDocumentTypes_e.swDocNONE, "コレクションキットR") '// subMenuカウント
        If iWCount > 0 Then
            objTemp = iSwApp.Frame().GetSubMenus(swDocumentTypes_e.swDocNONE, "コレクションキットR")
            For iWmain = 0 To iWCount - 1
                If objTemp(iWmain) = "ライセンス返却" Then
                    Ckit.g_AddinMenuSW = 0   ' 登録しないの意味
                    Exit For
                End If
            Next iWmain
        End If
        If Ckit.g_AddinMenuSW = 1 Then
            ' The parent menu is added before its children; a position of -1 places each item at
            ' the end.
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "@コレクションキットR", -1, "", "", "コレクションキットR", "") '// 親メニューの登録
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "ライセンス返却@コレクションキットR", -1, "PririmexLHenkyaku", "", "コレクションキットR", "") '// ライセンス返却
            iSwApp.AddMenuItem3(swDocumentTypes_e.swDocNONE, addinID, "残日数表示@コレクションキットR", -1, "PririmexLkcheck", "", "コレクションキットR", "") '// 期間表示
        End If
        Return True


    End Function

    ''' <summary>
    ''' Only the drawing menu item is removed here, and it is removed before the application
    ''' reference is released.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW

        iSwApp.RemoveMenu(swDocumentTypes_e.swDocDRAWING, TOOLNAME & "@コレクションキットR", "")

        System.Runtime.InteropServices.Marshal.ReleaseComObject(iSwApp)
        iSwApp = Nothing
        'The addin _must_ call GC.Collect() here in order to retrieve all managed code pointers 
        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return True
    End Function

#End Region


#Region "menu"

    ''' <summary>
    ''' The form is created up front and disposed on every exit path. LicCheck(False) skips the
    ''' 30-second shortcut but still rewrites "01" and may show the daily countdown.
    ''' </summary>
    Sub DrawItem()
        Dim changelineattributeform As New ChangelineAttributeform
        If LicCheck(False) = False Then
            MsgBox("ライセンスの取得ができないため実行できません。", vbExclamation, "ＣＡＤ便利ツール")
            changelineattributeform.Dispose()
            Exit Sub
        End If

        ' CkSelectEdge also returns 0 when no document is active, so this message covers both
        ' cases.
        If CkSelectEdge(iSwApp) = 0 Then
            MsgBox("変更したい線やアノテーションなどを選択してから起動してください", vbOKOnly, TOOLNAME)
            changelineattributeform.Dispose()
            Exit Sub
        End If
        ' Modal; once the form closes, the selection in the active document is cleared.
        changelineattributeform.ShowDialog()
        changelineattributeform.Dispose()
        SetDisSel(iSwApp)
    End Sub
#End Region

#Region "license_check"
    'ライセンスチェック関数 取り扱い注意
    Sub PririmexLkcheck()
        ' Thin wrappers exist because menu callbacks are looked up by name on this class, not in
        ' the module.
        Lkcheck()
    End Sub
    Sub PririmexLHenkyaku()
        Henkyaku()
    End Sub

#End Region

End Class
