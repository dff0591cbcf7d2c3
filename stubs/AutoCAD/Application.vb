' Stand-in for AutoCAD's COM automation, for building off Windows: there is no AutoCAD and no COM
' here. It holds only the members that ConsoleAutocad calls, has no screen and keeps nothing.

Public Module AcadAutomation
    Private runningApp As AcadApplication

    ''' <summary>
    ''' Found before Microsoft.VisualBasic's GetObject by the unqualified call in AutocadCom.
    ''' "AutoCAD.Application" is the one stand-in application of this process, made on the first
    ''' call; any other class is handed on.
    ''' </summary>
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If [Class] = "AutoCAD.Application" Then
            If runningApp Is Nothing Then runningApp = New AcadApplication()
            Return runningApp
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module

Public Class AcadApplication
    Public Property Visible As Boolean
    Public Property ActiveDocument As New AcadDocument()
    Public ReadOnly Property Documents As AcadDocuments

    Public Sub New()
        Documents = New AcadDocuments(Me)
    End Sub

    ' With no screen, the view commands only say what they would do.
    Public Sub ZoomAll()
        Console.Error.WriteLine("ZoomAll")
    End Sub

    Public Sub ZoomWindow(ByVal lowerLeft As Double(), ByVal upperRight As Double())
        Console.Error.WriteLine("ZoomWindow " & String.Join(",", lowerLeft) & " " & String.Join(",", upperRight))
    End Sub

    Public Sub Update()
        Console.Error.WriteLine("Update")
    End Sub

    ''' <summary>Only this release's colour class is registered; any other ProgID fails.</summary>
    Public Function GetInterfaceObject(ByVal progId As String) As Object
        If progId = "AutoCAD.AcCmColor.24" Then Return New AcadAcCmColor()
        Throw New ArgumentException("Problem in loading application: " & progId)
    End Function
End Class

Public Class AcadDocuments
    Private ReadOnly app As AcadApplication

    Public Sub New(ByVal app As AcadApplication)
        Me.app = app
    End Sub

    Public Function Add(ByVal templateName As String) As AcadDocument
        app.ActiveDocument = New AcadDocument()
        Return app.ActiveDocument
    End Function
End Class

Public Class AcadDocument
    Public ReadOnly Property ModelSpace As New AcadModelSpace()
    Public ReadOnly Property Layers As New AcadLayers()

    ''' <summary>
    ''' With no mouse, ACAD_PICKFIRST lists the 1-based drawing-order numbers of the model-space
    ''' entities that count as picked, e.g. "1,3".
    ''' </summary>
    Public ReadOnly Property PickfirstSelectionSet As List(Of AcadEntity)
        Get
            Dim picked() As String = Split(Environment.GetEnvironmentVariable("ACAD_PICKFIRST"), ",")
            Return ModelSpace.Where(Function(ent, i) picked.Contains(CStr(i + 1))).ToList()
        End Get
    End Property
End Class

Public Class AcadLayers
    Private ReadOnly all As New List(Of AcadLayer) From {New AcadLayer With {.Name = "0"}}

    Public Function Add(ByVal name As String) As AcadLayer
        Dim layer As AcadLayer = all.Find(Function(l) l.Name = name)
        If layer Is Nothing Then
            layer = New AcadLayer With {.Name = name}
            all.Add(layer)
        End If
        Return layer
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return all.Count
        End Get
    End Property

    Public Function Item(ByVal index As Integer) As AcadLayer
        Return all(index)
    End Function
End Class

Public Class AcadLayer
    Public Property Name As String
    Public Property LayerOn As Boolean = True
    Public Property Lock As Boolean
End Class

Public Class AcadAcCmColor
    Public Property Red As Integer
    Public Property Green As Integer
    Public Property Blue As Integer

    Public Sub SetRGB(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
        Red = r
        Green = g
        Blue = b
    End Sub
End Class
