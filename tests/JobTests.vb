' The jobs as the program joins them: each command goes through Main.autocad, and the drawing is
' read back from the running AutoCAD stand-in, attached to as the program attaches to it.
Public Class JobTests
    ' What the work prints to standard output, a line each.
    Private Shared Function Printed(ByVal work As Action) As String()
        Dim screen As New IO.StringWriter
        Dim before As IO.TextWriter = Console.Out
        Console.SetOut(screen)
        Try
            work()
        Finally
            ' Restoring in Finally means an exception or failed assertion inside work still
            ' returns Console.Out to the real writer for the tests that follow.
            Console.SetOut(before)
        End Try
        ' Splitting on both CRLF and LF gives the same lines whichever newline the platform
        ' writes; blank printed lines are dropped as well.
        Return screen.ToString().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Shared Function Run(ByVal ParamArray commands As String()) As String()
        Return Printed(Sub()
                           For Each command As String In commands
                               ' Every command goes through Main.autocad in order inside one
                               ' capture, so the result is each command's reply in sequence, for
                               ' example {"getCad,OK", "hi!,OK"} for Run("getCad", "hi!").
                               Main.autocad(command)
                           Next
                       End Sub)
    End Function

    Private Shared Function Drawing() As AutoCAD.Document
        ' GetObject with only a class resolves to RunningObjects.GetObject, which hands back the
        ' one application made in this process, so this reads the document the commands wrote to:
        ' the last one added.
        Return GetObject(, "AutoCAD.Application").ActiveDocument
    End Function

    ' Runs the getEntities command with a new temporary file in place of {0}, and reads that file.
    Private Shared Function Exported(ByVal command As String) As String()
        Dim file As String = IO.Path.GetTempFileName()
        ' The command's last reply must be the OK line before the file is read.
        Assert.Equal("getEntities,OK", Run(String.Format(command, file)).Last())
        Return IO.File.ReadAllLines(file)
    End Function

    <Fact>
    Public Sub AttachesToTheRunningAutocad()
        Assert.Equal({"getCad,OK", "getCad1,OK", "hi!,OK"}, Run("getCad", "getCad1", "hi!"))
    End Sub

    <Fact>
    Public Sub AddsLayersOnAndUnlocked()
        Run("newDocument")
        Assert.Equal({"addLayer,OK", "getLayerNames,OK,0,walls", "addLayer,Err"}, Run("addLayer,walls", "getLayerNames", "addLayer"))
        ' Index 1 is walls because index 0 holds layer 0, which every Layers starts with.
        Dim walls As AutoCAD.Layer = Drawing().Layers.Item(1)
        walls.LayerOn = False
        walls.Lock = True
        ' Layers.Add returns the existing walls layer rather than a second one, so this shows
        ' addLayer turning a known layer back on and unlocking it while the list keeps one walls.
        Assert.Equal({"addLayer,OK", "getLayerNames,OK,0,walls"}, Run("addLayer,walls", "getLayerNames"))
        Assert.True(walls.LayerOn)
        Assert.False(walls.Lock)
    End Sub

    <Fact>
    Public Sub DrawsEachKindInItsColour()
        Run("newDocument")
        ' The last text command lacks its height and gives no entity, which is why six are
        ' expected below; "/@" in the text field comes out as a comma.
        Run("draw,3dmesh,1,2,3,0,0,0,0,1,0,0,1,1,0,0,1,0", "draw,pline2d,4,5,6,0,0,0,10,0,10,5",
            "draw,line3d,4,5,6,0,1,2,3,4,5,6", "draw,arc,7,8,9,0,1,2,3,90,180",
            "draw,circle,255,255,255,0,5,5,2", "draw,text,10,11,12,a/@b,1,2,2.5,0", "draw,text,1,2,3,short,1,2")
        Dim drawn As AutoCAD.ModelSpace = Drawing().ModelSpace
        Assert.Equal({"AcDbPolygonMesh", "AcDbPolyline", "AcDbLine", "AcDbArc", "AcDbCircle", "AcDbText"}, drawn.Select(Function(ent) ent.ObjectName))
        Assert.Equal({"1,2,3", "4,5,6", "4,5,6", "7,8,9", "255,255,255", "10,11,12"},
                     drawn.Select(Function(ent) String.Join(",", ent.TrueColor.Red, ent.TrueColor.Green, ent.TrueColor.Blue)))
        ' The command lists the corners as (1,1,0) then (0,1,0), and the mesh stores them the
        ' other way round.
        Assert.Equal({0.0, 0, 0, 1, 0, 0, 0, 1, 0, 1, 1, 0}, CType(drawn(0), AutoCAD.Mesh).Coordinates)
        Assert.Equal({0.0, 0, 10, 0, 10, 5}, CType(drawn(1), AutoCAD.Polyline).Coordinates)
        Dim line As AutoCAD.Line = drawn(2)
        Assert.Equal({1.0, 2, 3, 4, 5, 6}, line.StartPoint.Concat(line.EndPoint))
        Dim arc As AutoCAD.Arc = drawn(3)
        ' Two-dimensional points get z = 0, so centre 1,2 becomes {1, 2, 0}.
        Assert.Equal({1.0, 2, 0, 3}, arc.Center.Concat({arc.Radius}))
        ' The command gives degrees and the arc holds radians: 90 becomes π/2 and 180 becomes π,
        ' compared to six decimal places.
        Assert.Equal(Math.PI / 2, arc.StartAngle, 6)
        Assert.Equal(Math.PI, arc.EndAngle, 6)
        Dim circle As AutoCAD.Circle = drawn(4)
        Assert.Equal({5.0, 5, 0, 2}, circle.Center.Concat({circle.Radius}))
        Dim text As AutoCAD.Text = drawn(5)
        Assert.Equal("a,b", text.TextString)
        Assert.Equal({1.0, 2, 0, 2.5}, text.InsertionPoint.Concat({text.Height}))
    End Sub

    <Fact>
    Public Sub ExportsTheVisibleEntitiesOfTheListedLayers()
        Run("newDocument", "draw,circle,255,0,0,0,5,5,2", "draw,line3d,0,255,0,0,0,0,0,1,1,1", "draw,circle,0,0,255,0,1,1,1")
        Dim drawn As AutoCAD.ModelSpace = Drawing().ModelSpace
        drawn(1).Layer = "walls"
        drawn(2).Visible = False
        ' An exported record is a blank-led line, then the object name, layer, red, green, blue
        ' and the point and size numbers with z filled in.
        Dim circle As String() = {" ", "AcDbCircle", "0", "255", "0", "0", "5", "5", "0", "2"}
        Dim line As String() = {" ", "AcDbLine", "walls", "0", "255", "0", "0", "0", "0", "1", "1", "1"}
        Dim ending As String() = {"  ", "Autocad Eof"}
        ' Only layer 0 is listed, so the walls line is left out, and the hidden blue circle is
        ' skipped as well.
        Dim replies As String() = Run("getEntities,Console,0,0,0")
        Assert.Equal({"AcDbCircle"}.Concat(circle).Concat(ending).Concat({"AcDbCircle"}).Concat(circle).Concat(ending).Concat({"getEntities,OK"}), replies)
        ' "0::walls" lists two layers, so the line follows the circle in drawing order.
        Assert.Equal(circle.Concat(line).Concat(ending), Exported("getEntities,{0},0,0,0::walls"))
        Drawing().PickfirstSelectionSet.Add(drawn(1))
        ' With 1 in the field after the file, the export reads the picked set, which here holds
        ' only the line.
        Assert.Equal(line.Concat(ending), Exported("getEntities,{0},1,0,walls"))
        ' One field short of the command's full form gives Err.
        Assert.Equal({"getEntities,Err"}, Run("getEntities,Console,0,0"))
    End Sub

    <Fact>
    Public Sub NewDocumentTakesLaterDrawsAndExports()
        ' Without newDocument this draws into whatever document is active, possibly one left by
        ' another test, because the application lives for the whole process.
        Run("draw,circle,255,0,0,0,5,5,2")
        Dim first As AutoCAD.Document = Drawing()
        Dim count As Integer = first.ModelSpace.Count
        Run("newDocument", "draw,line3d,0,255,0,0,0,0,0,1,1,1")
        ' newDocument adds a document that becomes active, so later draws and exports go there and
        ' the first document's count stays as it was.
        Assert.NotSame(first, Drawing())
        Assert.Equal(count, first.ModelSpace.Count)
        Assert.Equal({" ", "AcDbLine"}, Exported("getEntities,{0},0,0,0").Take(2))
    End Sub

    <Fact>
    Public Sub ChangesAndRegeneratesTheView()
        Dim cad As AutoCAD.Application = GetObject(, "AutoCAD.Application")
        Dim regenerations As Integer = cad.Regenerations
        Assert.Equal({"zoom2p,OK"}, Run("zoom2p,1,2,3,4"))
        Assert.Equal({1.0, 2, 0, 3, 4, 0}, cad.ZoomCorner1.Concat(cad.ZoomCorner2))
        Assert.False(cad.ZoomedToAll)
        Assert.Equal({"zoomAll,OK", "update,OK"}, Run("zoomAll", "update"))
        Assert.True(cad.ZoomedToAll)
        ' The three commands call Update twice between them.
        Assert.Equal(regenerations + 2, cad.Regenerations)
    End Sub

    <Fact>
    Public Sub PublicCallsWriteTheLayersAndCountThePicked()
        Run("newDocument", "addLayer,walls", "draw,circle,255,0,0,0,5,5,2", "draw,circle,255,0,0,0,5,5,3")
        Dim autocad As New AutocadCom
        ' GetCadApp attaches to the same running application that the commands drew into.
        Assert.True(autocad.GetCadApp())
        Dim file As String = IO.Path.GetTempFileName()
        autocad.writeAutoCadLayers(file)
        Assert.Equal({"0", "walls", "  ", "Autocad Eof"}, IO.File.ReadAllLines(file))
        Dim drawn As AutoCAD.ModelSpace = Drawing().ModelSpace
        drawn(1).Visible = False
        Drawing().PickfirstSelectionSet.AddRange(drawn)
        Dim nEnt, n As Long
        autocad.getFromCad1(nEnt, n)
        ' Both circles are picked and the second is hidden, so a count of 1 shows that hidden
        ' entities are not counted.
        Assert.Equal(1, nEnt)
    End Sub

    <Fact>
    Public Sub OlderCopyRunsAgainstTheSameStandIns()
        Run("newDocument")
        Dim older As New VbAutocad
        ' VbAutocad attaches to the same application, and its AddEntity takes points without the
        ' colour fields yet stores the mesh corners in the same reordered way.
        Assert.True(older.GetCadApp())
        older.Addlayer("walls")
        older.AddEntity("3dmesh,0,0,0,1,0,0,1,1,0,0,1,0")
        Assert.Equal("0,walls", older.getLayerNames())
        Assert.Equal({0.0, 0, 0, 1, 0, 0, 0, 1, 0, 1, 1, 0}, CType(Drawing().ModelSpace(0), AutoCAD.Mesh).Coordinates)
        Assert.Equal({"  ", "Autocad Eof", "after"}, Printed(Sub()
                                                                 older.writeAutoCad("Console", 0, 0, "0")
                                                                 ' The "after" line shows that writeAutoCad's output
                                                                 ' ends with the two end-marker lines and the call
                                                                 ' returns.
                                                                 Console.WriteLine("after")
                                                             End Sub))
    End Sub
End Class
