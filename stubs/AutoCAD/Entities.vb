' Stand-in for AutoCAD's COM automation, for building off Windows: model space and the entities
' that ConsoleAutocad draws and reads back, with only the members that it calls.

''' <summary>Model space, enumerable in drawing order.</summary>
Public Class AcadModelSpace
    Inherits List(Of AcadEntity)

    Private Function Draw(Of T As AcadEntity)(ByVal ent As T) As T
        Add(ent)
        Return ent
    End Function

    ''' <summary>
    ''' M and N are ignored in this stub, whereas AutoCAD takes them as the mesh's vertex counts in
    ''' its two directions and lays the points out by them.
    ''' </summary>
    Public Function Add3DMesh(ByVal M As Integer, ByVal N As Integer, ByVal points As Double()) As AcadEntity
        Return Draw(New AcadPolyline("AcDbPolygonMesh") With {.Coordinates = points})
    End Function

    Public Function AddLightWeightPolyline(ByVal points As Double()) As AcadEntity
        Return Draw(New AcadPolyline("AcDbPolyline") With {.Coordinates = points})
    End Function

    Public Function AddLine(ByVal startPoint As Double(), ByVal endPoint As Double()) As AcadEntity
        Return Draw(New AcadLine With {.StartPoint = startPoint, .EndPoint = endPoint})
    End Function

    Public Function AddArc(ByVal center As Double(), ByVal radius As Double, ByVal startAngle As Double, ByVal endAngle As Double) As AcadEntity
        Return Draw(New AcadArc With {.Center = center, .Radius = radius, .StartAngle = startAngle, .EndAngle = endAngle})
    End Function

    Public Function AddCircle(ByVal center As Double(), ByVal radius As Double) As AcadEntity
        Return Draw(New AcadCircle With {.Center = center, .Radius = radius})
    End Function

    Public Function AddText(ByVal textString As String, ByVal insertionPoint As Double(), ByVal height As Double) As AcadEntity
        Return Draw(New AcadText With {.TextString = textString, .InsertionPoint = insertionPoint, .Height = height})
    End Function
End Class

Public MustInherit Class AcadEntity
    Public ReadOnly Property ObjectName As String
    ' New entities go on the active layer, which nothing here changes.
    Public Property Layer As String = "0"
    Public Property Visible As Boolean = True
    ''' <summary>
    ''' Nothing until it is set in this stub, whereas AutoCAD's TrueColor always returns a colour
    ''' object.
    ''' </summary>
    Public Property TrueColor As AcadAcCmColor

    Protected Sub New(ByVal objectName As String)
        Me.ObjectName = objectName
    End Sub

    Public ReadOnly Property EntityName As String
        Get
            Return ObjectName
        End Get
    End Property
End Class

Public Class AcadPolyline
    Inherits AcadEntity
    Public Property Coordinates As Double()
    Public Property Closed As Boolean
    Public Property Elevation As Double

    Public Sub New(ByVal objectName As String)
        MyBase.New(objectName)
    End Sub
End Class

Public Class AcadLine
    Inherits AcadEntity
    Public Property StartPoint As Double()
    Public Property EndPoint As Double()

    Public Sub New()
        MyBase.New("AcDbLine")
    End Sub
End Class

Public Class AcadCircle
    Inherits AcadEntity
    Public Property Center As Double()
    Public Property Radius As Double

    Public Sub New()
        MyBase.New("AcDbCircle")
    End Sub

    Protected Sub New(ByVal objectName As String)
        MyBase.New(objectName)
    End Sub
End Class

Public Class AcadArc
    Inherits AcadCircle
    Public Property StartAngle As Double
    Public Property EndAngle As Double

    Public Sub New()
        MyBase.New("AcDbArc")
    End Sub

    ''' <summary>The sweep from start to end angle, brought into 0..2π.</summary>
    Public ReadOnly Property TotalAngle As Double
        Get
            Dim sweep As Double = (EndAngle - StartAngle) Mod (2 * Math.PI)
            Return If(sweep < 0, sweep + 2 * Math.PI, sweep)
        End Get
    End Property
End Class

Public Class AcadText
    Inherits AcadEntity
    Public Property TextString As String
    Public Property InsertionPoint As Double()
    Public Property Height As Double
    Public Property Rotation As Double

    Public Sub New()
        MyBase.New("AcDbText")
    End Sub

    ''' <summary>Turns the insertion point about basePoint by angle radians.</summary>
    Public Sub Rotate(ByVal basePoint As Double(), ByVal angle As Double)
        Dim dx As Double = InsertionPoint(0) - basePoint(0)
        Dim dy As Double = InsertionPoint(1) - basePoint(1)
        InsertionPoint = {basePoint(0) + dx * Math.Cos(angle) - dy * Math.Sin(angle),
                          basePoint(1) + dx * Math.Sin(angle) + dy * Math.Cos(angle),
                          InsertionPoint(2)}
        Rotation += angle
    End Sub
End Class
