Imports System.IO

''' <summary>
''' The tool's options: the global table preferences (ClsTab.xml in the GlobalPath, as the
''' XmlSerializer writes TolTablePreferences) and the user's own settings (the position of the
''' dialog) in a file of the user.
''' </summary>
Friend Class MyProgramOptions
    Public Const GLOBAL_FILE_NAME As String = "ClsTab.xml"

    Public ReadOnly Property GlobalPath As String
    Public ReadOnly Property GlobalConfigFilename As String
    Public ReadOnly Property PrivatePrefsFilename As String
    Public ReadOnly Property HasGlobalPrefs As Boolean
    ''' <summary>Why the global preferences could not be read, for MessageText.ErrorPreferenceFile.</summary>
    Public ReadOnly Property GlobalPrefsError As String = ""
    Public ReadOnly Property GlobalConfig As TolTablePreferences

    ''' <summary>Position of frmMain on the screen; 0, 0 means none saved.</summary>
    Friend FormLeft As Integer
    Friend FormTop As Integer

    Public Sub New(ByVal GlobalPath As String)
        Me.GlobalPath = GlobalPath
        GlobalConfigFilename = Path.Combine(GlobalPath, GLOBAL_FILE_NAME)
        PrivatePrefsFilename = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                            ToolBase.PRIVATE_CONFIG_FILE_SUB_PATH, "ClsTab_User.ini")
        Dim Profile As New AMS.Profile.Ini(PrivatePrefsFilename)
        FormLeft = CInt(Profile.GetValue("frmMain", "Left", 0))
        FormTop = CInt(Profile.GetValue("frmMain", "Top", 0))

        Try
            GlobalConfig = TolTablePreferences.FromXmlString(File.ReadAllText(GlobalConfigFilename))
            HasGlobalPrefs = True
        Catch ex As Exception
            GlobalPrefsError = GlobalConfigFilename & ": " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Schreibt die Benutzereinstellungen in die Datei des Anwenders.
    ''' </summary>
    Public Sub SaveMyUserChanges()
        Directory.CreateDirectory(Path.GetDirectoryName(PrivatePrefsFilename))
        Dim Profile As New AMS.Profile.Ini(PrivatePrefsFilename)
        Profile.SetValue("frmMain", "Left", FormLeft)
        Profile.SetValue("frmMain", "Top", FormTop)
    End Sub

End Class
