''' <summary>
''' The settings one table is drawn with: a copy of the preferences it was made from, so that
''' fitting or editing them leaves the original unchanged.
''' </summary>
Friend Class TolTableProperties

    ''' <summary>Where PasTab_Zeichnen puts the table.</summary>
    Public Enum TablePositionOption
        ''' <summary>An existing table keeps its place (its SelectPos corner stays); a new one goes to the SelectPos corner.</summary>
        FindExistingTablePosition
        ''' <summary>At the SelectPos corner with that corner's distances, also when a table exists.</summary>
        SelectedCornerPosition
    End Enum

    Private ReadOnly _TablePreferences As TolTablePreferences

    Friend Sub New(ByVal Preferences As TolTablePreferences)
        _TablePreferences = Preferences.ShallowCopy()
    End Sub

    Friend ReadOnly Property TablePreferences As TolTablePreferences
        Get
            Return _TablePreferences
        End Get
    End Property

End Class
