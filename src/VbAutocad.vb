''' <summary>
''' Bridges a running AutoCAD session and plain text: it attaches to the application, lists or adds
''' layers, counts selected entities, exports visible geometry as line-per-value records, and builds
''' a 3D mesh from a comma-separated command. GetCadApp must succeed first, because it fills the
''' application, document and model-space fields that every other method reads. Export records share
''' one layout: a blank line, object name, layer, red, green and blue, then type-specific values,
''' ending with a blank-ish line and "Autocad Eof".
''' </summary>
Public Class VbAutocad
    Structure Entity
        Dim name As String
        Dim ndim As Integer
        Dim np As Integer
        Dim coor() As Double
        Dim color_r, color_g, color_b As Integer
        Dim closed As Boolean
    End Structure
    ''' <summary>
    ''' Model space of the active document, captured by GetCadApp and walked by writeAutoCad when
    ''' not restricted to the selection.
    ''' </summary>
    Dim moSpace As Object
    Dim acadDoc As Object
    Dim acadApp As Object

    ''' <summary>
    ''' Returns False if no AutoCAD instance is running or it has no active document; otherwise
    ''' shows the window, caches document and model space, and returns True.
    ''' </summary>
    Public Function GetCadApp() As Boolean
    On Error Resume Next
    acadApp = GetObject(, "AutoCAD.Application")
    If Err.Number <> 0 Then
        Err.Clear()
        GetCadApp = False
        Exit Function
    End If
    acadApp.visible = True
    Err.Clear()
    acadDoc = acadApp.ActiveDocument
    If Err.Number <> 0 Then
        GetCadApp = False
        Exit Function
    End If
    moSpace = acadApp.ActiveDocument.ModelSpace
    GetCadApp = True
End Function

    ''' <summary>
    ''' Adds the named layer through the active document's Layers collection and leaves it switched
    ''' on and unlocked.
    ''' </summary>
    Public Sub Addlayer(ByVal lname As String)
        Dim mylayer
        mylayer = acadApp.ActiveDocument.Layers.Add(lname)
        mylayer.layerOn = True
        mylayer.lock = False
    End Sub

    ''' <summary>
    ''' Joins all layer names with commas, writing the last one outside the loop so no trailing
    ''' comma appears; layers "0" and "Walls" give "0,Walls".
    ''' </summary>
    Public Function getLayerNames() As String
        Dim uname As String = ""
        Dim I As Integer
        For I = 0 To acadDoc.Layers.Count - 2
            uname = uname + acadDoc.Layers.Item(I).name
            uname = uname + ","
        Next I
        uname = uname + acadDoc.Layers.Item(acadDoc.Layers.Count - 1).name
        getLayerNames = uname
    End Function


    ''' <summary>
    ''' Counts visible entities in the pickfirst selection set into nEnt; hidden entities are
    ''' skipped by jumping to the loop end.
    ''' </summary>
    Sub getFromCad1(ByRef nEnt As Long, ByRef N As Long)
        Dim nn As Long = 0
        Dim nnz As Long = 0
        Dim cadEnt
        Dim mi As String
        For Each cadEnt In acadDoc.PickfirstSelectionSet
            If cadEnt.Visible = False Then GoTo 20
            mi = cadEnt.entityname
            nn = nn + 1
            N = N + nnz
20:
        Next
        nEnt = nn
        N = nnz
    End Sub

    ''' <summary>
    ''' Writes one layer name per line, overwriting the file, then the same two-line trailer that
    ''' writeAutoCad uses.
    ''' </summary>
    Public Sub writeAutoCadLayers(ByVal filename As String)
        Dim I As Long
        Dim File As IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        For I = 1 To acadDoc.Layers.Count
            File.WriteLine(acadDoc.Layers.Item(I - 1).name)
        Next I
        File.WriteLine("  ")
        File.WriteLine("Autocad Eof")
        File.Close()
    End Sub
    ''' <summary>
    ''' Emits the common record header; readers rely on these six lines coming before any
    ''' type-specific values.
    ''' </summary>
    Private Sub writeHead(ByVal file As IO.TextWriter, ByVal ent As Object)
        file.WriteLine(" ")
        file.WriteLine(ent.ObjectName)
        file.WriteLine(ent.Layer)
        file.WriteLine(ent.TrueColor.Red)
        file.WriteLine(ent.TrueColor.Green)
        file.WriteLine(ent.TrueColor.Blue)
    End Sub

    ''' <summary>
    ''' OnlySelected = 1 exports the pickfirst selection, any other value exports all of model
    ''' space; the name "Console" sends output to standard out instead of a file.
    ''' </summary>
    Sub writeAutoCad(ByVal filename As String, ByVal OnlySelected As Integer, ByVal wantText As Integer, ByVal layers As String)
        Dim I As Long
        Dim coord As Array
        Dim ename As String
        Dim file As System.IO.TextWriter
        If filename = "Console" Then
            file = Console.Out
        Else
            file = My.Computer.FileSystem.OpenTextFileWriter(filename, False)
        End If

        Dim Entity As Object
        Dim numVert As Long
        Dim En As Object
        If OnlySelected = 1 Then
            En = acadDoc.PickfirstSelectionSet
        Else
            En = moSpace
        End If
        Dim layerArr() As String
        ' Layer filter list is separated by "::", so "0::Walls" keeps entities on layer "0" or
        ' "Walls"; matching is exact and case-sensitive.
        layerArr = Split(layers, "::")
        ' From here a failing property read on one entity skips that statement and continues, so
        ' the export does not stop midway.
        On Error Resume Next
        For Each Entity In En
            If Entity.Visible = False Then GoTo 100
            Dim Llayer As String = Entity.Layer
            For I = 0 To layerArr.Length - 1

                ' Jumping to 10 means the layer matched; falling out of the loop skips the entity
                ' via label 100.
                If layerArr(I) = Llayer Then GoTo 10
            Next
            GoTo 100
