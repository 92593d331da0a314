' Stand-in for the SolidWorks interop assemblies (sldworks, swconst, swpublished) and SolidWorksTools:
' SolidWorks can't be had here. Only the members ValdaTix calls, plus what the host's part
' (the example and the tests) needs to set up a document. See README.

Namespace SolidWorks.Interop.sldworks

    Public Class SldWorks
        Private ReadOnly revision As String
        Public Callbacks As Object
        Public Document As Object
        Public ReadOnly Menus As New List(Of (DocType As Integer, Item As String, Callback As String))

        Public Sub New(ByVal revision As String)
            Me.revision = revision
        End Sub

        Public Function RevisionNumber() As String
            Return revision
        End Function

        Public ReadOnly Property ActiveDoc As Object
            Get
                Return Document
            End Get
        End Property

        Public Function SetAddinCallbackInfo(ByVal ModuleHandle As Long, ByVal AddinCallbacks As Object, ByVal Cookie As Integer) As Boolean
            Callbacks = AddinCallbacks
            Return True
        End Function

        Public Function AddMenuItem3(ByVal DocumentType As Integer, ByVal Cookie As Integer, ByVal MenuItem As String, ByVal Position As Integer, ByVal MenuCallback As String, ByVal MenuEnableMethod As String, ByVal HintString As String, ByVal BitmapFileName As String) As Integer
            Menus.Add((DocumentType, MenuItem, MenuCallback))
            Return Menus.Count
        End Function

        Public Function RemoveMenu(ByVal DocType As Integer, ByVal MenuItemString As String, ByVal CallbackFcnAndModule As String) As Boolean
            Return Menus.RemoveAll(Function(m) m.DocType = DocType AndAlso m.Item = MenuItemString) > 0
        End Function

        Public Function Frame() As Object
            Return New Frame(Me)
        End Function
    End Class

    Public Class Frame
        Private ReadOnly app As SldWorks

        Public Sub New(ByVal app As SldWorks)
            Me.app = app
        End Sub

        Public Function GetSubMenus(ByVal DocType As Integer, ByVal MenuName As String) As Object
            Return (From m In app.Menus Let parts = m.Item.Split("@"c)
                    Where m.DocType = DocType AndAlso parts(0) <> "" AndAlso parts(1) = MenuName
                    Select parts(0)).ToArray()
        End Function

        Public Function GetSubMenuCount(ByVal DocType As Integer, ByVal MenuName As String) As Integer
            Return GetSubMenus(DocType, MenuName).Length
        End Function
    End Class

    Public Class ModelDoc2
        Public ReadOnly Selection As New SelectionMgr
        Public ReadOnly Layers As New LayerMgr

        Public ReadOnly Property SelectionManager As Object
            Get
                Return Selection
            End Get
        End Property

        Public Sub ClearSelection2(ByVal All As Boolean)
            Selection.Selected.Clear()
        End Sub

        Public Function GetLayerManager() As Object
            Return Layers
        End Function
    End Class

    Public Class DrawingDoc
        Inherits ModelDoc2

        Public Sub SetLineColor(ByVal Color As Integer)
            Selection.Selected.ForEach(Sub(item) item.Color = Color)
        End Sub

        Public Sub SetLineStyle(ByVal StyleName As String)
            Selection.Selected.ForEach(Sub(item) item.Style = StyleName)
        End Sub

        Public Sub SetLineWidthCustom(ByVal Width As Double)
            Selection.Selected.ForEach(Sub(item) item.Width = Width)
        End Sub
    End Class

    Public Class SelectionMgr
        Public ReadOnly Selected As New List(Of SketchSegment)

        ''' <summary>
        ''' Mark is ignored and every selection is counted; in SolidWorks only -1 counts all, while
        ''' other marks count just the selections made with that mark.
        ''' </summary>
        Public Function GetSelectedObjectCount2(ByVal Mark As Integer) As Integer
            Return Selected.Count
        End Function

        ''' <summary>
        ''' Mark is ignored here too, unlike SolidWorks, where a mark other than -1 indexes only the
        ''' selections made with that mark.
        ''' </summary>
        Public Function GetSelectedObject6(ByVal Index As Integer, ByVal Mark As Integer) As Object
            Return Selected(Index - 1)
        End Function
    End Class

    Public Class LayerMgr
        Public ReadOnly Names As New List(Of String)

        Public Function GetLayerList() As Object
            Return Names.ToArray()
        End Function
    End Class

    ''' <summary>An item of a drawing that can be selected: its line attributes and layer.</summary>
    Public Class SketchSegment
        Public Property Color As Integer
        Public Property Style As String = "CONTINUOUS"
        Public Property Width As Double
        Public Property Layer As String = ""
    End Class

End Namespace

Namespace SolidWorks.Interop.swconst
    Public Enum swDocumentTypes_e
        swDocNONE = 0
        swDocPART = 1
        swDocASSEMBLY = 2
        swDocDRAWING = 3
    End Enum

    Public Enum swLineStyles_e
        swLineCONTINUOUS = 0
        swLineHIDDEN = 1
        swLinePHANTOM = 2
        swLineCHAIN = 3
        swLineCENTER = 4
        swLineSTITCH = 5
        swLineCHAINTHICK = 6
        swLineDEFAULT = 7
    End Enum
End Namespace

Namespace SolidWorks.Interop.swpublished
    Public Interface SwAddin
        Function ConnectToSW(ByVal ThisSW As Object, ByVal Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface
End Namespace

Namespace SolidWorksTools
    <AttributeUsage(AttributeTargets.Class)>
    Public Class SwAddinAttribute
        Inherits Attribute
        Public Property Description As String
        Public Property Title As String
        Public Property LoadAtStartup As Boolean
    End Class
End Namespace
