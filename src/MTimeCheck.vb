' Decides whether the add-in may run by combining registry state under HKCU with checks in the
' native licensing DLL. LicCheck keeps three text timestamps or markers under the product key:
' "01" is the time of the last check and is rewritten on every path, "02" holds "Collection Kit"
' after success and "Colection Kit" after any failure, and "03" is the day the countdown last
' appeared. NeedShowCountDown reads "03" so that the countdown dialog appears at most once per
' calendar day. The constants are passed unchanged to the DLL.
Option Explicit On

Imports Microsoft.Win32
Imports System
Imports System.Runtime.InteropServices

Module MTimeCheck

    '/// 各ソース毎に異なるプロパティ以下を変更してください<<<
    Public Const PROGRAM_ID As String = "BTKIT0010100SWCK2010"      ' プログラムID
    Public Const FLAG_TRIAL As String = "0"                           ' トライアルとは(1:買い取り無し 0:買い取りあり)
    Public Const SW_TERGET_VERSION As String = "SW2023/SW2024/SW2025"
    Public Const TRIAL_DURATION As String = "30"
    ' 各ソース毎に異なるプロパティ以上を変更してください >>>

    '/// 以下は変更しないこと<<<
    '(外部関数)================================================================
    Private Declare Function sShowCountDownDialog Lib "btm64si.dll" (ByVal szProgramID As String, ByVal sMode As String) As Boolean
    Private Declare Function swRegularLicenseCheck2 Lib "btm64si.dll" (ByVal szProgramID As String) As Boolean
    Private Declare Function sEnviromentInitialize Lib "btm64si.dll" (ByVal szProgramID As String, ByVal szTrialOnly As String, ByVal szTarget As String, ByVal szUseDay As String) As Boolean

    ''' <summary>
    ''' Fallback for missing timestamps; because it lies far in the past, a first run always counts
    ''' as a new day and shows the countdown.
    ''' </summary>
    Public ReadOnly DefautDate As Date = "2010/03/01"

    ''' <summary>
    ''' With isBootSequence True, a failure marker plus a last check 0 to 30 seconds ago returns
    ''' False at once without calling the DLL. For example, "01" written 10 seconds ago with
    ''' "Colection Kit" returns False; 31 seconds ago runs the full check.
    ''' </summary>
    Public Function LicCheck(ByVal isBootSequence As Boolean) As Boolean
        Dim rkey As RegistryKey

        Try

            Dim strProductBOOT As String
            Dim strLastDateBOOT As String

            rkey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If rkey Is Nothing Then
                rkey = Registry.CurrentUser.CreateSubKey("Software\CKIT\BTKIT0010100SWCK2010")
                rkey.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                rkey.SetValue("02", "Collection Kit")
                rkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                strLastDateBOOT = CStr(DefautDate)
            Else
                ' Values are stored as "yyyy/MM/dd HH:mm:ss" text and parsed back with CDate;
                ' missing ones fall back to DefautDate, and a missing "02" counts as the failure
                ' marker.
                Dim strLastDateAPL As String = CStr(rkey.GetValue("01", DefautDate))
                strProductBOOT = CStr(rkey.GetValue("02", "Colection Kit"))
                strLastDateBOOT = CStr(rkey.GetValue("03", DefautDate))

                Dim lastDateAPL As Date = CDate(strLastDateAPL)
                ' Formatting and reparsing drops the sub-second part, so "now" has the same
                ' precision as the stored value.
                Dim computerDate As Date = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
                Dim elapsedFromLastCheck As TimeSpan = computerDate - lastDateAPL

                If (isBootSequence = True) Then
                    If strProductBOOT = "Colection Kit" _
                           AndAlso (elapsedFromLastCheck.TotalSeconds >= 0) _
                           And (elapsedFromLastCheck.TotalSeconds <= 30) Then
                        Return False
                    End If
                End If
            End If

            ' The BTINFOX key and its SupressCountDownMessage value are written only when the key
            ' is first created; an existing key is left as it is.
            Dim skey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\BTINFOX\BTKIT0010100SWCK2010", True)
            If skey Is Nothing Then
                skey = Registry.CurrentUser.CreateSubKey("Software\BTINFOX\BTKIT0010100SWCK2010")
                skey.SetValue("SupressCountDownMessage", "1")
            End If

            'ライセンスCheck 0(トライアル無し) Or 1(トライアル版)
            If sEnviromentInitialize(PROGRAM_ID, FLAG_TRIAL, SW_TERGET_VERSION, TRIAL_DURATION) = False Then
                rkey.SetValue("02", "Colection Kit")

                Return False
            End If

            'ライセンスチェック
            If swRegularLicenseCheck2(PROGRAM_ID) = False Then
                'アドイン起動時、月表示を残日数にするために
                'KeyDiskに書き込み、skip時もカウントダウンの表示がでるようにする
                rkey.SetValue("02", "Colection Kit")
                Return False
            End If


            ' This is reached only when both DLL checks passed, and only then is the success
            ' marker recorded.
            My.Computer.FileSystem.CreateDirectory("c:\Pririmex_SWUtility")
            rkey.SetValue("02", "Collection Kit")   '//ライセンスOKを記録


            ' "03" is read before this point, so the comparison uses the previous countdown day;
            ' the dialog result becomes LicCheck's result.
            If NeedShowCountDown(CDate(strLastDateBOOT)) = False Then
                Return True
            End If

            rkey.SetValue("03", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))   '//コールドブート時間を書き込み

            'カウント
            Return sShowCountDownDialog(PROGRAM_ID, "0")

        Catch ex As Exception
            ' The key is reopened because the exception may have occurred before rkey was set; the
            ' failure marker makes the next boot within 30 seconds fail fast.
            Dim rkey1 As RegistryKey
            rkey1 = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If rkey1 IsNot Nothing Then
                rkey1.SetValue("02", "Colection Kit")
            End If
            Return False
        Finally
            'すべてのルートでコールドブートデータを書き込み
            Dim rkey2 As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\CKIT\BTKIT0010100SWCK2010", True)
            If rkey2 IsNot Nothing Then
                rkey2.SetValue("01", Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss"))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Subtracts midnight of the stored day from now; Days is positive on any later calendar day. A
    ''' stored time of 23:00 with now at 00:30 the next day gives 1 day and 30 minutes, so True;
    ''' later on the same day gives 0, so False; a clock set back gives a negative value, so False.
    ''' </summary>
    Private Function NeedShowCountDown(ByVal lastCheckdate As Date) As Boolean
        Dim checkdate As TimeSpan = CDate(Format(My.Computer.Clock.LocalTime, "yyyy'/'MM'/'dd HH':'mm':'ss")) - lastCheckdate.Date
        If checkdate.Days > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

End Module
