' Stand-in for the CAD host's part type library: part and sheet-metal documents read from their
' XML file (models, flat patterns, bend table, physical data). Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgePart_VALRETIA

    Public Enum AddBodyTypeConstants
        igNormalBody = 0
        igSheetMetalBody = 1
        igSolidBody = 2
        igConstructionBody = 3
    End Enum

    Public Enum PartGlobalConstants
        igPartDensity = 1
        igPartAccuracy = 2
        seMaterial = 3
    End Enum

    Public Enum SheetMetalGlobalConstants
        igSheetMetalDensity = 1
        igSheetMetalAccuracy = 2
        sesmMaterial = 3
    End Enum

    Public Enum PhysicalPropertiesStatusConstants
        seComputed = 0
        seOutOfDate = 1
        seUserDefined = 2
    End Enum

    ''' <summary>What part and sheet-metal documents share: models, flat patterns, global parameters.</summary>
    Partial Public MustInherit Class ModelDocument
        Inherits SolidEdgeDocument
        Protected Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Public ReadOnly Property Models As Models
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Constructions As Constructions
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property FlatPatternModels As FlatPatternModels
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property BendTable As BendTable
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property GeometricVersion As Integer
            Get
                Return CInt(If(Data.Attribute("geometricVersion"), New XAttribute("x", 0)))
            End Get
        End Property

        Public ReadOnly Property PhysicalPropertiesStatus As PhysicalPropertiesStatusConstants
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub GetUserPhysicalProperties(ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array)
            Throw New NotImplementedException()
        End Sub

        Public Sub GetGlobalParameter(Parameter As Integer, ByRef Value As Object)
            Throw New NotImplementedException()
        End Sub

        Public Sub SetGlobalParameter(Parameter As Integer, Value As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class PartDocument
        Inherits ModelDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub
    End Class

    Partial Public Class SheetMetalDocument
        Inherits ModelDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub
    End Class

    Partial Public Class Models
        Implements IEnumerable
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As Model
            Throw New NotImplementedException()
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class Model
        Public ReadOnly Property IsModelActive As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property BodyType As AddBodyTypeConstants
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property BodyName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Body As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub GetPhysicalProperties(ByRef Status As Integer, ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double)
            Throw New NotImplementedException()
        End Sub
        Public Sub ComputePhysicalProperties(ByRef Density As Double, ByRef Accuracy As Double, ByRef Volume As Double, ByRef Area As Double, ByRef Mass As Double, ByRef CenterOfGravity As Array, ByRef CenterOfVolume As Array, ByRef GlobalMoments As Array, ByRef PrincipalMoments As Array, ByRef PrincipalAxes As Array, ByRef RadiiOfGyration As Array, ByRef RelativeAccuracyAchieved As Double, ByRef Status As Integer)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class Constructions
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class FlatPatternModels
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As FlatPatternModel
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class FlatPatternModel
        Public ReadOnly Property Features As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Body As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Update()
            Throw New NotImplementedException()
        End Sub
        Public Sub GetCutSize(ByRef CutSizeX As Double, ByRef CutSizeY As Double)
            Throw New NotImplementedException()
        End Sub
    End Class

    Partial Public Class BendTable
        Public ReadOnly Property BendCount As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
