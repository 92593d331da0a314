' Provides the two license menu actions, showing the remaining days and returning the license,
' both through the native btm64si.dll. It also holds two globals that the add-in class sets on
' connect: the SolidWorks application, and a flag that decides whether the license menu items get
' registered. Lkcheck shares the "03" registry value with LicCheck.
Option Explicit On

Imports Microsoft.Win32
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks

Module Ckit

    'グローバルフラグ
    Public g_AddinMenuSW As Integer
    Public swApplication As SldWorks

#Region "ライセンスチェック"

    'ライセンスチェック関数 取り扱い注意
    Private Declare Function sReturnLicenseInfo2 Lib "btm64si.dll" (ByVal szProgramID As String) As Boolean
    Private Declare Function sShowCountDownDialog Lib "btm64si.dll" (ByVal szProgramID As String, ByVal sMode As String) As Boolean
    ''' <summary>
    ''' Writing the current time into "03" makes LicCheck see today as the day the countdown was
    ''' last shown, so the automatic daily countdown is skipped for the rest of today; the DLL
    ''' dialog is then opened in mode "1".
    ''' </summary>
    Public Sub Lkcheck()
        Dim _Key As RegistryKey
        _Key = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
        If _Key Is Nothing Then
            'レジストリキーがなければ作成
            _Key = Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
        End If
        _Key.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
        sShowCountDownDialog("BTKIT0010100SWCK2010", "1")
    End Sub

    '// ライセンス返却
    Sub Henkyaku()
        ' Any exception, including one from the DLL call, is swallowed with no message to the
        ' user.
        Try
            If MsgBox("ライセンス返却を実行する前に、コレクションキットのアドインを解除する必要があります。" & vbCr & _
                      "解除してもよろしいですか？", vbYesNo, "ライセンス返却（アドイン解除）") = MsgBoxResult.No Then
                Exit Sub
            End If
            ' A False result covers every case where nothing was returned, so only True leads to
            ' the success message.
            If sReturnLicenseInfo2("BTKIT0010100SWCK2010") = False Then
                '// キャンセル/パスワード相違/返却可能ライセンスがないなどの
                '// 理由でライセンス返却が行われなかった場合Falseが返ります。
                MsgBox("キャンセル/パスワード相違/返却可能ライセンスがないなどのため" & vbCrLf & _
                    "ライセンス返却は行われませんでした。 ", vbOKOnly, "ライセンス返却中止")
            Else
                MsgBox("ライセンスを返却しました。", vbOKOnly, "ライセンス返却完了")
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Module
