' A plain stand-in for AutoCAD, the CAD program that ConsoleAutocad drives: no CAD system is rebuilt
' here. It holds a drawing in each document, so that what the program adds can be read back, and
' has only the members that ConsoleAutocad calls, late-bound. The view only keeps what it was asked
' to show, for a test to read.
Namespace AutoCAD

    <Runtime.InteropServices.ProgId("AutoCAD.Application")>
    Public Class Application
        Public Visible As Boolean
        Public ReadOnly Documents As New Documents
        ' The view: the two corners of the last ZoomWindow, or the whole drawing after ZoomAll.
        Public ZoomCorner1, ZoomCorner2 As Double()
        Public ZoomedToAll As Boolean
        Public Regenerations As Integer

        Public Sub New()
            Documents.Add("")
        End Sub

        ' The document added last is the active one.
        Public ReadOnly Property ActiveDocument As Document
            Get
                If Documents.Opened.Count = 0 Then Throw New InvalidOperationException("No document is open.")
                Return Documents.Opened(Documents.Opened.Count - 1)
            End Get
        End Property

        Public Sub ZoomAll()
            ZoomedToAll = True
        End Sub

        Public Sub ZoomWindow(ByVal corner1 As Double(), ByVal corner2 As Double())
            ZoomCorner1 = corner1
            ZoomCorner2 = corner2
            ZoomedToAll = False
        End Sub

        Public Sub Update()
            Regenerations += 1
        End Sub

        ' Fails, as CreateObject does, for a ProgId that no class here has.
        Public Function GetInterfaceObject(ByVal progId As String) As Object
            Return CreateObject(progId)
        End Function
    End Class

    Public Class Documents
        Friend ReadOnly Opened As New List(Of Document)

        Public Function Add(ByVal template As String) As Document
            Opened.Add(New Document)
            Return Opened(Opened.Count - 1)
        End Function
    End Class

    Public Class Document
        Public ReadOnly Layers As New Layers
        Public ReadOnly ModelSpace As New ModelSpace
        ' What the user has picked; nothing in the program picks, a test adds to it.
        Public ReadOnly PickfirstSelectionSet As New List(Of Entity)
    End Class

    Public Class Layers
        Private ReadOnly all As New List(Of Layer) From {New Layer With {.Name = "0"}}

        ' Returns the layer of that name, added when the drawing has none.
        Public Function Add(ByVal name As String) As Layer
            Dim found As Layer = all.Find(Function(layer) layer.Name = name)
            If found Is Nothing Then
                found = New Layer With {.Name = name}
                all.Add(found)
            End If
            Return found
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return all.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As Layer
            Return all(index)
        End Function
    End Class

    Public Class Layer
        Public Name As String
        Public LayerOn As Boolean = True
        Public Lock As Boolean
    End Class

    ' The entities of the drawing, in the order they were added.
    Public Class ModelSpace
        Inherits List(Of Entity)

        Private Function Drawn(Of T As Entity)(ByVal ent As T) As T
            Add(ent)
            Return ent
        End Function

        Public Function Add3DMesh(ByVal m As Integer, ByVal n As Integer, ByVal points As Double()) As Entity
            Return Drawn(New Mesh With {.Coordinates = points})
        End Function

        Public Function AddLightWeightPolyline(ByVal xy As Double()) As Entity
            Return Drawn(New Polyline With {.Coordinates = xy})
        End Function

        Public Function AddLine(ByVal startPoint As Double(), ByVal endPoint As Double()) As Entity
            Return Drawn(New Line With {.StartPoint = startPoint, .EndPoint = endPoint})
        End Function

        Public Function AddArc(ByVal center As Double(), ByVal radius As Double, ByVal startAngle As Double, ByVal endAngle As Double) As Entity
            Return Drawn(New Arc With {.Center = center, .Radius = radius, .StartAngle = startAngle, .EndAngle = endAngle})
        End Function

        Public Function AddCircle(ByVal center As Double(), ByVal radius As Double) As Entity
            Return Drawn(New Circle With {.Center = center, .Radius = radius})
        End Function

        Public Function AddText(ByVal text As String, ByVal insertionPoint As Double(), ByVal height As Double) As Entity
            Return Drawn(New Text With {.TextString = text, .InsertionPoint = insertionPoint, .Height = height})
        End Function
    End Class

    <Runtime.InteropServices.ProgId("AutoCAD.AcCmColor.20")>
    Public Class Color
        Public Red, Green, Blue As Integer

        Public Sub SetRGB(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
            Red = r
            Green = g
            Blue = b
        End Sub
    End Class

    Public MustInherit Class Entity
        Public ReadOnly ObjectName As String
        Public Layer As String = "0"
        Public Visible As Boolean = True
        Public TrueColor As New Color

        Protected Sub New(ByVal objectName As String)
            Me.ObjectName = objectName
        End Sub

        Public ReadOnly Property EntityName As String
            Get
                Return ObjectName
            End Get
        End Property
    End Class

    Public Class Mesh
        Inherits Entity
        Public Coordinates As Double()

        Public Sub New()
            MyBase.New("AcDbPolygonMesh")
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Public Coordinates As Double()
        Public Closed As Boolean
        Public Elevation As Double

        Public Sub New()
            MyBase.New("AcDbPolyline")
        End Sub
    End Class

    Public Class Line
        Inherits Entity
        Public StartPoint, EndPoint As Double()

        Public Sub New()
            MyBase.New("AcDbLine")
        End Sub
    End Class

    Public Class Circle
        Inherits Entity
        Public Center As Double()
        Public Radius As Double

        Public Sub New()
            MyBase.New("AcDbCircle")
        End Sub

        Protected Sub New(ByVal objectName As String)
            MyBase.New(objectName)
        End Sub
    End Class

    ' Angles in radians, counter-clockwise from the start angle to the end angle.
    Public Class Arc
        Inherits Circle
        Public StartAngle, EndAngle As Double

        Public Sub New()
            MyBase.New("AcDbArc")
        End Sub

        Public ReadOnly Property TotalAngle As Double
            Get
                Dim sweep As Double = (EndAngle - StartAngle) Mod (2 * Math.PI)
                Return If(sweep < 0, sweep + 2 * Math.PI, sweep)
            End Get
        End Property
    End Class

    Public Class Text
        Inherits Entity
        Public TextString As String
        Public InsertionPoint As Double()
        Public Height As Double

        Public Sub New()
            MyBase.New("AcDbText")
        End Sub

        ' Turns the text's insertion point about the base point by the angle, in radians.
        Public Sub Rotate(ByVal basePoint As Double(), ByVal angle As Double)
            Dim dx As Double = InsertionPoint(0) - basePoint(0)
            Dim dy As Double = InsertionPoint(1) - basePoint(1)
            InsertionPoint = {basePoint(0) + dx * Math.Cos(angle) - dy * Math.Sin(angle),
                              basePoint(1) + dx * Math.Sin(angle) + dy * Math.Cos(angle),
                              InsertionPoint(2)}
        End Sub
    End Class

End Namespace
