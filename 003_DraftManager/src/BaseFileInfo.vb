''' <summary>
''' A file of a model or of a drawing: its names, its dataset name, status and checkout.
''' </summary>
Friend Class BaseFileInfo

    Public Sub New(FullFileName As String)
        Me.FullFileName = FullFileName
    End Sub

    Public ReadOnly Property FullFileName As String

    ''' <summary>The file name without the folder.</summary>
    Public ReadOnly Property FileName As String
        Get
            Return IO.Path.GetFileName(FullFileName)
        End Get
    End Property

    ''' <summary>The file name without the folder and the extension.</summary>
    Public ReadOnly Property Name As String
        Get
            Return IO.Path.GetFileNameWithoutExtension(FullFileName)
        End Get
    End Property

    Public Property DatasetName As String = ""
    Public Property Status As String = ""
    ''' <summary>Checked out by the current user.</summary>
    Public Property IsCheckedOut As Boolean
    ''' <summary>Checked out by another user, CheckedOutByUser.</summary>
    Public Property IsCheckedOutOther As Boolean
    Public Property CheckedOutByUser As String = ""

End Class
