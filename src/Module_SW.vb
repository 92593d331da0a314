' Small helpers for the line-attribute tool: parsing colors from hex text, setting layers and
' naming line styles, formatting two-digit hex, rounding, and counting or clearing the selection
' in the active document. The selection helpers take the SldWorks instance and return 0 or do
' nothing when no document is active.
Option Explicit On

Imports Microsoft.Win32
Imports System.Math
Imports System.Windows.Forms
Imports SolidWorks.Interop.sldworks
Imports System
Imports System.Drawing
Imports System.Windows.Forms.Form
Imports SolidWorks.Interop.swconst
Imports SolidWorksTools
Imports SolidWorksTools.File

Module Module_SW

    ''' <summary>
    ''' Val reads the text as hex and Color.FromArgb treats the integer as packed ARGB with alpha in
    ''' the top byte, so "FF0000" gives alpha 0, red FF.
    ''' </summary>
    Function GetColorObj(ByVal strcolor As String) As Object
        Dim lcolor As String
        lcolor = LCase(strcolor)
        GetColorObj = Color.FromArgb(CInt(Val("&H" & lcolor)))
    End Function
    'レイヤー類

    'オブジェクトレイヤー名を設定する
    Sub SetLayerName(ByVal oObj As Object, ByVal name As String)
        Try
            oObj.Layer = name
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Any value outside the eight swLineStyles_e cases returns an empty string.
    ''' </summary>
    Function GetLineStyleName(ByVal n As Integer) As String
        Dim st As String
        st = ""

        Select Case n
            Case swLineStyles_e.swLineCONTINUOUS '0
                st = "CONTINUOUS"
            Case swLineStyles_e.swLineHIDDEN '1
                st = "HIDDEN"
            Case swLineStyles_e.swLinePHANTOM '2
                st = "PHANTOM"
            Case swLineStyles_e.swLineCHAIN '3
                st = "CHAIN"
            Case swLineStyles_e.swLineCENTER '4
                st = "CENTER"
            Case swLineStyles_e.swLineSTITCH '5
                st = "STITCH"
            Case swLineStyles_e.swLineCHAINTHICK '6
                st = "CHAIN_THICK"
            Case swLineStyles_e.swLineDEFAULT '7
                st = "DEFAULT"
        End Select
        GetLineStyleName = st
    End Function
    ''' <summary>
    ''' Splits n into high and low nibbles: 171 gives 10 and 11, so "AB". Only 0 to 255 gives two
    ''' digits; 300 gives high 18, which matches no case, and low 12, so just "C".
    ''' </summary>
    Function GetTentoSixTstr(ByVal n As Integer) As String
        Dim st As String
        st = ""
        Dim t1 As Integer
        Dim t0 As Integer
        t1 = n \ 16
        t0 = n Mod 16
        Select Case t1 '16
            Case 0 To 9
                st = t1.ToString
            Case 10
                st = "A"
            Case 11
                st = "B"
            Case 12
                st = "C"
            Case 13
                st = "D"
            Case 14
                st = "E"
            Case 15
                st = "F"
        End Select
        Select Case t0 '1
            Case 0 To 9
                st = st & t0.ToString
            Case 10
                st = st & "A"
            Case 11
                st = st & "B"
            Case 12
                st = st & "C"
            Case 13
                st = st & "D"
            Case 14
                st = st & "E"
            Case 15
                st = st & "F"
        End Select
        GetTentoSixTstr = st
    End Function

    '--------------------------------
    '　四捨五入処理
    '--------------------------------
    Function marume(ByVal A As Double, ByVal I As Integer) As Double
        '小数点以下の保存桁数: I
        Dim P As Double
        P = 10 ^ I
        marume = Int(A * P + 0.5) / P
    End Function

    '選択されているアイテムの数を返す(ドキュメントが無ければ0)
    Function CkSelectEdge(ByVal swApp As SldWorks) As Integer
        Dim swModel As ModelDoc2
        swModel = swApp.ActiveDoc
        If swModel Is Nothing Then
            Return 0
        End If
        ' A mark of -1 counts selections made with any mark.
        CkSelectEdge = swModel.SelectionManager.GetSelectedObjectCount2(-1)
    End Function

    '選択を解除する
    Sub SetDisSel(ByVal swApp As SldWorks)
        Dim swModel As ModelDoc2
        swModel = swApp.ActiveDoc
        If swModel IsNot Nothing Then
            swModel.ClearSelection2(True)
        End If
    End Sub
End Module
