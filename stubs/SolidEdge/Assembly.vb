' Stand-in for the CAD host's assembly type library: assembly documents read from their XML file,
' occurrences pointing at other document files, physical properties summed from them. Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeAssembly_VALRETIA

    ''' <summary>An assembly: &lt;Occurrence name="part:1" file="part.par"/&gt; for each occurrence; the
    ''' file is relative to the assembly's folder.</summary>
    Partial Public Class AssemblyDocument
        Inherits SolidEdgeDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Public ReadOnly Property Occurrences As Occurrences
            Get
                Return New Occurrences(Me)
            End Get
        End Property

        Public ReadOnly Property PhysicalProperties As PhysicalProperties
            Get
                Return New PhysicalProperties(Me)
            End Get
        End Property

        ''' <summary>What the variables Mass and Volume show: the sums over the occurrences.</summary>
        Friend Function PhysicalData() As Double()
            Dim sums As Double() = PhysicalProperties.Sums()
            Return {sums(0), sums(1)}
        End Function

        Public ReadOnly Property GeometricVersion As Integer
            Get
                Return CInt(If(Data.Attribute("geometricVersion"), New XAttribute("x", 0)))
            End Get
        End Property
    End Class

    Partial Public Class Occurrences
        Inherits SolidEdgeFramework_VALRETIA.ElementList(Of Occurrence)

        Friend Sub New(asm As AssemblyDocument)
            MyBase.New(Function() asm.Data.Elements("Occurrence").Select(Function(e, i) New Occurrence(asm, e, i + 1)))
        End Sub
    End Class

    Partial Public Class Occurrence
        Private ReadOnly _Asm As AssemblyDocument
        Friend ReadOnly Element As XElement
        Private ReadOnly _Index As Integer

        Friend Sub New(asm As AssemblyDocument, el As XElement, index As Integer)
            _Asm = asm
            Element = el
            _Index = index
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return If(CStr(Element.Attribute("name")), System.IO.Path.GetFileNameWithoutExtension(CStr(Element.Attribute("file"))) & ":" & _Index)
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _Index
            End Get
        End Property

        ''' <summary>igSubAssembly for an assembly's occurrence, igPart for any other.</summary>
        Public ReadOnly Property Type As ObjectType
            Get
                Return If(TypeOf OccurrenceDocument Is AssemblyDocument, ObjectType.igSubAssembly, ObjectType.igPart)
            End Get
        End Property

        Public ReadOnly Property OccurrenceFileName As String
            Get
                Return SolidEdgeDocument.FileBeside(_Asm.FullName, CStr(Element.Attribute("file")))
            End Get
        End Property

        ''' <summary>The document of the occurrence's file, read once by the application.</summary>
        Public ReadOnly Property OccurrenceDocument As Object
            Get
                Return _Asm.Application.Documents.GetDocument(OccurrenceFileName)
            End Get
        End Property

        Public ReadOnly Property IncludeInPhysicalProperties As Boolean
            Get
                Return CBool(If(Element.Attribute("include"), New XAttribute("x", True)))
            End Get
        End Property

        ''' <summary>An occurrence with a body of its own (&lt;Occurrence ..&gt;&lt;Body ../&gt;&lt;/Occurrence&gt;) overrides its document's body.</summary>
        Public ReadOnly Property HasBodyOverride As Boolean
            Get
                Return Element.Element("Body") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Body As Object
            Get
                Return SolidEdgeGeometry_VALRETIA.Body.OfElement(Element)
            End Get
        End Property

        ''' <summary>Lets the document be changed; a write-protected file can't be made writable.</summary>
        Public Sub MakeWritable()
            If (System.IO.File.GetAttributes(OccurrenceFileName) And System.IO.FileAttributes.ReadOnly) <> 0 Then
                Throw New UnauthorizedAccessException("The file is write-protected: " & OccurrenceFileName)
            End If
            CType(OccurrenceDocument, SolidEdgeDocument).Data.SetAttributeValue("readOnly", Nothing)
        End Sub
    End Class

    ''' <summary>The assembly's physical properties: the sums over the occurrences included in them whose
    ''' file is there (a part's physical data, a sub-assembly's sums). They are up to date when every
    ''' included part's physical properties are.</summary>
    Partial Public Class PhysicalProperties
        Private ReadOnly _Asm As AssemblyDocument

        Friend Sub New(asm As AssemblyDocument)
            _Asm = asm
        End Sub

        Private ReadOnly Property Included As IEnumerable(Of Object)
            Get
                Return _Asm.Occurrences.Cast(Of Occurrence)().Where(Function(o) o.IncludeInPhysicalProperties AndAlso System.IO.File.Exists(o.OccurrenceFileName)).Select(Function(o) o.OccurrenceDocument).ToList()
            End Get
        End Property

        Public ReadOnly Property IsUpToDate As Boolean
            Get
                Return Included.All(Function(d) If(TypeOf d Is AssemblyDocument, CType(d, AssemblyDocument).PhysicalProperties.IsUpToDate,
                                                   CType(d, SolidEdgePart_VALRETIA.ModelDocument).PhysicalPropertiesStatus <> SolidEdgePart_VALRETIA.PhysicalPropertiesStatusConstants.seOutOfDate))
            End Get
        End Property

        ''' <summary>Computes the physical properties of every included part that is out of date.</summary>
        Public Sub Update()
            For Each d As Object In Included
                If TypeOf d Is AssemblyDocument Then
                    CType(d, AssemblyDocument).PhysicalProperties.Update()
                Else
                    CType(d, SolidEdgePart_VALRETIA.ModelDocument).UpdatePhysicalProperties()
                End If
            Next
        End Sub

        ''' <summary>Mass, volume and area summed over the included occurrences.</summary>
        Friend Function Sums() As Double()
            Dim total As Double() = {0, 0, 0}
            For Each d As Object In Included
                Dim values As Double() = If(TypeOf d Is AssemblyDocument, CType(d, AssemblyDocument).PhysicalProperties.Sums(), CType(d, SolidEdgePart_VALRETIA.ModelDocument).PhysicalData())
                For i As Integer = 0 To 2
                    total(i) += values(i)
                Next
            Next
            Return total
        End Function

        Public Sub GetAssemblyPhysicalProperties(ByRef Mass As Double, ByRef Volume As Double, ByRef Area As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef CGPoint As Array, ByRef CoordinateSystem As Array, ByRef IsAssemblyProperty As Boolean, ByRef IsValid As Boolean)
            Dim total As Double() = Sums()
            Mass = total(0) : Volume = total(1) : Area = total(2)
            IsAssemblyProperty = False
            IsValid = IsUpToDate
        End Sub
    End Class

End Namespace
