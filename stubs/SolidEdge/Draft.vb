' Stand-in for the CAD host's draft type library: drawings read from their XML file (sections,
' sheets, drawing views, model links). Not the host.
Imports System.Xml.Linq
Imports System.Globalization
Imports SolidEdgeFramework_VALRETIA

Namespace SolidEdgeDraft_VALRETIA

    Public Enum SheetSectionTypeConstants
        igWorkingSection = 0
        igBackgroundSection = 1
    End Enum

    Partial Public Class DraftDocument
        Inherits SolidEdgeDocument
        Friend Sub New(app As Application, root As XElement, fullName As String)
            MyBase.New(app, root, fullName)
        End Sub

        Public ReadOnly Property ActiveSectionType As SheetSectionTypeConstants
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ActiveSheet As Sheet
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ModelLinks As ModelLinks
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class Sheet
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property SheetSetup As SheetSetup
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Section As Section
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property DrawingViews As DrawingViews
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class SheetSetup
        Public ReadOnly Property SheetSizeOption As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class Section
        Public ReadOnly Property Sheets As Sheets
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class Sheets
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class DrawingViews
        Implements IEnumerable
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class DrawingView
        Public ReadOnly Property ScaleFactor As Double
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property DrawingViewType As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property DisplayScale As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class ModelLinks
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Item(Index As Integer) As ModelLink
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class ModelLink
        Public ReadOnly Property ModelDocument As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
