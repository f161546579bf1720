' The host example: plays the tool framework and the CAD application for the tools. It creates the
' stand-in application, loads each tool assembly, creates its IPBUTool and IPBUToolInfo classes by
' full name, starts the tool, runs the steps given (each raising what the CAD application would
' raise) and ends the tools. Syntax: see README.md.
Imports System.IO
Imports System.Reflection
Imports PBUTool.PBUToolInterfaces1
Imports SolidEdgeFramework_VALRETIA

''' <summary>
''' Reads the arguments in three runs: options starting with -- that each take the next argument as
''' their value, then paths ending in .dll, each loaded and started in order, then steps handed to
''' RunStep, which returns the index of the next step. Afterwards every loaded tool is terminated in
''' load order, and 0 is returned unless an exception escapes.
''' </summary>
Module Program

    Private Class LoadedTool
        Public ShortName As String
        Public Tool As IPBUTool
        Public Initialized As Boolean
    End Class

    Function Main(args As String()) As Integer
        Dim version As String = "110.0.0.0"
        Dim language As String = "en-US"
        Dim globalPath As String = ""
        Dim i As Integer = 0
        Do While i < args.Length AndAlso args(i).StartsWith("--")
            Select Case args(i)
                Case "--version" : version = args(i + 1)
                Case "--language" : language = args(i + 1)
                Case "--global" : globalPath = Path.GetFullPath(args(i + 1))
                Case Else : Throw New ArgumentException("Unknown option " & args(i))
            End Select
            i += 2
        Loop

        log4net.Config.XmlConfigurator.Configure(New FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ToolHost.log4net.config")))
        Dim app As New Application(version)
        Console.WriteLine("Application version " & app.Version)

        Dim tools As New List(Of LoadedTool)
        Do While i < args.Length AndAlso args(i).EndsWith(".dll", StringComparison.OrdinalIgnoreCase)
            tools.Add(StartTool(Path.GetFullPath(args(i)), language, app, globalPath))
            i += 1
        Loop

        Do While i < args.Length
            i = RunStep(args, i, app, tools)
        Loop

        For Each t As LoadedTool In tools
            Console.WriteLine("TerminateTool " & t.ShortName & ": " & t.Tool.TerminateTool())
        Next
        Return 0
    End Function

    Private Function CreateByFullName(Of T)(asm As Assembly) As T
        Dim fullName As String = asm.GetExportedTypes().First(Function(c) c.IsClass AndAlso Not c.IsAbstract AndAlso GetType(T).IsAssignableFrom(c)).FullName
        Return CType(Activator.CreateInstance(asm.GetType(fullName)), T)
    End Function

    Private Function StartTool(file As String, language As String, app As Application, globalPath As String) As LoadedTool
        Dim asm As Assembly = Assembly.LoadFrom(file)
        Dim info As IPBUToolInfo = CreateByFullName(Of IPBUToolInfo)(asm)
        Dim tool As IPBUTool = CreateByFullName(Of IPBUTool)(asm)
        info.SetLanguage(language)
        Console.WriteLine("Tool " & info.GetToolShortName() & ": " & info.GetToolName())
        Console.WriteLine("  " & info.GetToolDescription())
        Dim appObject As Object = app
        Dim initialized As Boolean = tool.InitializeToolEx(language, appObject, globalPath)
        Console.WriteLine("InitializeToolEx: " & initialized)
        For c As Short = 0 To CShort(tool.GetCommandCount() - 1)
            Console.WriteLine("  Command " & c & ": " & tool.GetCommandText(c))
        Next
        Return New LoadedTool With {.ShortName = info.GetToolShortName(), .Tool = tool, .Initialized = initialized}
    End Function

    ''' <summary>Runs the step at args(i) and returns the index of the next one.</summary>
    Private Function RunStep(args As String(), i As Integer, app As Application, tools As List(Of LoadedTool)) As Integer
        Dim events As ApplicationEvents = app.ApplicationEvents
        Dim doc As SolidEdgeDocument = TryCast(app.ActiveDocument, SolidEdgeDocument)
        Dim argument As String = If(i + 1 < args.Length, args(i + 1), "")
        Console.WriteLine("> " & args(i) & If(TakesArgument(args(i), argument), " " & argument, "") & If(args(i) = "command", " " & args(i + 2), ""))
        Select Case args(i)
            Case "open"
                doc = CType(app.Documents.Open(argument), SolidEdgeDocument)
                events.RaiseAfterDocumentOpen(doc)
                events.RaiseAfterActiveDocumentChange(doc)
            Case "new"
                doc = CType(app.Documents.Add(argument), SolidEdgeDocument)
                events.RaiseAfterNewDocumentOpen(doc)
            Case "save"
                If doc.Path = "" AndAlso Not TakesArgument("save", argument) Then
                    Console.WriteLine("save: a new document needs a file name (save FILE)")
                    Return i + 1
                End If
                events.RaiseBeforeDocumentSave(doc)
                If TakesArgument("save", argument) Then doc.SaveAs(argument) Else doc.Save()
                events.RaiseAfterDocumentSave(doc)
                Console.WriteLine("saved " & doc.FullName)
            Case "print"
                events.RaiseBeforeDocumentPrint(doc)
            Case "run"
                events.RaiseBeforeCommandRun(CInt(argument))
                events.RaiseAfterCommandRun(CInt(argument))
            Case "command"
                Dim tool As LoadedTool = tools.First(Function(t) t.ShortName = argument)
                Dim docObject As Object = doc
                Dim index As Short = CShort(args(i + 2))
                ' The framework offers a command only when its tool initialized and enables it.
                If tool.Initialized AndAlso tool.Tool.GetUpdatedUICommand(index) <> 0 Then
                    tool.Tool.StartCommand(index, docObject)
                Else
                    Console.WriteLine("command " & index & " is not available")
                End If
                Return i + 3
            Case "close"
                doc.Close()
            Case "show"
                Console.WriteLine(doc.ToXml().ToString())
            Case Else
                Throw New ArgumentException("Unknown step " & args(i))
        End Select
        Return If(TakesArgument(args(i), argument), i + 2, i + 1)
    End Function

    Private Function TakesArgument(stepName As String, argument As String) As Boolean
        Select Case stepName
            Case "open", "new", "run", "command" : Return True
            Case "save" : Return argument <> "" AndAlso Not {"open", "new", "save", "print", "run", "command", "close", "show"}.Contains(argument)
            Case Else : Return False
        End Select
    End Function

End Module
