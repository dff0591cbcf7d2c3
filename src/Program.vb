''' <summary>
''' Each comma-separated line of standard input becomes a call on one AutocadCom that stays attached
''' for the whole run. Main prints only what getLayerNames and getFromCad1 return, and it reports an
''' unknown command on standard error without ending the loop. Exit code 1 means attaching failed,
''' and 0 means the input ran out.
''' </summary>
Public Module Program
    ''' <summary>
    ''' Attaches to the running AutoCAD, then runs one command a line from standard input until it
    ''' ends. Field 0 of a line names the AutocadCom method.
    ''' </summary>
    Public Function Main() As Integer
        Dim cad As New AutocadCom()
        If Not cad.GetCadApp() Then
            Console.Error.WriteLine("AutoCAD is not running")
            Return 1
        End If
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            ' Split does no quoting. An empty line gives one empty field and reaches Case Else,
            ' while a line with too few fields makes fields(1) to fields(4) throw out of Main.
            Dim fields() As String = line.Split(",")
            Select Case fields(0)
                Case "newDocument"
                    cad.newDocument()
                Case "Addlayer"
                    cad.Addlayer(fields(1))
                Case "zoomAll"
                    cad.zoomAll()
                Case "update"
                    cad.update()
                Case "zoom2Points"
                    ' Gets the whole line with the command name included, as AddEntity does.
                    cad.zoom2Points(line)
                Case "getLayerNames"
                    Console.WriteLine(cad.getLayerNames())
                Case "getFromCad1"
                    Dim nEnt, n As Long
                    cad.getFromCad1(nEnt, n)
                    Console.WriteLine(nEnt & "," & n)
                Case "writeAutoCadLayers"
                    cad.writeAutoCadLayers(fields(1))
                Case "writeAutoCad"
                    cad.writeAutoCad(fields(1), fields(2), fields(3), fields(4))
                Case "AddEntity"
                    cad.AddEntity(line)
                Case Else
                    Console.Error.WriteLine("unknown command: " & fields(0))
            End Select
            line = Console.ReadLine()
        Loop
        Return 0
    End Function
End Module
