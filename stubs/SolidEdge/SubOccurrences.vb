' Stand-in for the CAD host's assembly type library, continued: non-graphic occurrences and the
' occurrences of a sub-assembly as seen from the assembly above (sub-occurrences). Not the host.
Imports System.Xml.Linq

Namespace SolidEdgeAssembly_VALRETIA

    Partial Public Class Occurrence
        ''' <summary>nonGraphic="true" on the &lt;Occurrence&gt;: a member without geometry.</summary>
        Public ReadOnly Property IsNonGraphic As Boolean
            Get
                Return CBool(If(Element.Attribute("nonGraphic"), New XAttribute("x", False)))
            End Get
        End Property

        ''' <summary>The occurrences of this occurrence's assembly; none for a part.</summary>
        Public ReadOnly Property SubOccurrences As SubOccurrences
            Get
                Return New SubOccurrences(TryCast(OccurrenceDocument, AssemblyDocument))
            End Get
        End Property
    End Class

    Public Class SubOccurrences
        Implements IEnumerable
        Private ReadOnly _Asm As AssemblyDocument

        Friend Sub New(asm As AssemblyDocument)
            _Asm = asm
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            If _Asm Is Nothing Then Return Enumerable.Empty(Of SubOccurrence)().GetEnumerator()
            Return _Asm.Occurrences.Cast(Of Occurrence)().Select(Function(o) New SubOccurrence(o)).GetEnumerator()
        End Function
    End Class

    ''' <summary>An occurrence of a sub-assembly, reached from the assembly above.</summary>
    Public Class SubOccurrence
        Private ReadOnly _Occ As Occurrence

        Friend Sub New(occ As Occurrence)
            _Occ = occ
        End Sub

        Public ReadOnly Property SubOccurrenceFileName As String
            Get
                Return _Occ.OccurrenceFileName
            End Get
        End Property

        Public ReadOnly Property SubOccurrenceDocument As Object
            Get
                Return _Occ.OccurrenceDocument
            End Get
        End Property

        Public ReadOnly Property IsNonGraphic As Boolean
            Get
                Return _Occ.IsNonGraphic
            End Get
        End Property

        Public ReadOnly Property SubOccurrences As SubOccurrences
            Get
                Return _Occ.SubOccurrences
            End Get
        End Property
    End Class

End Namespace
