' Drives a running AutoCAD instance through late-bound COM calls, both to read drawing data out
' and to draw new entities in. GetCadApp must run first: it fills the application, document and
' model-space references that every other member uses, and it seeds the cached colour.
' writeAutoCad and writeAutoCadLayers export to a line-per-value text format that always ends with
' a blank-ish line and "Autocad Eof". AddEntity builds one entity from a comma-separated command
' string. It gets its colour through getTrueColor and reuses the last colour object while the RGB
' values repeat.
Option Strict Off
Option Explicit On

Public Class AutocadCom
    Dim acadApp As Object
    Dim acadDoc As Object
    Dim moSpace As Object
    ''' <summary>
    ''' Colour cache shared by GetCadApp and AddEntity: lastColor holds the colour object built for
    ''' the RGB triple in the three fields below, so a run of entities in one colour creates only
    ''' one colour object.
    ''' </summary>
    Dim lastColor As Object
    Dim lastColor_r As Integer
    Dim lastColor_g As Integer
    Dim lastColor_b As Integer

    ''' <summary>
    ''' Returns False if no AutoCAD is running or it has no active document; on success it also
    ''' starts the colour cache at white (255,255,255).
    ''' </summary>
    Function GetCadApp() As Boolean
        On Error Resume Next
        ' GetObject with no path attaches to an already running instance rather than starting one.
        acadApp = GetObject(, "AutoCAD.Application")
        If Err.Number <> 0 Then
            Err.Clear()
            Return False
        End If
        ' lets make it visible ...
        acadApp.Visible = True
        ' gets the active document ..
        Err.Clear()
        acadDoc = acadApp.ActiveDocument
        If Err.Number <> 0 Then
            Return False
        End If
        moSpace = acadApp.ActiveDocument.ModelSpace
        GetCadApp = True
        lastColor_r = 255
        lastColor_g = 255
        lastColor_b = 255

        lastColor = getTrueColor(lastColor_r, lastColor_g, lastColor_b)

    End Function
    ''' <summary>
    ''' Rebinds both acadDoc and moSpace to the new drawing, so later exports from model space read
    ''' the new document.
    ''' </summary>
    Sub newDocument()
        acadDoc = acadApp.Documents.Add("")
        moSpace = acadDoc.ModelSpace

    End Sub

    ''' <summary>
    ''' Makes sure the new layer is switched on and unlocked, so entities placed on it are shown and
    ''' can be edited.
    ''' </summary>
    Sub Addlayer(ByVal lname As String)
        Dim laObj As Object
        laObj = acadApp.ActiveDocument.Layers.Add(lname)
        laObj.layerOn = True
        laObj.lock = False
    End Sub
    Sub zoomAll()
        acadApp.ZoomAll()
    End Sub
    Sub update()
        acadApp.Update()
    End Sub
    ''' <summary>
    ''' Expects "anything,x1,y1,x2,y2"; field 0 is ignored and the rest become the window corners at
    ''' z = 0. Option Strict Off lets the strings convert to Double, e.g. "zoom,0,0,100,50" zooms to
    ''' the box from (0,0) to (100,50).
    ''' </summary>
    Sub zoom2Points(ByVal Command As String)
        Dim V() As String
        V = Command.Split(",")

        Dim point1(2) As Double
        Dim point2(2) As Double

        point1(0) = V(1)
        point1(1) = V(2)
        point1(2) = 0

        point2(0) = V(3)
        point2(1) = V(4)
        point2(2) = 0

        acadApp.ZoomWindow(point1, point2)
        acadApp.Update()

    End Sub

    ''' <summary>
    ''' The loop stops one short of the last layer so that layer can be appended without a trailing
    ''' comma, e.g. layers "0" and "Walls" give "0,Walls".
    ''' </summary>
    Function getLayerNames() As String
        Dim result As String = ""

        ' getting layer names on the drawing
        For i As Integer = 0 To acadDoc.Layers.Count - 2
            result += acadDoc.Layers.Item(i).Name
            result += ","
        Next
        result += acadDoc.Layers.Item(acadDoc.Layers.Count - 1).Name

        Return result

    End Function

    ''' <summary>
    ''' Only nEnt carries a useful count: the number of visible entities in the pickfirst (current)
    ''' selection.
    ''' </summary>
    Sub getFromCad1(ByRef nEnt As Long, ByRef N As Long)
        Dim ent As Object
        Dim entitycounter As Long = 0
        Dim points As Long

        points = 0
        For Each ent In acadDoc.PickfirstSelectionSet
            If ent.Visible = False Then Continue For

            Dim typeent As String = CStr(ent.entityname)
            entitycounter = entitycounter + 1
            N += points

        Next
        nEnt = entitycounter
        N = points
    End Sub

    ''' <summary>
    ''' Writes one layer name per line, then the same "  " and "Autocad Eof" trailer as
    ''' writeAutoCad, so a reader can stop at the same marker.
    ''' </summary>
    Sub writeAutoCadLayers(ByVal filename As String)
        Dim file As System.IO.StreamWriter
        file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        For I As Long = 1 To acadDoc.Layers.Count
            file.WriteLine(acadDoc.Layers.Item(I - 1).Name)
        Next
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        file.Close()
    End Sub

    ''' <summary>
    ''' Every exported entity record begins with this header: a blank separator line, the object
    ''' name, the layer, then the red, green and blue values on separate lines.
    ''' </summary>
    Private Sub writeHead(ByVal file As System.IO.TextWriter, ByVal ent As Object)
        file.WriteLine(" ")
        file.WriteLine(ent.ObjectName)
        file.WriteLine(ent.Layer)
        file.WriteLine(ent.TrueColor.Red)
        file.WriteLine(ent.TrueColor.Green)
        file.WriteLine(ent.TrueColor.Blue)
    End Sub

    ''' <summary>
    ''' A filename of "Console" sends the output to standard output, which is then left open at the
    ''' end. OnlySelected = 1 exports the pickfirst selection; any other value exports all of model
    ''' space. layers is a "::"-separated list of names to keep.
    ''' </summary>
    Sub writeAutoCad(ByVal filename As String, ByVal OnlySelected As Integer, ByVal wantText As Integer, ByVal layers As String)
        Dim file As System.IO.TextWriter
        Dim oset As Object

        If filename = "Console" Then
            file = Console.Out
        Else
            file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
            Console.WriteLine(filename & "open OK")
        End If

        If OnlySelected = 1 Then
            oset = acadDoc.PickfirstSelectionSet
        Else
            oset = moSpace
        End If

        Dim ent As Object
        Dim Otype As String
        Dim selLayer As String
        Dim V As Array
        Dim nP As Long
        Dim N As Long
        Dim tLayers() As String = Split(layers, "::")

        ' With errors resumed, a failing property read on one entity moves on to the next
        ' statement and does not abort the export.
        On Error Resume Next
        For Each ent In oset
            If ent.Visible = False Then Continue For
            selLayer = ent.Layer
            ' An entity is written only if its layer matches one list entry exactly; a match jumps
            ' to label 10 past the Continue For that skips it.
            For I As Integer = 0 To tLayers.Length - 1
                If tLayers(I) = selLayer Then GoTo 10
            Next
            Continue For
10:
            Otype = CStr(ent.ObjectName)
            Console.WriteLine(Otype)
            Select Case Otype
                Case "AcDb2dPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed) 'true or false
                    file.WriteLine(ent.Elevation)
                    V = ent.Coordinates
                    ' nP counts coordinate values, not vertices: a lightweight polyline with 3
                    ' vertices gives 6 (x,y pairs), a 3D polyline with 3 vertices gives 9.
                    nP = UBound(V) - LBound(V) + 1
                    file.WriteLine(nP)
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next


                Case "AcDbPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed) 'true or false
                    file.WriteLine(ent.Elevation)
                    V = ent.Coordinates
                    nP = UBound(V) - LBound(V) + 1
                    file.WriteLine(nP)
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                Case "acDbPolylineLight"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed) 'true or false
                    file.WriteLine(ent.Elevation)
                    V = ent.Coordinates
                    nP = UBound(V) - LBound(V) + 1
                    file.WriteLine(nP)
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                Case "AcDb3dPolyline"
                    writeHead(file, ent)
                    file.WriteLine(ent.closed) 'true or false
                    ' A 3D polyline has no single elevation, so 0 fills that slot to keep the
                    ' record layout the same as the 2D polyline cases.
                    file.WriteLine(0)
                    V = ent.Coordinates
                    nP = UBound(V) - LBound(V) + 1
                    file.WriteLine(nP)
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next

                Case "AcDbLine"
                    writeHead(file, ent)
                    V = ent.StartPoint
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                    V = ent.EndPoint
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                ' Arc record: centre x, y, z, then radius, start angle, end angle and total angle
                ' as AutoCAD reports them (radians).
                Case "AcDbArc"
                    writeHead(file, ent)
                    V = ent.Center
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next

                    file.WriteLine(ent.Radius)
                    file.WriteLine(ent.StartAngle)
                    file.WriteLine(ent.EndAngle)
                    file.WriteLine(ent.TotalAngle)
                Case "AcDbCircle"
                    writeHead(file, ent)
                    V = ent.Center
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                    file.WriteLine(ent.Radius)
                Case "AcDbText"
                    ' Empty text entities are skipped before any header is written, so no partial
                    ' record appears.
                    If ent.TextString.ToString.Length = 0 Then Continue For
                    writeHead(file, ent)
                    V = ent.InsertionPoint
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                    file.WriteLine(ent.Height)
                    file.WriteLine(ent.TextString)
                Case "AcDbMText"
                    If ent.TextString.ToString.Length = 0 Then Continue For
                    writeHead(file, ent)
                    V = ent.InsertionPoint
                    For N = LBound(V) To UBound(V)
                        file.WriteLine(V(N))
                    Next
                    file.WriteLine(ent.Height)
                    file.WriteLine(ent.TextString)
            End Select
100:
        Next

        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        If filename <> "Console" Then file.Close()

    End Sub
    ''' <summary>
    ''' Field 0 of the command is ignored, field 1 names the entity type, fields 2 to 4 are red,
    ''' green and blue, and the type-specific values start at field 5. Commands with fewer than 6
    ''' fields do nothing.
    ''' </summary>
    Sub AddEntity(ByVal command As String)
        Err.Clear()
        On Error Resume Next
        Dim V1() As String = command.Split(",")
        Dim NCommand As Integer = 0
        Dim OBJ As String
        For Each X As String In V1
            NCommand += 1
        Next
        If NCommand < 6 Then Exit Sub
        OBJ = V1(1)
        Dim r, g, b As Integer
        r = Int(V1(2))
        g = Int(V1(3))
        b = Int(V1(4))
        Dim tcolor As Object
        ' Reuses the cached colour when the RGB triple repeats; otherwise builds a new one and
        ' makes it the cache.
        If (r = lastColor_r And g = lastColor_g And b = lastColor_b) Then
            tcolor = lastColor
        Else
            tcolor = getTrueColor(r, g, b)
            lastColor = tcolor
            lastColor_r = r
            lastColor_g = g
            lastColor_b = b
        End If
        If OBJ = "3dmesh" Then

            ' A mesh needs exactly 18 fields: the 12 values in fields 6 to 17 are four x,y,z
            ' points.
            If NCommand <> 18 Then Exit Sub
            Dim ll As Integer
            Dim coord(0 To 11) As Double
            ll = Val(V1(5))

            Dim i As Integer = 5
            coord(0) = Val(V1(1 + i))
            coord(1) = Val(V1(2 + i))
            coord(2) = Val(V1(3 + i))
            coord(3) = Val(V1(4 + i))
            coord(4) = Val(V1(5 + i))
            coord(5) = Val(V1(6 + i))
            ' The third and fourth points trade places: points given as P1,P2,P3,P4 reach the 2 by
            ' 2 mesh as P1,P2,P4,P3.
            coord(6) = Val(V1(10 + i))
            coord(7) = Val(V1(11 + i))
            coord(8) = Val(V1(12 + i))
            coord(9) = Val(V1(7 + i))
            coord(10) = Val(V1(8 + i))
            coord(11) = Val(V1(9 + i))
            Dim M_DEGREE As Integer = 2
            Dim N_DEGREE As Integer = 2

            Dim obj_res As Object

            obj_res = acadApp.ActiveDocument.ModelSpace.Add3DMesh(M_DEGREE, N_DEGREE, coord)
            obj_res.TrueColor = tcolor
        End If

        If OBJ = "pline2d" Then
            Dim ll As Integer
            ll = Val(V1(5))
            ' Every field from 6 on is a coordinate, read as x,y pairs; e.g. a 12-field command
            ' gives 6 values, that is 3 vertices.
            Dim x1(0 To NCommand - 6 - 1) As Double
            For i As Integer = 0 To NCommand - 6 - 1
                x1(i) = Val(V1(6 + i))
            Next
            Dim obj_res As Object
            obj_res = acadApp.ActiveDocument.ModelSpace.AddLightWeightPolyline(x1)
            obj_res.TrueColor = tcolor
            ' Jumps to the end of the sub, since no later type test can match "pline2d".
            GoTo 15
        End If

        If OBJ = "line3d" Then
            Dim coord1(0 To 2) As Double
            Dim coord2(0 To 2) As Double
            Dim ll As Integer
            ll = Val(V1(5))
            coord1(0) = Val(V1(6))
            coord1(1) = Val(V1(7))
            coord1(2) = Val(V1(8))
            coord2(0) = Val(V1(9))
            coord2(1) = Val(V1(10))
            coord2(2) = Val(V1(11))
            Dim obj_res As Object

            obj_res = acadApp.ActiveDocument.ModelSpace.AddLine(coord1, coord2)
            obj_res.TrueColor = tcolor
        End If

        If OBJ = "arc" Then
            Dim orig(0 To 2) As Double
            Dim ll As Integer
            ll = Val(V1(5))

            orig(0) = Val(V1(6))
            orig(1) = Val(V1(7))
            orig(2) = 0

            Dim radius As Double = Val(V1(8))
            ' Angles arrive in degrees and are turned into radians, e.g. 90 becomes about 1.5708.
            ' The centre is forced to z = 0.
            Dim initangle As Double = Val(V1(9)) * 3.1415926 / 180.0
            Dim endangle As Double = Val(V1(10)) * 3.1415926 / 180.0
            Dim obj_res As Object

            obj_res = acadApp.ActiveDocument.ModelSpace.AddArc(orig, radius, initangle, endangle)
            obj_res.TrueColor = tcolor
        End If


        If OBJ = "circle" Then
            Dim orig(0 To 2) As Double
            Dim ll As Integer
            ll = Val(V1(5))

            orig(0) = Val(V1(6))
            orig(1) = Val(V1(7))
            orig(2) = 0

            Dim radius As Double = Val(V1(8))
            Dim obj_res As Object

            obj_res = acadApp.ActiveDocument.ModelSpace.AddCircle(orig, radius)
            obj_res.TrueColor = tcolor
        End If

        If OBJ = "text" Then
            ' Text needs exactly 10 fields. Because commas split the command, a comma inside the
            ' text is sent as "/@" and restored here.
            If NCommand <> 10 Then Exit Sub
            Dim text2 As String = V1(5)
            If text2.Length = 0 Then Exit Sub
            text2 = text2.Replace("/@", ",")
            Dim orig(0 To 2) As Double
            orig(0) = Val(V1(6))
            orig(1) = Val(V1(7))
            orig(2) = 0.0
            Dim height As Double = Val(V1(8))
            Dim rotaung As Double = Val(V1(9)) * 3.1415926 / 180.0
            Dim obj_res As Object
            obj_res = acadApp.ActiveDocument.ModelSpace.AddText(text2, orig, height)
            ' AddText places unrotated text, so the rotation, converted from degrees, is applied
            ' afterwards around the insertion point.
            obj_res.Rotate(orig, rotaung)
            obj_res.TrueColor = tcolor

        End If
        Err.Clear()
15:
    End Sub

    ''' <summary>
    ''' Tries the colour ProgIDs "AutoCAD.AcCmColor.16" up to ".50" in turn and uses the first one
    ''' the running AutoCAD can create. It returns 0 if none can be created.
    ''' </summary>
    Function getTrueColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Object

        On Error Resume Next

        Dim nn As Short
        nn = 16
        Do

            Err.Clear()
            Dim name As String = "AutoCAD.AcCmColor." & nn.ToString
            Dim col1 As Object
            col1 = acadApp.GetInterfaceObject(name)
            If Err.Number = 0 Then
                ' NO ERROR
                col1.SetRGB(r, g, b)
                Return col1
            End If
            nn += 1
        Loop Until nn > 50
        Err.Clear()
        Return 0
    End Function


End Class
