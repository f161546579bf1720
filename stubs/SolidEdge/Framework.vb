' Stand-in for the CAD host's framework type library (application, events, documents, file
' properties, variables, units). Not the host: a plain replacement that keeps each document in
' one XML file (format in README.md) and does the plain real work on it.
Imports System.Xml.Linq
Imports System.Globalization

Namespace SolidEdgeFramework_VALRETIA

    Public Enum DocumentTypeConstants
        igUnknownDocument = 0
        igPartDocument = 1
        igDraftDocument = 2
        igAssemblyDocument = 3
        igSheetMetalDocument = 4
        igSyncPartDocument = 8
        igSyncSheetMetalDocument = 9
        igSyncAssemblyDocument = 10
    End Enum

    Public Enum UnitTypeConstants
        igUnitDistance = 1
        igUnitAngle = 2
        igUnitMass = 3
        igUnitTime = 4
        igUnitArea = 13
        igUnitVelocity = 37
        igUnitVolume = 56
        igUnitScalar = 58
    End Enum

    Public Enum ObjectType
        igVariable = 1
        igPart = 2
        igSubAssembly = 3
        igDimension = 488188096
    End Enum

    Public Interface ISEApplicationEvents_Event
        Event AfterActiveDocumentChange(theDocument As Object)
        Event AfterDocumentOpen(theDocument As Object)
        Event AfterNewDocumentOpen(theDocument As Object)
        Event BeforeDocumentSave(theDocument As Object)
        Event AfterDocumentSave(theDocument As Object)
        Event BeforeDocumentPrint(theDocument As Object, hDC As Integer, ByRef ModelToDC As Double, ByRef Rect As Integer)
        Event BeforeCommandRun(theCommandID As Integer)
        Event AfterCommandRun(theCommandID As Integer)
    End Interface

    ''' <summary>The application's event source; the host example raises each event.</summary>
    Public Class ApplicationEvents
        Implements ISEApplicationEvents_Event

        Public Event AfterActiveDocumentChange(theDocument As Object) Implements ISEApplicationEvents_Event.AfterActiveDocumentChange
        Public Event AfterDocumentOpen(theDocument As Object) Implements ISEApplicationEvents_Event.AfterDocumentOpen
        Public Event AfterNewDocumentOpen(theDocument As Object) Implements ISEApplicationEvents_Event.AfterNewDocumentOpen
        Public Event BeforeDocumentSave(theDocument As Object) Implements ISEApplicationEvents_Event.BeforeDocumentSave
        Public Event AfterDocumentSave(theDocument As Object) Implements ISEApplicationEvents_Event.AfterDocumentSave
        Public Event BeforeDocumentPrint(theDocument As Object, hDC As Integer, ByRef ModelToDC As Double, ByRef Rect As Integer) Implements ISEApplicationEvents_Event.BeforeDocumentPrint
        Public Event BeforeCommandRun(theCommandID As Integer) Implements ISEApplicationEvents_Event.BeforeCommandRun
        Public Event AfterCommandRun(theCommandID As Integer) Implements ISEApplicationEvents_Event.AfterCommandRun

        Public Sub RaiseAfterActiveDocumentChange(doc As Object)
            RaiseEvent AfterActiveDocumentChange(doc)
        End Sub
        Public Sub RaiseAfterDocumentOpen(doc As Object)
            RaiseEvent AfterDocumentOpen(doc)
        End Sub
        Public Sub RaiseAfterNewDocumentOpen(doc As Object)
            RaiseEvent AfterNewDocumentOpen(doc)
        End Sub
        Public Sub RaiseBeforeDocumentSave(doc As Object)
            RaiseEvent BeforeDocumentSave(doc)
        End Sub
        Public Sub RaiseAfterDocumentSave(doc As Object)
            RaiseEvent AfterDocumentSave(doc)
        End Sub
        Public Sub RaiseBeforeDocumentPrint(doc As Object)
            Dim scale As Double = 1.0
            Dim rect As Integer = 0
            ' The device context is always 0 and the scale and rectangle are local values, so
            ' anything a handler writes back through the ByRef arguments is discarded; the host
            ' passes the real printer context.
            RaiseEvent BeforeDocumentPrint(doc, 0, scale, rect)
        End Sub
        Public Sub RaiseBeforeCommandRun(id As Integer)
            RaiseEvent BeforeCommandRun(id)
        End Sub
        Public Sub RaiseAfterCommandRun(id As Integer)
            RaiseEvent AfterCommandRun(id)
        End Sub
    End Class

    Partial Public Class Application
        Private ReadOnly _Events As New ApplicationEvents
        Private ReadOnly _Documents As Documents

        Public Sub New(Optional version As String = "110.0.0.0")
            Me.Version = version
            _Documents = New Documents(Me)
        End Sub

        Public Property Version As String
        ''' <summary>
        ''' hWnd is fixed at 1 in this stub and never names a real window, unlike the host, which
        ''' gives the handle of its main window.
        ''' </summary>
        Public Property hWnd As Integer = 1
        Public Property ActiveStatusBarPart As Integer
        Public Property StatusBar As String = ""
        Public Property ActiveDocument As Object

        Public ReadOnly Property ApplicationEvents As ApplicationEvents
            Get
                Return _Events
            End Get
        End Property

        Public ReadOnly Property Documents As Documents
            Get
                Return _Documents
            End Get
        End Property

        ''' <summary>
        ''' Does nothing in this stub, unlike the host, which brings its main window to the front.
        ''' </summary>
        Public Sub Activate()
        End Sub
        Public Sub SetOLERequestPendingTimeout(milliseconds As Object)
        End Sub
        Public Sub SetOLEServerBusyTimeout(milliseconds As Object)
        End Sub
    End Class

    ''' <summary>A collection of a document's objects, each read from one element of its file.</summary>
    Public Class ElementList(Of T)
        Implements IEnumerable

        Private ReadOnly _Items As Func(Of IEnumerable(Of T))

        Friend Sub New(items As Func(Of IEnumerable(Of T)))
            _Items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Items().Count()
            End Get
        End Property

        Public Function Item(Index As Integer) As T
            Return _Items().ElementAt(Index - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Items().GetEnumerator()
        End Function
    End Class

    ''' <summary>The open documents; a document file read for another (occurrence, model link) is
    ''' loaded once and kept, without becoming a window of its own.</summary>
    Public Class Documents

        Private ReadOnly _App As Application
        Private ReadOnly _Open As New List(Of SolidEdgeDocument)
        Private ReadOnly _Loaded As New Dictionary(Of String, SolidEdgeDocument)(StringComparer.OrdinalIgnoreCase)
        Private _NewCount As Integer

        Friend Sub New(app As Application)
            _App = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Open.Count
            End Get
        End Property

        ''' <summary>Opens a document file as a window and makes it the active document; with
        ''' DocRelationAutoServer (any value) only reads it, without a window.</summary>
        Public Function Open(Filename As String, Optional DocRelationAutoServer As Object = Nothing) As Object
            Dim doc As SolidEdgeDocument = GetDocument(Filename)
            If DocRelationAutoServer IsNot Nothing Then Return doc
            If Not _Open.Contains(doc) Then _Open.Add(doc)
            _App.ActiveDocument = doc
            Return doc
        End Function

        ''' <summary>A new, never saved document of the given type (Part, SheetMetal, Assembly, Draft).</summary>
        Public Function Add(DocumentType As String) As Object
            _NewCount += 1
            ' The type is a bare name such as Part or Draft, matched to igPartDocument and the
            ' like by Enum.Parse in Create. The host instead takes a program identifier such as
            ' SolidEdge.PartDocument, which here would throw when parsed.
            Dim root As New XElement("Document", New XAttribute("type", DocumentType))
            Dim doc As SolidEdgeDocument = SolidEdgeDocument.Create(_App, root, "")
            doc.NewName = DocumentType & _NewCount & SolidEdgeDocument.Extension(doc.Type)
            _Open.Add(doc)
            _App.ActiveDocument = doc
            Return doc
        End Function

        ''' <summary>Reads a document file once; later calls return the same object.</summary>
        Friend Function GetDocument(Filename As String) As SolidEdgeDocument
            Dim full As String = System.IO.Path.GetFullPath(Filename)
            Dim doc As SolidEdgeDocument = Nothing
            If Not _Loaded.TryGetValue(full, doc) Then
                doc = SolidEdgeDocument.Create(_App, XDocument.Load(full).Root, full)
                _Loaded(full) = doc
            End If
            Return doc
        End Function

        Friend Sub Register(doc As SolidEdgeDocument)
            _Loaded(doc.FullName) = doc
        End Sub

        Public Sub Close(doc As SolidEdgeDocument)
            _Open.Remove(doc)
            If _App.ActiveDocument Is doc Then
                _App.ActiveDocument = If(_Open.Count > 0, _Open(_Open.Count - 1), Nothing)
            End If
        End Sub
    End Class

    Partial Public Class SolidEdgeDocument
        Private _FullName As String
        Friend NewName As String
        Private _Variables As Variables
        Private _Properties As PropertySets
        ''' <summary>True once the content changed in memory after it was read or saved.</summary>
        Private _Changed As Boolean

        ''' <summary>The document's file content; every object of the document reads and writes it.</summary>
        Public ReadOnly Property Data As XElement

        Protected Sub New(app As Application, root As XElement, fullName As String)
            Me.Application = app
            Data = root
            _FullName = fullName
            AddHandler root.Changed, Sub(sender, e) _Changed = True
        End Sub

        Friend Shared Function Create(app As Application, root As XElement, fullName As String) As SolidEdgeDocument
            Dim typeName As String = CStr(root.Attribute("type"))
            Dim docType As DocumentTypeConstants = CType([Enum].Parse(GetType(DocumentTypeConstants), "ig" & typeName & "Document", True), DocumentTypeConstants)
            Select Case docType
                Case DocumentTypeConstants.igPartDocument, DocumentTypeConstants.igSyncPartDocument
                    Return New SolidEdgePart_VALRETIA.PartDocument(app, root, fullName)
                Case DocumentTypeConstants.igSheetMetalDocument, DocumentTypeConstants.igSyncSheetMetalDocument
                    Return New SolidEdgePart_VALRETIA.SheetMetalDocument(app, root, fullName)
                Case DocumentTypeConstants.igAssemblyDocument, DocumentTypeConstants.igSyncAssemblyDocument
                    Return New SolidEdgeAssembly_VALRETIA.AssemblyDocument(app, root, fullName)
                Case DocumentTypeConstants.igDraftDocument
                    Return New SolidEdgeDraft_VALRETIA.DraftDocument(app, root, fullName)
            End Select
            Throw New NotSupportedException("Document type " & typeName)
        End Function

        Friend Shared Function Extension(docType As DocumentTypeConstants) As String
            Select Case docType
                Case DocumentTypeConstants.igDraftDocument : Return ".dft"
                Case DocumentTypeConstants.igAssemblyDocument, DocumentTypeConstants.igSyncAssemblyDocument : Return ".asm"
                Case DocumentTypeConstants.igSheetMetalDocument, DocumentTypeConstants.igSyncSheetMetalDocument : Return ".psm"
                Case Else : Return ".par"
            End Select
        End Function

        Public ReadOnly Property Application As Application
        Public ReadOnly Property Parent As Application
            Get
                Return Application
            End Get
        End Property

        Public ReadOnly Property Type As DocumentTypeConstants
            Get
                Return CType([Enum].Parse(GetType(DocumentTypeConstants), "ig" & CStr(Data.Attribute("type")) & "Document", True), DocumentTypeConstants)
            End Get
        End Property

        ''' <summary>The full file name; a new document has only its name until it is saved.</summary>
        Public ReadOnly Property FullName As String
            Get
                Return If(_FullName = "", NewName, _FullName)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(FullName)
            End Get
        End Property

        ''' <summary>The folder of the file, empty while the document was never saved.</summary>
        Public ReadOnly Property Path As String
            Get
                Return If(_FullName = "", "", System.IO.Path.GetDirectoryName(_FullName))
            End Get
        End Property

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return CBool(If(Data.Attribute("readOnly"), New XAttribute("x", False)))
            End Get
        End Property

        Public ReadOnly Property Variables As Variables
            Get
                If _Variables Is Nothing Then _Variables = New Variables(Me)
                Return _Variables
            End Get
        End Property

        Public ReadOnly Property Properties As PropertySets
            Get
                If _Properties Is Nothing Then _Properties = New PropertySets(Me)
                Return _Properties
            End Get
        End Property

        Public ReadOnly Property UnitsOfMeasure As UnitsOfMeasure
            Get
                Return New UnitsOfMeasure(Me)
            End Get
        End Property

        ''' <summary>The file content with every formula's current value, as it is written on save.</summary>
        Public Function ToXml() As XElement
            Variables.Refresh()
            Return Data
        End Function

        Public Sub Save()
            SaveAs(_FullName)
        End Sub

        Public Sub SaveAs(NewName As String)
            Dim full As String = System.IO.Path.GetFullPath(NewName)
            ToXml().Save(full)
            _FullName = full
            _Changed = False
            Application.Documents.Register(Me)
            ' An assembly is saved together with the documents under it that changed in memory.
            Dim asm As SolidEdgeAssembly_VALRETIA.AssemblyDocument = TryCast(Me, SolidEdgeAssembly_VALRETIA.AssemblyDocument)
            If asm Is Nothing Then Return
            For Each occ As SolidEdgeAssembly_VALRETIA.Occurrence In asm.Occurrences
                If Not System.IO.File.Exists(occ.OccurrenceFileName) Then Continue For
                Dim doc As SolidEdgeDocument = CType(occ.OccurrenceDocument, SolidEdgeDocument)
                If doc._Changed AndAlso Not doc.ReadOnly Then doc.Save()
            Next
        End Sub

        Public Sub Close()
            Application.Documents.Close(Me)
        End Sub

        ''' <summary>A number attribute (invariant culture); 0 when the element or attribute is missing.</summary>
        Friend Shared Function Number(el As XElement, name As String) As Double
            Dim att As XAttribute = If(el Is Nothing, Nothing, el.Attribute(name))
            Return If(att Is Nothing, 0, Double.Parse(att.Value, CultureInfo.InvariantCulture))
        End Function

        ''' <summary>The full name of a file given relative to the folder of another.</summary>
        Friend Shared Function FileBeside(file As String, relative As String) As String
            Return System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(file), relative))
        End Function

        ''' <summary>A child element of the document, created when asked to.</summary>
        Friend Function Section(name As String, Optional create As Boolean = True) As XElement
            Dim el As XElement = Data.Element(name)
            If el Is Nothing AndAlso create Then
                el = New XElement(name)
                Data.Add(el)
            End If
            Return el
        End Function
    End Class

    ''' <summary>The file properties by property set: &lt;Properties set="Custom"&gt;&lt;Property name=".." type=".."&gt;value&lt;/Property&gt;;
    ''' a published variable or dimension is a custom property of its publish name, holding its value.</summary>
    Public Class PropertySets
        Private ReadOnly _Doc As SolidEdgeDocument

        Friend Sub New(doc As SolidEdgeDocument)
            _Doc = doc
        End Sub

        ''' <summary>A set by its name (any case); a missing set is created empty.</summary>
        Public Function Item(Name As String) As Properties
            If String.Equals(Name, "Custom", StringComparison.OrdinalIgnoreCase) Then _Doc.Variables.Refresh()
            Return New Properties(SetElement(Name))
        End Function

        Friend Function SetElement(Name As String) As XElement
            Dim el As XElement = _Doc.Data.Elements("Properties").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("set")), Name, StringComparison.OrdinalIgnoreCase))
            If el Is Nothing Then
                el = New XElement("Properties", New XAttribute("set", Name))
                _Doc.Data.Add(el)
            End If
            Return el
        End Function
    End Class

    Public Class Properties
        Private ReadOnly _Set As XElement

        ''' <summary>The standard properties every document's SummaryInformation set has, empty when unset.</summary>
        Private Shared ReadOnly SummaryNames As String() = {"Title", "Subject", "Author", "Keywords", "Comments", "Template", "LastSavedBy", "RevisionNumber"}

        Friend Sub New(el As XElement)
            _Set = el
        End Sub

        ''' <summary>A property by name (any case), or Nothing; a missing standard summary property is added empty.</summary>
        Public Function Item(Name As String) As [Property]
            Dim el As XElement = _Set.Elements("Property").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("name")), Name, StringComparison.OrdinalIgnoreCase))
            If el Is Nothing AndAlso String.Equals(CStr(_Set.Attribute("set")), "SummaryInformation", StringComparison.OrdinalIgnoreCase) _
                AndAlso SummaryNames.Contains(Name, StringComparer.OrdinalIgnoreCase) Then Return Add(Name, "")
            Return If(el Is Nothing, Nothing, New [Property](el))
        End Function

        Public Function Add(Name As String, Value As Object) As [Property]
            Dim p As New [Property](New XElement("Property", New XAttribute("name", Name)))
            _Set.Add(p.Element)
            p.Value = Value
            Return p
        End Function

        ''' <summary>Sets a property, adding it when missing.</summary>
        Friend Sub SetValue(Name As String, Value As Object)
            Dim p As [Property] = Item(Name)
            If p Is Nothing Then Add(Name, Value) Else p.Value = Value
        End Sub
    End Class

    Public Class [Property]
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        ''' <summary>The value typed as stored (String, Double, Integer, Boolean, Date).</summary>
        Public Property Value As Object
            Get
                Dim text As String = Element.Value
                Select Case CStr(Element.Attribute("type"))
                    Case "Double" : Return Double.Parse(text, CultureInfo.InvariantCulture)
                    Case "Integer" : Return Integer.Parse(text, CultureInfo.InvariantCulture)
                    Case "Boolean" : Return Boolean.Parse(text)
                    Case "Date" : Return Date.Parse(text, CultureInfo.InvariantCulture)
                    Case Else : Return text
                End Select
            End Get
            Set(value As Object)
                Dim typeName As String = "String"
                If TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                    typeName = "Double"
                ElseIf TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long Then
                    typeName = "Integer"
                ElseIf TypeOf value Is Boolean Then
                    typeName = "Boolean"
                ElseIf TypeOf value Is Date Then
                    typeName = "Date"
                End If
                Element.SetAttributeValue("type", If(typeName = "String", Nothing, typeName))
                Element.Value = If(value Is Nothing, "", Convert.ToString(value, CultureInfo.InvariantCulture))
            End Set
        End Property

        Public Sub Delete()
            Element.Remove()
        End Sub
    End Class

End Namespace
