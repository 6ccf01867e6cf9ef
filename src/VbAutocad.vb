' Exports AutoCAD drawing data to plain text and builds simple geometry inside a running AutoCAD
' session, all through late-bound COM calls. GetCadApp must succeed first, because it fills the
' shared application, document and model space references that every other method reads. Each
' writer emits a sequence of line-based records and ends with a two-line end marker so a reader
' can tell where the data ends.
Imports System.IO
Imports System.Math
Imports System.Threading
Public Class VbAutocad
    ''' <summary>
    ''' Late-bound AutoCAD references, set only by GetCadApp and left Nothing until it succeeds.
    ''' </summary>
    Dim moSpace As Object, acadDoc, acadApp As Object

    ' Function to get the running AutoCAD application, its active document and Modelspace
    Public Function GetCadApp() As Boolean
        On Error Resume Next
        ' Get the active AutoCAD Application
        acadApp = GetObject(, "AutoCAD.Application") 'Get a reference To the AutoCAD Application.
        If (Err.Number <> 0) Then
            Err.Clear()
            GetCadApp = False
            Exit Function
        End If
        acadApp.visible = True
        ' The error state is cleared here so that only a failure to read the active document, not
        ' a failure to show the window, makes the function return False.
        Err.Clear()
        acadDoc = acadApp.ActiveDocument
        If (Err.Number <> 0) Then
            GetCadApp = False
            Exit Function
        End If
        moSpace = acadApp.ActiveDocument.ModelSpace
        GetCadApp = True
    End Function
    ''' <summary>
    ''' Creates the named layer through the Layers collection, then switches it on and unlocks it.
    ''' </summary>
    Public Sub Addlayer(ByVal lname As String)
        Dim acadly As Object
        acadly = acadApp.ActiveDocument.Layers
        With acadly.Add(lname)
            .layerOn = True
            .lock = False
        End With
    End Sub
    ''' <summary>
    ''' Joins the layer names with commas and adds no trailing comma: the loop stops one short of
    ''' the last layer, which is appended bare. With three layers, indexes 0 and 1 get a comma and
    ''' index 2 is added on its own.
    ''' </summary>
    Public Function getLayerNames() As String
        Dim retval As String
        retval = ""
        For i As Integer = 0 To acadDoc.Layers.Count - 2
            retval = retval + acadDoc.Layers.Item(i).name
            retval = retval + ","
        Next
        retval = retval + acadDoc.Layers.Item(acadDoc.Layers.Count - 1).name
        getLayerNames = retval
    End Function
    Public Sub getFromCad1(ByRef nEnt As Long, ByRef N As Long)
        Dim ent As Object
        Dim lname As String
        Dim ne As Long
        Dim nVertices As Long
        ne = 0
        nVertices = 0
        ' Counts only the visible entities in the pickfirst selection; a hidden entity jumps to
        ' label 100 and is not counted.
        For Each ent In acadDoc.PickfirstSelectionSet
            If ent.Visible = False Then GoTo 100
            lname = ent.entityname
            ne = ne + 1
            N = N + nVertices
100:
        Next
        nEnt = ne
        N = nVertices
    End Sub
    ''' <summary>
    ''' Writes one layer name per line and then the same end marker that writeAutoCad uses. Item
    ''' indexes start at 0, so the 1-based counter is shifted down by one.
    ''' </summary>
    Public Sub writeAutoCadLayers(ByVal filename As String)
        Dim file As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        With file
            For i As Long = 1 To acadDoc.Layers.Count
                .WriteLine(acadDoc.Layers.Item(i - 1).name)
            Next
        End With
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        file.Close()
    End Sub
    ''' <summary>
    ''' Record header shared by every entity type: a blank separator line, the object name, the
    ''' layer, and the red, green and blue colour components on separate lines.
    ''' </summary>
    Private Sub writeHead(ByVal file As TextWriter, ByVal ent As Object)
        file.WriteLine(" ")
        file.WriteLine(ent.ObjectName)
        file.WriteLine(ent.Layer)
        file.WriteLine(ent.TrueColor.Red)
        file.WriteLine(ent.TrueColor.Green)
        file.WriteLine(ent.TrueColor.Blue)
    End Sub
    ''' <summary>
    ''' When OnlySelected is 1 the export reads the pickfirst selection, otherwise the whole model
    ''' space. The layers argument holds layer names separated by "::". The name "Console" sends the
    ''' output to standard output instead of a file.
    ''' </summary>
    Public Sub writeAutoCad(ByVal filename As String, ByVal OnlySelected As Integer, ByVal wantText As Integer, ByVal layers As String)
        Dim file As TextWriter
        If filename = "Console" Then
            file = Console.Out
        Else
            file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        End If
        Dim objects As Object, ent As Object, nPoints As Long
        Dim type As String, lname As String
        Dim p As System.Array
        If OnlySelected = 1 Then
            objects = acadDoc.PickfirstSelectionSet
        Else
            objects = moSpace
        End If
        Dim vlayer As String() = Split(layers, "::")
        ' From here, a failing property read skips only that statement, so the loop carries on
        ' with the same entity and then moves to the next one.
        On Error Resume Next
        For Each ent In objects
            If ent.Visible = False Then GoTo 100
            lname = ent.Layer
            ' An entity is exported only if its layer exactly matches one of the requested names;
            ' a match jumps to label 10, and no match skips to the next entity.
            For i As Integer = 0 To vlayer.Length - 1
                If (vlayer(i) = lname) Then GoTo 10
            Next
            GoTo 100
