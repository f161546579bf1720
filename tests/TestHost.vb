Imports System.IO
Imports System.Xml.Linq
Imports SolidEdgeFramework_VALRETIA

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: the stand-in application, documents written from XML text, and
''' a tool started as the host framework starts it.</summary>
Friend Module TestHost

    Friend ReadOnly BinPath As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>A folder of its own for a test's files, with the shipped global preferences.</summary>
    Friend Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "tooltests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each file As String In Directory.GetFiles(Path.Combine(BinPath, "Global"))
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Return folder
    End Function

    ''' <summary>Writes a document file and returns its full name.</summary>
    Friend Function WriteDocument(folder As String, name As String, xml As String) As String
        Dim file As String = Path.Combine(folder, name)
        XElement.Parse(xml).Save(file)
        Return file
    End Function

    ''' <summary>Sets entries of the global preferences in the folder (section, entry, value).</summary>
    Friend Sub SetPreference(folder As String, file As String, section As String, entry As String, value As Object)
        Dim ini As New AMS.Profile.Ini(Path.Combine(folder, file))
        ini.SetValue(section, entry, value)
    End Sub

    Friend Function StartPropPublisher(app As Application, folder As String) As PropPublisher.VALRETIATool
        Dim tool As New PropPublisher.VALRETIATool
        Dim appObject As Object = app
        Assert.True(tool.InitializeToolEx("en-US", appObject, folder))
        Return tool
    End Function

    Friend Function CustomProperty(doc As SolidEdgeDocument, name As String) As Object
        Dim prop As [Property] = doc.Properties.Item("Custom").Item(name)
        Return If(prop Is Nothing, Nothing, prop.Value)
    End Function

    ''' <summary>Runs the action; the first modal dialog it opens is handed to answer.</summary>
    Friend Sub AnswerDialog(answer As Action(Of System.Windows.Forms.Form), action As Action)
        Using t As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   Dim f As System.Windows.Forms.Form = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().LastOrDefault(Function(x) x.Modal)
                                   If f IsNot Nothing Then
                                       t.Stop()
                                       answer(f)
                                   End If
                               End Sub
            t.Start()
            action()
        End Using
    End Sub

End Module
