''' <summary>
''' A short frame application for trying the DTM: it loads the DTM as a frame does, prints what the
''' DTM tells about itself and opens the GUI function named on the command line (Parameters,
''' Diagnosis or Monitor) in a window until the window is closed.
''' </summary>
Public Module Program
    Private Const SystemTag As String = "Adapter1"
    Private Const UserInformation As String = "<FDT><FDTUserInformation userLevel=""maintenance"" loginLocation=""example""/></FDT>"

    Public Sub Main(ByVal args As String())
        ' With no argument, Parameters is opened; the name is later compared case-sensitively with
        ' each function's fdt:name.
        Dim functionName As String = If(args.Length > 0, args(0), "Parameters")
        Dim frame As New ExampleFrame

        Dim dtm As Object = CreateObject("ElvoVik.CDtmMain")
        ' The persistence InitNew has to come first, because the Rules tests show that Environment
        ' is refused until it has run; the return value of Environment is not checked here.
        CType(dtm, Jigfdt.COMInterop.UCOMIPersistStreamInit).InitNew()
        CType(dtm, IDtm).Environment(SystemTag, frame)
        CType(dtm, IDtm).InitNew("")
        Console.WriteLine("DTM information:" & vbNewLine & CType(dtm, IDtmInformation).GetInformation())
        Dim functions As String = CType(dtm, IDtm).GetFunctions("")
        Console.WriteLine("DTM functions:" & vbNewLine & functions)
        ' A refused Config is only reported; the program still goes on to look up and open the
        ' function.
        If Not CType(dtm, IDtm).Config(UserInformation) Then
            Console.WriteLine("Config: False, refused by the DTM's evaluation check.")
        End If

        Dim functionId As String = Nothing
        Dim doc As New XmlDocument
        doc.LoadXml(functions)
        For Each node As XmlElement In doc.GetElementsByTagName("Function")
            ' The loop has no Exit For, so if several functions share the name, the id of the last
            ' one is used.
            If node.GetAttribute("fdt:name") = functionName Then functionId = node.GetAttribute("fdt:functionId")
        Next
        If functionId Is Nothing Then
            Console.WriteLine("No DTM function " & functionName & "; the DTM has Parameters, Diagnosis and Monitor.")
            Return
        End If

        Dim functionCall As String = "<FDT xmlns:func=""x-schema:FDTFunctionCallSchema.xml""><FDTFunctionCall func:functionId=""" & functionId & """/></FDT>"
        ' The DTM picks the ActiveX class for this function call, and the frame then hosts it as a
        ' WinForms control that fills the window.
        Dim control As Object = CreateObject(CType(dtm, IDtmActiveXInformation).GetActiveXProgId(functionCall))
        CType(control, IDtmActiveXControl).Init("1", functionCall, CType(dtm, IDtm))
        frame.Window = New Form With {.Text = functionName & " - " & SystemTag, .Width = 640, .Height = 600}
        frame.Window.Controls.Add(CType(control, Control))
        CType(control, Control).Dock = DockStyle.Fill
        Application.Run(frame.Window)

        ' This runs only after the window is closed, for example by CloseActiveXControlRequest,
        ' and the control is released before the DTM it was initialised with.
        Console.WriteLine("GUI control released: " & CType(control, IDtmActiveXControl).PrepareToRelease())
        Console.WriteLine("DTM released: " & CType(dtm, IDtm).PrepareToRelease())
    End Sub
End Module
