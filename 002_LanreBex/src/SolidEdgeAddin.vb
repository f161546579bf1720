''' <summary>
''' The host application as the tool sees it: its main version and maintenance pack, read from the
''' version text "110.0.5.0" (110 and 5). Without an application reading them fails.
''' </summary>
Friend Class SolidEdgeAddin
    Private ReadOnly _Application As SolidEdgeFramework_VALRETIA.Application

    Friend Sub New(ByVal Application As SolidEdgeFramework_VALRETIA.Application)
        _Application = Application
    End Sub

    Friend ReadOnly Property SolidEdgeMainVersion As Integer
        Get
            Return CInt(_Application.Version.Split("."c)(0))
        End Get
    End Property

    Friend ReadOnly Property SolidEdgeMaintenancePack As Integer
        Get
            Return CInt(_Application.Version.Split("."c)(2))
        End Get
    End Property
End Class

''' <summary>
''' The tool loaded as an add-in of the host: the add-in object gives no application.
''' </summary>
Friend Class MyAddin
    Inherits SolidEdgeAddin

    Friend Sub New(ByVal AddIn As SolidEdgeFramework_VALRETIA.AddIn)
        MyBase.New(Nothing)
    End Sub
End Class