10:         type = ent.ObjectName
            Select Case type
                Case "AcDb2dPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed)
                    file.WriteLine(ent.Elevation)
                    p = ent.Coordinates
                    ' The number written is the count of coordinate values, not of vertices. A
                    ' coordinate array with bounds 0 to 5 gives 6.
                    nPoints = UBound(p) - LBound(p) + 1
                    file.WriteLine(nPoints)
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next

                Case "AcDbPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed)
                    file.WriteLine(ent.Elevation)
                    p = ent.Coordinates
                    nPoints = UBound(p) - LBound(p) + 1
                    file.WriteLine(nPoints)
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next

                Case "acDbPolylineLight"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed)
                    file.WriteLine(ent.Elevation)
                    p = ent.Coordinates
                    nPoints = UBound(p) - LBound(p) + 1
                    file.WriteLine(nPoints)
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next


                Case "AcDb3dPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed)
                    ' A 3D polyline has no single elevation, so 0 is written in that slot to keep
                    ' the record layout the same as for 2D polylines.
                    file.WriteLine(0)
                    p = ent.Coordinates
                    nPoints = UBound(p) - LBound(p) + 1
                    file.WriteLine(nPoints)
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next

                Case "AcDbLine"
                    writeHead(file, ent)
                    p = ent.StartPoint
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next
                    p = ent.EndPoint
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next

                Case "AcDbArc"
                    writeHead(file, ent)
                    p = ent.Center
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next
                    file.WriteLine(ent.Radius)
                    file.WriteLine(ent.StartAngle)
                    file.WriteLine(ent.EndAngle)
                    file.WriteLine(ent.TotalAngle)

                Case "AcDbCircle"
                    writeHead(file, ent)
                    p = ent.Center
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next
                    file.WriteLine(ent.Radius)

                Case "AcDbText"
                    ' A text entity with empty content is skipped before its header is written, so
                    ' no record is left half written.
                    If ent.TextString.ToString.Length = 0 Then GoTo 100
                    writeHead(file, ent)
                    p = ent.InsertionPoint
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next
                    file.WriteLine(ent.Height)
                    file.WriteLine(ent.TextString)

                Case "AcDbMText"
                    If ent.TextString.ToString.Length = 0 Then GoTo 100
                    writeHead(file, ent)
                    p = ent.InsertionPoint
                    For k As Long = LBound(p) To UBound(p)
                        file.WriteLine(p(k))
                    Next
                    file.WriteLine(ent.Height)
                    file.WriteLine(ent.TextString)
            End Select
100:
        Next
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        ' Console.Out is shared with the rest of the process, so only a file writer is closed.
        If filename <> "Console" Then file.Close()
    End Sub
    ''' <summary>
    ''' Only a "3dmesh" command with exactly 13 comma-separated fields is handled: the keyword
    ''' followed by four corners as x, y, z triples. Any other command, or any other field count,
    ''' does nothing.
    ''' </summary>
    Public Sub AddEntity(ByVal command As String)
        Dim sValues As String() = command.Split(",")
        Dim nValues As Integer = 0
        For Each sValue As String In sValues
            nValues = nValues + 1
        Next
        ' Fields are converted with Val, so text that is not a number becomes 0 rather than
        ' raising an error.
        If (sValues(0) = "3dmesh" AndAlso nValues = 13) Then
            Dim coor(11) As Double
            coor(0) = Val(sValues(1))
            coor(1) = Val(sValues(2))
            coor(2) = Val(sValues(3))
            coor(3) = Val(sValues(4))
            coor(4) = Val(sValues(5))
            coor(5) = Val(sValues(6))
            ' The third and fourth corners are swapped, so that corners listed in order around the
            ' quad fill the 2 by 2 mesh grid in row order. Input corners 1, 2, 3, 4 become grid
            ' slots 0, 1, 3, 2.
            coor(6) = Val(sValues(10))
            coor(7) = Val(sValues(11))
            coor(8) = Val(sValues(12))
            coor(9) = Val(sValues(7))
            coor(10) = Val(sValues(8))
            coor(11) = Val(sValues(9))
            acadApp.ActiveDocument.ModelSpace.Add3DMesh(2, 2, coor)
        End If
    End Sub
    ''' <summary>
    ''' Holds one entity's name, dimension count, point count, flat coordinate array, RGB colour and
    ''' closed flag.
    ''' </summary>
    Structure Entity
        Dim name As String
        Dim ndim As Integer
        Dim NumPoints As Integer
        Dim coor As Double()
        Dim color_r As Integer
        Dim color_g As Integer
        Dim color_b As Integer
        Dim closed As Boolean
    End Structure

End Class
