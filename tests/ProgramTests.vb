''' <summary>
''' Drives the program through its own Sub Main on the AutoCAD stand-in, which the whole process
''' shares: the tests of this one class never run in parallel, and each run starts a new drawing.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' There is one writer per test instance, and every Run hands it on, so standard error
    ''' accumulates across all runs of one test and is read as a whole afterwards.
    ''' </summary>
    Private ReadOnly errors As New StringWriter()
    ' The entities that count as picked in the next run (ACAD_PICKFIRST).
    Private pickfirst As String

    Private Function Run(ParamArray commands() As String) As String
        Dim output As New StringWriter()
        ' Setting Nothing removes the variable from the process, so picks from an earlier test
        ' never carry into a run.
        Environment.SetEnvironmentVariable("ACAD_PICKFIRST", pickfirst)
        ' The application outlives each run, hence newDocument comes first. No new line trails the
        ' text, so Run() sends newDocument alone and ReadLine then returns Nothing.
        Console.SetIn(New StringReader("newDocument" & vbLf & String.Join(vbLf, commands)))
        Console.SetOut(output)
        Console.SetError(errors)
        Assert.Equal(0, Program.Main())
        Return output.ToString()
    End Function

    ''' <summary>The lines of text, separated by "|", each ended by a new line.</summary>
    Private Shared Function Lines(ByVal text As String) As String
        ' Lines("0|") gives "0" plus Environment.NewLine, as Console.WriteLine prints it.
        Return text.Replace("|", Environment.NewLine)
    End Function

    ''' <summary>The export of records whose fields are separated by "|", with its trailer.</summary>
    Private Shared Function Exported(ParamArray records() As String) As String
        Dim text As String = ""
        For Each record As String In records
            ' Exported("a|b") builds " |a|b|  |Autocad Eof|", which gives the lines " ", "a", "b",
            ' "  " and "Autocad Eof". So every record follows a one-space line, and Exported() is
            ' just the trailer's two lines.
            text &= " |" & record & "|"
        Next
        Return Lines(text & "  |Autocad Eof|")
    End Function

    Private Shared Function Drawing() As Object
        ' Late-bound. GetObject returns the process's one application, so this reads the document
        ' that the latest newDocument made active.
        Return AcadAutomation.GetObject(, "AutoCAD.Application").ActiveDocument.ModelSpace
    End Function

    <Fact>
    Public Sub AttachesAndRunsUntilTheInputEnds()
        Assert.Equal("", Run())
    End Sub

    <Fact>
    Public Sub NewDocumentStartsAnEmptyDrawing()
        ' The second newDocument drops layer walls and the circle, leaving only layer 0 and no
        ' records.
        Assert.Equal(Lines("0|") & Exported(),
                     Run("Addlayer,walls", "AddEntity,circle,255,0,0,0,1,2,3", "newDocument",
                         "getLayerNames", "writeAutoCad,Console,0,1,0"))
    End Sub

    <Fact>
    Public Sub AddedLayersAreListed()
        Assert.Equal(Lines("0,walls,roof|"), Run("Addlayer,walls", "Addlayer,roof", "getLayerNames"))
    End Sub

    <Fact>
    Public Sub LayersAreWrittenToAFile()
        Dim file As String = Path.GetTempFileName()
        Run("Addlayer,walls", "writeAutoCadLayers," & file)
        Assert.Equal(Lines("0|walls|  |Autocad Eof|"), IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub EachEntityTypeIsReadBackThroughTheExport()
        ' Degrees come back as radians to seven decimals (90 gives 1.5707963), and "/@" in the
        ' text command exports as a comma.
        Assert.Equal(Exported("AcDbPolyline|0|0|255|0|False|0|4|0|0|10|5",
                              "AcDbLine|0|1|2|3|0|0|0|1|1|1",
                              "AcDbArc|0|0|0|255|1|2|0|3|0|1.5707963|1.5707963",
                              "AcDbCircle|0|255|0|0|1|2|0|3",
                              "AcDbText|0|10|20|30|1|1|0|2.5|A,B"),
                     Run("AddEntity,pline2d,0,255,0,0,0,0,10,5",
                         "AddEntity,line3d,1,2,3,0,0,0,0,1,1,1",
                         "AddEntity,arc,0,0,255,0,1,2,3,0,90",
                         "AddEntity,circle,255,0,0,0,1,2,3",
                         "AddEntity,text,10,20,30,A/@B,1,1,2.5,0",
                         "writeAutoCad,Console,0,1,0"))
    End Sub

    <Fact>
    Public Sub ExportToAFileKeepsOnlyTheListedLayers()
        Dim file As String = Path.GetTempFileName()
        ' Listing only walls exports nothing, since the circle is on layer 0, and it creates no
        ' layer. "walls::0" names both layers, so the file keeps the circle.
        Assert.Equal(Exported() & Lines("0|"),
                     Run("AddEntity,circle,255,0,0,0,1,2,3", "writeAutoCad,Console,0,1,walls", "getLayerNames"))
        Run("AddEntity,circle,255,0,0,0,1,2,3", "writeAutoCad," & file & ",0,1,walls::0")
        Assert.Equal(Exported("AcDbCircle|0|255|0|0|1|2|0|3"), IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub ExportOfPickedEntitiesOnly()
        ' The 1 after Console limits the export to picked entities, here the second circle.
        pickfirst = "2"
        Assert.Equal(Exported("AcDbCircle|0|255|0|0|4|5|0|6"),
                     Run("AddEntity,circle,255,0,0,0,1,2,3", "AddEntity,circle,255,0,0,0,4,5,6",
                         "writeAutoCad,Console,1,1,0"))
    End Sub

    <Fact>
    Public Sub PickedEntitiesAreCounted()
        pickfirst = "1,3"
        Assert.Equal(Lines("2,0|"),
                     Run("AddEntity,circle,255,0,0,0,1,2,3", "AddEntity,circle,255,0,0,0,4,5,6",
                         "AddEntity,line3d,1,2,3,0,0,0,0,1,1,1", "getFromCad1"))
    End Sub

    <Fact>
    Public Sub ZoomWindowZoomAllAndUpdateReachAutoCad()
        Run("zoom2Points,1,2,3,4", "zoomAll", "update")
        ' Three commands give four lines: zoom2Points follows its ZoomWindow with an Update, and
        ' its two-coordinate points gain a z of 0.
        Assert.Equal(Lines("ZoomWindow 1,2,0 3,4,0|Update|ZoomAll|Update|"), errors.ToString())
    End Sub

    <Fact>
    Public Sub TextRotationArrivesInRadians()
        Run("AddEntity,text,0,0,0,T,1,1,2,90")
        Assert.Equal(Math.PI / 2, Drawing()(0).Rotation, 6)
    End Sub

    <Fact>
    Public Sub IncompleteCommandsAndEmptyTextAddNothing()
        ' A circle with too few fields and a text with an empty string each add nothing, and the
        ' run still returns 0.
        Assert.Equal(Exported(), Run("AddEntity,circle,255,0,0", "AddEntity,text,0,0,0,,1,1,2,0",
                                     "writeAutoCad,Console,0,1,0"))
    End Sub

    <Fact>
    Public Sub EachEntityKeepsTheColourOfItsCommand()
        Assert.Equal(Exported("AcDbCircle|0|255|0|0|1|2|0|3", "AcDbCircle|0|255|255|255|1|2|0|3",
                              "AcDbCircle|0|255|0|0|1|2|0|3"),
                     Run("AddEntity,circle,255,0,0,0,1,2,3", "AddEntity,circle,255,255,255,0,1,2,3",
                         "AddEntity,circle,255,0,0,0,1,2,3", "writeAutoCad,Console,0,1,0"))
    End Sub

    <Fact>
    Public Sub MeshIsDrawnFromFourCornersInPerimeterOrder()
        Run("AddEntity,3dmesh,255,0,0,0,0,0,0,1,0,0,1,1,0,0,1,0")
        Dim mesh As Object = Assert.Single(Drawing())
        Assert.Equal("AcDbPolygonMesh", mesh.ObjectName)
        ' Corners given in perimeter order 0,0 1,0 1,1 0,1 are stored with the last two swapped,
        ' as two rows of two.
        Assert.Equal({0.0, 0, 0, 1, 0, 0, 0, 1, 0, 1, 1, 0}, mesh.Coordinates)
        Assert.Equal({255, 0, 0}, {mesh.TrueColor.Red, mesh.TrueColor.Green, mesh.TrueColor.Blue})
        ' With the final coordinate dropped, the eleven remaining numbers draw no mesh in the
        ' fresh document.
        Run("AddEntity,3dmesh,255,0,0,0,0,0,0,1,0,0,1,1,0,0,1")
        Assert.Empty(Drawing())
    End Sub

    <Fact>
    Public Sub OlderClassLeavesStandardOutputOpenAfterAnExport()
        Dim output As New StringWriter()
        Console.SetOut(output)
        Dim cad As New VbAutocad()
        Assert.True(cad.GetCadApp())
        cad.writeAutoCad("Console", 0, 1, "")
        ' This line reaching the same writer shows that the export left standard output open and
        ' usable.
        Console.WriteLine("next")
        Assert.Equal(Exported() & Lines("next|"), output.ToString())
    End Sub

    <Fact>
    Public Sub UnknownCommandIsReportedAndTheRunGoesOn()
        Assert.Equal(Lines("0|"), Run("bogus,1", "getLayerNames"))
        Assert.Equal(Lines("unknown command: bogus|"), errors.ToString())
    End Sub
End Class
