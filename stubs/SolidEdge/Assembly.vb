' Stand-in for the CAD host's assembly type library: assembly documents read from their XML file,
' occurrences pointing at other document files, physical properties summed from them. Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeAssembly_VALRETIA

    Partial Public Class AssemblyDocument
        Inherits SolidEdgeDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Public ReadOnly Property Occurrences As Occurrences
            Get
                Throw New NotImplementedException()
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
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As Occurrence
            Throw New NotImplementedException()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class Occurrence
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Index As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Type As ObjectType
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property OccurrenceFileName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property OccurrenceDocument As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property IncludeInPhysicalProperties As Boolean
            Get
                Throw New NotImplementedException()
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