10:

            ename = Entity.ObjectName
            Select Case ename
                Case "AcDb2dPolyline"
                    writeHead(file, Entity)
                    file.WriteLine(Entity.closed)
                    file.WriteLine(Entity.Elevation)
                    coord = Entity.Coordinates
                    ' The count written is the number of coordinate values, not points; a
                    ' six-element array writes 6 followed by six values.
                    numVert = UBound(coord) - LBound(coord) + 1
                    file.WriteLine(numVert)
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                Case "AcDbPolyline"
                    writeHead(file, Entity)
                    file.WriteLine(Entity.closed)
                    file.WriteLine(Entity.Elevation)
                    coord = Entity.Coordinates
                    numVert = UBound(coord) - LBound(coord) + 1
                    file.WriteLine(numVert)
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                Case "acDbPolylineLight"
                    writeHead(file, Entity)
                    file.WriteLine(Entity.closed)
                    file.WriteLine(Entity.Elevation)
                    coord = Entity.Coordinates
                    numVert = UBound(coord) - LBound(coord) + 1
                    file.WriteLine(numVert)
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                Case "AcDb3dPolyline"
                    writeHead(file, Entity)
                    file.WriteLine(Entity.closed)
                    ' A 3D polyline has no single elevation, so 0 fills that line to keep the
                    ' polyline record layout identical.
                    file.WriteLine(0)
                    coord = Entity.Coordinates
                    numVert = UBound(coord) - LBound(coord) + 1
                    file.WriteLine(numVert)
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                Case "AcDbLine"
                    writeHead(file, Entity)
                    coord = Entity.StartPoint
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                    coord = Entity.EndPoint
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                Case "AcDbArc"
                    writeHead(file, Entity)
                    coord = Entity.Center
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                    file.WriteLine(Entity.Radius)
                    file.WriteLine(Entity.StartAngle)
                    file.WriteLine(Entity.EndAngle)
                    file.WriteLine(Entity.TotalAngle)
                Case "AcDbCircle"
                    writeHead(file, Entity)
                    coord = Entity.Center
                    For I = LBound(coord) To UBound(coord)
                        file.WriteLine(coord(I))
                    Next
                    file.WriteLine(Entity.Radius)
                Case "AcDbText"
                    ' Text with an empty string produces no record at all, not even a header.
                    If Entity.TextString.ToString.Length <> 0 Then
                        writeHead(file, Entity)
                        coord = Entity.InsertionPoint
                        For I = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(I))
                        Next
                        file.WriteLine(Entity.Height)
                        file.WriteLine(Entity.TextString)
                    End If
                Case "AcDbMText"
                    If Entity.TextString.ToString.Length <> 0 Then
                        writeHead(file, Entity)
                        coord = Entity.InsertionPoint
                        For I = LBound(coord) To UBound(coord)
                            file.WriteLine(coord(I))
                        Next
                        file.WriteLine(Entity.Height)
                        file.WriteLine(Entity.TextString)
                    End If
            End Select
100:
        Next
        file.WriteLine("  ")
        file.WriteLine("Autocad Eof")
        ' Console output must stay open, so only a real file is closed.
        If filename <> "Console" Then file.Close()
    End Sub

    ''' <summary>
    ''' Parses a comma-separated command whose first token selects the action; unrecognised keywords
    ''' do nothing.
    ''' </summary>
    Public Sub AddEntity(ByVal command As String)
        Dim FirstTok As String
        Dim Arg() As String
        Dim Dummy
        Dim NArg As Integer
        Dim tok As String
        Dim nnrow As Integer, Mrow As Integer, nn() As Double
        Arg = command.Split(",")
        NArg = 0
        For Each tok In Arg
            NArg = NArg + 1
        Next tok
        FirstTok = Arg(0)
        Select Case FirstTok
            Case "3dmesh"
                ' "3dmesh" needs the keyword plus twelve numbers, i.e. four XYZ points; any other
                ' token count is ignored.
                If NArg <> 13 Then Exit Sub

                ReDim nn(11)

                ' Val reads the leading numeric part of each token, so non-numeric text becomes 0.
                nn(0) = Val(Arg(1))
                nn(1) = Val(Arg(2))
                nn(2) = Val(Arg(3))
                nn(3) = Val(Arg(4))
                nn(4) = Val(Arg(5))
                nn(5) = Val(Arg(6))
                ' Points arrive as A, B, C, D but are stored A, B, D, C: arguments 10 to 12 go
                ' into the third slot and 7 to 9 into the fourth, giving the row-by-row order of a
                ' 2 by 2 grid.
                nn(6) = Val(Arg(10))
                nn(7) = Val(Arg(11))
                nn(8) = Val(Arg(12))
                nn(9) = Val(Arg(7))
                nn(10) = Val(Arg(8))
                nn(11) = Val(Arg(9))
                Mrow = 2
                nnrow = 2
                ' A 2 by 2 mesh consumes exactly the twelve values in nn, sized by ReDim nn(11).
                Dummy = acadApp.ActiveDocument.ModelSpace.Add3DMesh(Mrow, nnrow, nn)

        End Select

    End Sub

End Class
