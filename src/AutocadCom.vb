''' <summary>
''' Drives a running AutoCAD instance through late-bound COM automation, exporting drawing entities
''' to a line-oriented text format and creating entities from comma-separated command strings.
''' GetCadApp must succeed first, because it fills acadApp, acadDoc and moSpace, and every other
''' member reads them; newDocument later retargets acadDoc and moSpace to a fresh drawing.
''' writeAutoCad and writeAutoCadLayers both end their output with the same two-line terminator, and
''' each exported entity record starts with the six-line header from writeHead. AddEntity and
''' getTrueColor share a one-entry colour cache (lastColor plus its three components), so repeated
''' commands in the same colour reuse one colour object instead of creating a new one through
''' GetInterfaceObject.
''' </summary>
Public Class AutocadCom

    ''' <summary>
    ''' acadApp, acadDoc and moSpace stay Nothing until GetCadApp runs; members that use them before
    ''' then fail on the first late-bound call.
    ''' </summary>
    Private acadApp As Object
    Private acadDoc As Object
    Private moSpace As Object
    ''' <summary>
    ''' Colour object for the RGB triple held in lastColor_r, lastColor_g and lastColor_b, which
    ''' GetCadApp sets to white; AddEntity replaces all four together.
    ''' </summary>
    Private lastColor As Object
    Private lastColor_r As Integer
    Private lastColor_g As Integer
    Private lastColor_b As Integer
    Public Function GetCadApp() As Boolean
        ' With Resume Next active, a failed COM call does not throw, so each step checks
        ' Err.Number and returns False when AutoCAD is not running or has no active document.
        On Error Resume Next
        ' GetObject with an empty path attaches to an already running instance rather than
        ' starting a new one.
        acadApp = GetObject(, "AutoCAD.Application")
        If Err().Number Then
            Err.Clear()
            Return False
        End If

        acadApp.Visible = True
        Err.Clear()
        acadDoc = acadApp.ActiveDocument
        If Err().Number Then Return False
        moSpace = acadApp.ActiveDocument.ModelSpace
        GetCadApp = True
        lastColor_r = 255
        lastColor_g = 255
        lastColor_b = 255
        lastColor = getTrueColor(lastColor_r, lastColor_g, lastColor_b)
    End Function

    Public Sub newDocument()
        ' An empty template name is passed; moSpace is then re-read so later exports and additions
        ' target the new drawing.
        acadDoc = acadApp.Documents.Add("")
        moSpace = acadDoc.ModelSpace
    End Sub
    Public Sub Addlayer(ByVal lname As String)
        Dim obj As Object
        obj = acadApp.ActiveDocument.Layers.Add(lname)
        obj.layerOn = True
        obj.lock = False
    End Sub
    Public Sub zoomAll()
        acadApp.ZoomAll()
    End Sub
    Public Sub update()
        acadApp.Update()
    End Sub
    Public Sub zoom2Points(ByVal Command As String)
        Dim tokens() As String
        Dim corner1(2) As Double
        Dim corner2(2) As Double

        ' Tokens are converted to Double with the current culture, and with no error handler here
        ' a missing or non-numeric token raises an exception.
        tokens = Command.Split(",")
        ' Token 0 is ignored. Tokens 1-2 are one corner and tokens 3-4 the opposite corner, both
        ' with z set to 0.
        corner1(0) = tokens(1)
        corner1(1) = tokens(2)
        corner1(2) = 0
        corner2(0) = tokens(3)
        corner2(1) = tokens(4)
        corner2(2) = 0
        acadApp.ZoomWindow(corner1, corner2)
        acadApp.Update()
    End Sub
    Public Function getLayerNames() As String
        Dim i As Integer
        Dim tmp As String = ""
        ' All names except the last get a trailing comma and the last is appended alone, so three
        ' layers give "A,B,C"; the collection is assumed non-empty.
        For i = 0 To (acadDoc.Layers.Count - 2)
            tmp = tmp + acadDoc.Layers.Item(i).Name
            tmp = tmp + ","
        Next

        getLayerNames = tmp + acadDoc.Layers.Item(acadDoc.Layers.Count - 1).Name

    End Function

    Public Sub getFromCad1(ByRef nEnt As Long, ByRef N As Long)

        Dim obj As Object
        Dim ptype As String
        Dim c As Long
        Dim nVertex As Long
        c = 0
        nVertex = 0

        ' Only visible entities are counted, and the count is returned through nEnt.
        For Each obj In acadDoc.PickfirstSelectionSet
            If obj.Visible = False Then
            Else

                ptype = obj.entityname
                c = c + 1
                N = N + nVertex
            End If
        Next
        nEnt = c
        N = nVertex
    End Sub
    Public Sub writeAutoCadLayers(ByVal filename As String)
        Dim file As System.IO.StreamWriter
        file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)

        ' Item is zero-based, hence i - 1; one layer name is written per line before the
        ' terminator.
        For i As Long = 1 To acadDoc.Layers.Count
            file.WriteLine(acadDoc.Layers.Item(i - 1).Name)
        Next
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        file.Close()

    End Sub
    ''' <summary>
    ''' Header shared by every exported record: a blank separator line, the object name, the layer,
    ''' then the red, green and blue components, each on its own line.
    ''' </summary>
    Private Sub writeHead(ByVal file As System.IO.TextWriter, ByVal ent As Object)
        file.WriteLine(" ")
        file.WriteLine(ent.ObjectName)
        file.WriteLine(ent.Layer)
        file.WriteLine(ent.TrueColor.Red)
        file.WriteLine(ent.TrueColor.Green)
        file.WriteLine(ent.TrueColor.Blue)
    End Sub
    Public Sub writeAutoCad(ByVal filename As String, ByVal OnlySelected As Integer, ByVal wantText As Integer, ByVal layers As String)
        Dim obj As Object
        Dim ptype As String
        Dim file As System.IO.TextWriter
        Dim i As Long
        Dim coord As Array
        Dim n As Long
        Dim mySet As Object
        Dim mylayers() As String
        ' The name "Console" sends output to standard output; that stream is not closed at the
        ' end.
        If filename = "Console" Then
            file = System.Console.Out
        Else
            file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        End If
        '1) apre file da scrivere
        If OnlySelected = 1 Then
            mySet = acadDoc.PickfirstSelectionSet
        Else
            mySet = moSpace
        End If
        ' The layer filter is a "::"-separated list, and an entity is exported only when its layer
        ' matches one entry exactly.
        mylayers = Split(layers, "::")
        'ciclo su entita
        On Error Resume Next

        For Each obj In mySet
            If obj.Visible = False Then
            Else
                ptype = obj.Layer
                Dim j As Integer
                For j = 0 To mylayers.Length - 1
                    ' A match jumps to label 10 to export the entity; otherwise control goes to
                    ' label 100 and the entity is skipped.
                    If mylayers(j) = ptype Then GoTo 10
                Next
                GoTo 100
10:
                ptype = obj.ObjectName

                Select Case ptype
                    Case "AcDb2dPolyline"
                        writeHead(file, obj)
                        file.WriteLine(obj.closed)
                        file.WriteLine(obj.Elevation)

                        coord = obj.Coordinates
                        ' n is the count of coordinate values, not vertices; a lightweight
                        ' polyline with 3 vertices has 6 values (x,y each), so 6 is written before
                        ' them.
                        n = UBound(coord) - LBound(coord) + 1
                        file.WriteLine(n)
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next
                    Case "AcDbPolyline" '2d Lightweight
                        writeHead(file, obj)
                        file.WriteLine(obj.closed)
                        file.WriteLine(obj.Elevation)

                        coord = obj.Coordinates
                        n = UBound(coord) - LBound(coord) + 1
                        file.WriteLine(n)
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next

                    Case "acDbPolylineLight" '2d Lightweight
                        writeHead(file, obj)
                        file.WriteLine(obj.closed)
                        file.WriteLine(obj.Elevation)

                        coord = obj.Coordinates
                        n = UBound(coord) - LBound(coord) + 1
                        file.WriteLine(n)
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next

                    Case "AcDb3dPolyline"
                        writeHead(file, obj)
                        file.WriteLine(obj.closed)
                        ' A zero is written in the elevation slot so 3D polyline records keep the
                        ' same layout as the 2D polyline records.
                        file.WriteLine(0)

                        coord = obj.Coordinates
                        n = UBound(coord) - LBound(coord) + 1
                        file.WriteLine(n)
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next

                    Case "AcDbLine"
                        writeHead(file, obj)
                        coord = obj.StartPoint
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next
                        coord = obj.EndPoint
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next

                    Case "AcDbArc"

                        writeHead(file, obj)
                        coord = obj.Center
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next
                        file.WriteLine(obj.Radius)
                        file.WriteLine(obj.StartAngle)
                        file.WriteLine(obj.EndAngle)
                        file.WriteLine(obj.TotalAngle)


                    Case "AcDbCircle"
                        writeHead(file, obj)
                        coord = obj.Center
                        For i = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(i))
                        Next
                        file.WriteLine(obj.Radius)
                    Case "AcDbText"
                        ' The string length is used as a Boolean, so an empty text entity writes
                        ' nothing, not even its header.
                        If (obj.TextString.ToString.Length) Then
                            writeHead(file, obj)
                            coord = obj.InsertionPoint
                            For i = LBound(coord) To UBound(coord)
                                file.WriteLine(coord(i))
                            Next
                            file.WriteLine(obj.Height)
                            file.WriteLine(obj.TextString)
                        End If
                    Case "AcDbMText"
                        If (obj.TextString.ToString.Length) Then
                            writeHead(file, obj)
                            coord = obj.InsertionPoint
                            For i = LBound(coord) To UBound(coord)
                                file.WriteLine(coord(i))
                            Next
                            file.WriteLine(obj.Height)
                            file.WriteLine(obj.TextString)
                        End If
                End Select

            End If
100:
        Next
        ' Terminator line that marks the end of the entity list, written the same way as in
        ' writeAutoCadLayers.
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        If filename <> "Console" Then file.Close()
    End Sub
    Public Sub AddEntity(ByVal command As String)
        Dim tokens() As String
        Dim i As Integer
        Dim k As Integer
        Dim newEntity As Object
        Dim nparams As Integer
        Dim etype As String
        Dim c As Object
        Dim r As Integer
        Dim g As Integer
        Dim b As Integer
        Dim n, m As Integer
        Dim meshVertices() As Double
        Dim pline2dVertex() As Double
        Dim coord0() As Double
        Dim coord1() As Double
        Dim radius As Double
        Dim start_angle As Double
        Dim end_angle As Double
        Dim coord() As Double
        Dim h As Double
        Dim angx As Double
        Dim text As String

        Err.Clear()
        On Error Resume Next
        ' Token 0 is ignored, token 1 is the entity type, tokens 2-4 are red, green and blue,
        ' token 5 is the text for "text", and geometry starts at token 6.
        tokens = command.Split(",")
        nparams = 0
        For Each etype In tokens
            nparams = nparams + 1
        Next

        ' Fewer than six tokens means no geometry at all, so nothing is created.
        If nparams < 6 Then GoTo 100
        etype = tokens(1)
        r = Int(tokens(2))
        g = Int(tokens(3))
        b = Int(tokens(4))
        ' The colour cache check: if the RGB matches the previous call, that colour object is
        ' reused; otherwise a new one is made and the cache is updated.
        If r = lastColor_r And g = lastColor_g And b = lastColor_b Then
            c = lastColor
        Else
            c = getTrueColor(r, g, b)
            lastColor = c
            lastColor_r = r
            lastColor_g = g
            lastColor_b = b
        End If


        If etype = "3dmesh" Then 'mesh
            ' Exactly 18 tokens are required: 12 coordinate values at tokens 6-17, giving four
            ' x,y,z vertices for a 2x2 mesh.
            If nparams <> 18 Then GoTo 100
            ReDim meshVertices(11)
            k = 5
            meshVertices(0) = Val(tokens(1 + k))
            meshVertices(1) = Val(tokens(2 + k))
            meshVertices(2) = Val(tokens(3 + k))
            meshVertices(3) = Val(tokens(4 + k))
            meshVertices(4) = Val(tokens(5 + k))
            meshVertices(5) = Val(tokens(6 + k))
            ' The last two input vertices swap places: mesh slots 6-8 take tokens 15-17 and slots
            ' 9-11 take tokens 12-14.
            meshVertices(6) = Val(tokens(10 + k))
            meshVertices(7) = Val(tokens(11 + k))
            meshVertices(8) = Val(tokens(12 + k))
            meshVertices(9) = Val(tokens(7 + k))
            meshVertices(10) = Val(tokens(8 + k))
            meshVertices(11) = Val(tokens(9 + k))
            m = 2
            n = 2
            newEntity = acadApp.ActiveDocument.ModelSpace.Add3DMesh(m, n, meshVertices)
            newEntity.TrueColor = c
        End If
        If etype = "pline2d" Then 'pline2d
            ' Every token from 6 onward is a flat x,y list, so a 10-token command gives 4 values,
            ' which form two vertices.
            ReDim pline2dVertex(nparams - 6 - 1)
            For i = 0 To nparams - 6 - 1
                pline2dVertex(i) = Val(tokens(6 + i))
            Next
            newEntity = acadApp.ActiveDocument.ModelSpace.AddLightWeightPolyline(pline2dVertex)
            newEntity.TrueColor = c
            GoTo 100
        End If

        If etype = "line3d" Then 'line3d
            ReDim coord0(2)
            ReDim coord1(2)
            coord0(0) = Val(tokens(6))
            coord0(1) = Val(tokens(7))
            coord0(2) = Val(tokens(8))
            coord1(0) = Val(tokens(9))
            coord1(1) = Val(tokens(10))
            coord1(2) = Val(tokens(11))
            newEntity = acadApp.ActiveDocument.ModelSpace.AddLine(coord0, coord1)
            newEntity.TrueColor = c
        End If
        If etype = "arc" Then 'arc
            ReDim coord0(2)
            coord0(0) = Val(tokens(6))
            coord0(1) = Val(tokens(7))
            coord0(2) = 0
            radius = Val(tokens(8))
            'ang di inizio e fine in radianti!
            start_angle = Val(tokens(9)) * 3.1415926 / 180
            end_angle = Val(tokens(10)) * 3.1415926 / 180
            newEntity = acadApp.ActiveDocument.ModelSpace.AddArc(coord0, radius, start_angle, end_angle)
            newEntity.TrueColor = c
        End If

        If etype = "circle" Then 'circle
            ReDim coord0(2)
            coord0(0) = Val(tokens(6))
            coord0(1) = Val(tokens(7))
            coord0(2) = 0
            radius = Val(tokens(8))
            newEntity = acadApp.ActiveDocument.ModelSpace.AddCircle(coord0, radius)
            newEntity.TrueColor = c
        End If

        If etype = "text" Then 'text
            ' Text requires exactly 10 tokens: text in token 5, insertion x,y in tokens 6-7,
            ' height in 8 and rotation in degrees in 9.
            If nparams <> 10 Then GoTo 100
            text = tokens(5)
            If text.Length = 0 Then GoTo 100
            ' Commas delimit tokens, so a comma inside the text arrives as "/@" and is restored
            ' here.
            text = text.Replace("/@", ",")
            ReDim coord(2)
            coord(0) = Val(tokens(6))
            coord(1) = Val(tokens(7))
            coord(2) = 0
            h = Val(tokens(8))
            angx = Val(tokens(9)) * 3.1415926 / 180
            newEntity = acadApp.ActiveDocument.ModelSpace.AddText(text, coord, h)
            ' The new text is rotated about its own insertion point by the converted angle.
            newEntity.Rotate(coord, angx)
            newEntity.TrueColor = c
        End If

100:
        ' Every path, including early exits, ends here with the error state cleared.
        Err.Clear()
    End Sub
    Public Function getTrueColor(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Object
        Dim i As Short
        Dim progId As String
        Dim c As Object
        'Trap any error that may occur.
        On Error Resume Next
        ' Each candidate ProgID from "AutoCAD.AcCmColor.16" to "AutoCAD.AcCmColor.50" is tried in
        ' turn, and the first one that AutoCAD can create is used.
        For i = 16 To 50
            Err.Clear()
            progId = "AutoCAD.AcCmColor." & CStr(i)
            c = acadApp.GetInterfaceObject(progId)

            ' If no error occurs, quit the loop.
            If Err.Number = 0 Then
                c.SetRGB(r, g, b)
                getTrueColor = c
                Exit Function
            End If
        Next i

        ' If it gets here, you got an error and no color object
        ' was created. Do any cleanup operations here before returning.
        Err.Clear()

        ' When no ProgID succeeds the result is 0, not a colour object, and callers assign it with
        ' errors suppressed.
        getTrueColor = 0
    End Function
End Class
