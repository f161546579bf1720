''' <summary>
''' The dialog of command 1.
''' </summary>
Friend Class frmMain
    Inherits Form

End Class
