Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

''' <summary>
''' Optionen des Tools: die globalen Einstellungen (AdvProp.ini im GlobalPath), gelesen durch
''' ToolGlobalPropertiesINI und übertragen in die drei Konfigurationsobjekte, und die
''' Benutzereinstellungen (Dialogposition) in einer Datei des Anwenders.
''' </summary>
Friend Class MyProgramOptions
    ''' <summary>
    ''' The global file name is the tool's short name plus ".ini"; the constructor joins it to the
    ''' GlobalPath it is given.
    ''' </summary>
    Public Const GLOBAL_FILE_NAME As String = MY_SHORT_NAME & ".ini"

    ''' <summary>
    ''' Properties of the config objects whose INI name is neither their own name nor their
    ''' DisplayName.
    ''' </summary>
    Private Shared ReadOnly IniNames As New Dictionary(Of String, String) From {
        {"DraftMainScalePropertyNumName", "DraftMainScaleFactorPropertyName"}}

    Public ReadOnly Property GlobalFilename As String
    ''' <summary>
    ''' Becomes True only after every value and list of the global file has been copied.
    ''' </summary>
    Public ReadOnly Property HasGlobalPrefs As Boolean
    ''' <summary>
    ''' Stays empty unless the global file is missing, in which case it holds that file's full path.
    ''' </summary>
    Public ReadOnly Property GlobalPrefsError As String = ""
    Public ReadOnly Property PrivateFilename As String
    ''' <summary>
    ''' The three config objects exist from construction and are filled in place; without a global
    ''' file they keep whatever their own constructors set.
    ''' </summary>
    Public ReadOnly Property GlobalConfigMain As New ToolGlobalPropertiesMain
    Public ReadOnly Property GlobalConfigModel As New ToolGlobalPropertiesModel
    Public ReadOnly Property GlobalConfigExtended As New ToolGlobalPropertiesExtended
    Public ReadOnly Property PrivateConfig As New MyPrivateConfig

    Public Sub New(ByVal GlobalPath As String)
        GlobalFilename = Path.Combine(GlobalPath, GLOBAL_FILE_NAME)
        PrivateFilename = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                       PRIVATE_CONFIG_FILE_SUB_PATH, MY_SHORT_NAME & "_User.ini")
        ' The user settings are read before the global file is checked, so the dialog position is
        ' available even when the constructor exits early.
        ReadPrivateConfig()

        If Not File.Exists(GlobalFilename) Then
            GlobalPrefsError = GlobalFilename
            Exit Sub
        End If

        ' ToolGlobalPropertiesINI reads the global file once, and each config object then takes
        ' its values from it by reflection.
        Dim Ini As New ToolGlobalPropertiesINI(GlobalFilename)
        CopyIniValues(Ini, GlobalConfigMain)
        CopyIniValues(Ini, GlobalConfigModel)
        CopyIniValues(Ini, GlobalConfigExtended)
        ' A second reader opens the same file only so ReadIniLists can test whether the first
        ' numbered key of each list exists.
        ReadIniLists(Ini, New AMS.Profile.Ini(GlobalFilename))
        HasGlobalPrefs = True
    End Sub

    ''' <summary>
    ''' Überträgt jeden Wert der INI, dessen Name der Eigenschaftsname oder ihr DisplayName ist.
    ''' </summary>
    Private Shared Sub CopyIniValues(Ini As ToolGlobalPropertiesINI, Config As Object)
        For Each Prop As PropertyInfo In Config.GetType().GetProperties()
            ' Read-only properties are skipped because SetValue cannot assign them.
            If Not Prop.CanWrite Then Continue For
            Dim IniName As String = Prop.Name
            Dim Display As DisplayNameAttribute = Prop.GetCustomAttribute(Of DisplayNameAttribute)()
            If Display IsNot Nothing Then IniName = Display.DisplayName
            ' An entry in IniNames overrides both the property name and the DisplayName; for
            ' example, DraftMainScalePropertyNumName reads the INI property
            ' DraftMainScaleFactorPropertyName.
            If IniNames.ContainsKey(Prop.Name) Then IniName = IniNames(Prop.Name)

            Dim IniProp As PropertyInfo = GetType(ToolGlobalPropertiesINI).GetProperty(IniName)
            ' A config property with no matching INI property, or whose INI value is Nothing,
            ' keeps its current value.
            If IniProp Is Nothing Then Continue For
            Dim Value As Object = IniProp.GetValue(Ini)
            If Value Is Nothing Then Continue For
            ' Enum properties are converted with Enum.ToObject; any other value is assigned only
            ' when its type fits the property and is silently skipped otherwise.
            If Prop.PropertyType.IsEnum Then
                Prop.SetValue(Config, [Enum].ToObject(Prop.PropertyType, Value))
            ElseIf Prop.PropertyType.IsInstanceOfType(Value) Then
                Prop.SetValue(Config, Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Die nummerierten Listen der INI; eine Liste, deren erste Zeile in der Datei fehlt, bleibt leer.
    ''' </summary>
    Private Sub ReadIniLists(Ini As ToolGlobalPropertiesINI, Profile As AMS.Profile.Profile)
        ' CChar keeps only the first character of the separator setting.
        Dim Separator As Char = CChar(Ini.SeparatorCharacter)

        With GlobalConfigExtended
            For Each Entry As String In Ini.UserVarOptions
                ' Blank or whitespace-only entries produce no VarSplitElement.
                If Entry.Trim <> "" Then .UserVariableSplit.Add(New VarSplitElement(Entry, Separator))
            Next

            ' The loop runs over the count of PropertyName and uses the same index for the alias,
            ' mandatory, default, filename and option lists, so those lists must be at least as
            ' long.
            If Profile.HasEntry("PropDialog", "PropertyName1") Then
                For i As Integer = 0 To Ini.PropertyName.Count - 1
                    .DialogFields.Add(New DialogField(Ini.PropertyName(i), Ini.PropertyAlias(i), CBool(Ini.PropertyMandatory(i)),
                                                      Ini.PropertyDefault(i), Ini.PropertyFilenameConnect(i), Ini.propertyOption(i)))
                Next
            End If

            If Profile.HasEntry("Mappings", "KeyProperty1") Then
                ' The Mapping and NoDialogWhenKeyMatch lists are indexed by the position in
                ' KeyProperty, so they need at least as many entries.
                For i As Integer = 0 To Ini.KeyProperty.Count - 1
                    .PropertyMappings.Add(New MappingDefinition(Ini.KeyProperty(i), Ini.Mapping(i), Ini.NoDialogWhenKeyMatch(i)))
                Next
            End If

            If Profile.HasEntry("UserTable", "User1") Then
                For Each User As String In Ini.User
                    ' Each user line is split with the same separator as the user variables.
                    .User.Add(New UserTranslation(User, Separator))
                Next
            End If
        End With
    End Sub

    Private Sub ReadPrivateConfig()
        Dim Profile As New AMS.Profile.Ini(PrivateFilename)
        ' Without a user file or entry the default 0 is returned, so the saved position reads as
        ' 0, 0.
        PrivateConfig.Form1Left = CInt(Profile.GetValue("PropDialog", "Form1Left", 0))
        PrivateConfig.Form1Top = CInt(Profile.GetValue("PropDialog", "Form1Top", 0))
    End Sub

    ''' <summary>
    ''' Schreibt die Benutzereinstellungen in die Datei des Anwenders.
    ''' </summary>
    Public Sub SaveMyUserChanges()
        ' The folder under ApplicationData is created first so the INI writer has a place for the
        ' file.
        Directory.CreateDirectory(Path.GetDirectoryName(PrivateFilename))
        Dim Profile As New AMS.Profile.Ini(PrivateFilename)
        Profile.SetValue("PropDialog", "Form1Left", PrivateConfig.Form1Left)
        Profile.SetValue("PropDialog", "Form1Top", PrivateConfig.Form1Top)
    End Sub

End Class

''' <summary>
''' Einstellungen des Anwenders.
''' </summary>
Friend Class MyPrivateConfig
    ''' <summary>
    ''' ReadPrivateConfig fills these fields and SaveMyUserChanges writes them back under
    ''' PropDialog.
    ''' </summary>
    Public Form1Left As Integer
    Public Form1Top As Integer
End Class
