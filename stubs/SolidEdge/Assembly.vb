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
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property GeometricVersion As Integer
            Get
                Return CInt(If(Data.Attribute("geometricVersion"), New XAttribute("x", 0)))
            End Get
        End Property
    End Class

    Partial Public Class Occurrences
        Implements IEnumerable
        Private ReadOnly _Asm As AssemblyDocument

        Friend Sub New(asm As AssemblyDocument)
            _Asm = asm
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Asm.Data.Elements("Occurrence").Count
            End Get
        End Property

        Public Function Item(Index As Integer) As Occurrence
            Return New Occurrence(_Asm, _Asm.Data.Elements("Occurrence")(Index - 1), Index)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _Asm.Data.Elements("Occurrence").Select(Function(e, i) New Occurrence(_Asm, e, i + 1)).GetEnumerator()
        End Function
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
                Return System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_Asm.FullName), CStr(Element.Attribute("file"))))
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

        Public ReadOnly Property HasBodyOverride As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Body As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub MakeWritable()
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class PhysicalProperties
        Public ReadOnly Property IsUpToDate As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Update()
            Throw New NotImplementedException()
        End Sub
        Public Sub GetAssemblyPhysicalProperties(ByRef Mass As Double, ByRef Volume As Double, ByRef Area As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef CGPoint As Array, ByRef CoordinateSystem As Array, ByRef IsAssemblyProperty As Boolean, ByRef IsValid As Boolean)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
