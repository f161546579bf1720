' Holds the extended tool preferences as a class whose properties carry ComponentModel attributes
' (Category, Description, DisplayName, DefaultProperty), so a property grid can group and explain
' each setting. The list-valued settings are built from three small element classes: variable
' splits, dialog fields, property mappings and user translations. Each element class has a
' parameterless constructor, a convenience constructor and a ToString override that gives a
' readable one-line summary of an entry. GetUserByName reads the User list and falls back to
' StandardUsername when no entry matches.
Imports System.ComponentModel
<Category("PBUToolGlobalPreferences")> <DefaultProperty("DataSourceForGeneralData")> <DisplayName("Preferences Extended")> Public Class ToolGlobalPropertiesExtended
    ''' <summary>
    ''' Every list property is set to a new empty list when declared, so a freshly created instance
    ''' never holds Nothing in these lists and can be iterated straight away.
    ''' </summary>
    <Category("UserVarOptions"), Description("Split user named variables or Dimensions to value and unit Properties, Variable also can be published." & ControlChars.CrLf & " Create entries in the List for each desired value. Define at least VariableName (source) and PropValName or VariablePublishName entries (target)." & ControlChars.CrLf & " Be careful with duplicated target names, the processing follows the sequence of this list." & ControlChars.CrLf & " Element of list define: VariableName, VariablePublishName (optional), PropValName (optional) and PropUOMName (optional)" & ControlChars.CrLf & " PropValName can define a rounding value ('Diameter:2' will round the diameter value to 2 decimals)")> Public Property UserVariableSplit As List(Of VarSplitElement) = New List(Of VarSplitElement)
    <Category("PropDialogOptions"), Description("special extensions for customers (optional)")> Public Property Customer As String = ""
    <Category("PropDialogOptions"), Description("If a material field is defined (See DialogFields / Field Options), then show the list of favorite materials first.")> Public Property ShowFavoriteMaterials As Boolean = False
    <Category("PropDialogOptions"), Description("Width of title column in dialog in pixel.")> Public Property TitleWidth As Integer = 1400
    <Description("Width of input column in dialog in pixel."), Category("PropDialogOptions")> Public Property FieldWidth As Integer = 3600
    ''' <summary>
    ''' Colors are kept as text in the '&amp;H' plus eight hex digits form shown in the description,
    ''' not as a numeric or Color type, so any caller must convert the string itself.
    ''' </summary>
    <Category("PropDialogOptions"), Description("Background color of standard input field, (Hex RGB value, &H00FFFF80).")> Public Property FieldColorStd As String = "&H00FFFF80"
    <Description("Background color of mandatory input field, (Hex RGB value, &H00FFFFFF)."), Category("PropDialogOptions")> Public Property FieldColorMandatory As String = "&H00FFFFFF"
    <Category("PropDialogOptions"), Description("Tabelle der Eingabefelder des Dialogs" & ControlChars.CrLf & "Die Felder werden in dieser Reihenfolge in dem Dialog angezeigt" & ControlChars.CrLf & "- PropertyName    : Name der Eigenschaft die gelesen und geschrieben wird ('Gruppe'|'Eigenschaftname')" & ControlChars.CrLf & "- PropertyTitle   : Titel der Eigenschaft auf dem Formular" & ControlChars.CrLf & "- Mandatory       : es muss ein Wert eingegeben werden, wenn =True" & ControlChars.CrLf & "- DefaultValue    : Standardwert, wird benutzt wenn der Eigenschaftswert leer ist (optional)" & ControlChars.CrLf & "- FilenameConnect : Wenn = True, dann wird eine Schaltfläche neben dem Eingabefeld angezeigt, die den Name der Datei in das Eingabefeld übernimmt" & ControlChars.CrLf & "- FieldOptions    : Optionen für das Eingabefeld, mögliche Werte (durch ';' getrennt:" & ControlChars.CrLf & "     (leer)   : Standard Eingabefeld" & ControlChars.CrLf & "     NOASM    : Feld wird bei Baugruppen deaktiviert" & ControlChars.CrLf & "     NODFT    : Feld wird bei Zeichnungen deaktiviert" & ControlChars.CrLf & "     MATERIAL : Feld ist mit der Materialtabelle verknüpft, erzeugt eine Liste mit den Materialien aus der Solid Edge Materialtabelle" & ControlChars.CrLf & " " & ControlChars.Tab & ControlChars.Tab & ControlChars.Tab & "     Ist automatisch für Draft und Assembly Dateien deaktiviert")> Public Property DialogFields As List(Of DialogField) = New List(Of DialogField)
    <Description("Bedingte Kombination von Datei Eigenschaftswerten" & ControlChars.CrLf & "Wenn die Bedingung KeyProperty zu trifft, dann wird die definierte Ersetzung ausgeführt. Die Bedingung kann auch leer sein, dann wird immer in die Zieleigenschaft geschrieben" & ControlChars.CrLf & "Bedingung: Eigenschaftsgruppe | Eigenschaft | (optional) Wert" & ControlChars.CrLf & "Wenn NoDialogWhenKeyMatch=True, dann wird kein Eigenschaftendialog angezeigt, wenn die Bedingung zutrifft." & ControlChars.CrLf & "Die Zieleigenschaftwert wird durch den zusammengesetzten Wert ersetzt" & ControlChars.CrLf & "Beispiel:" & ControlChars.CrLf & "  Mapping='Custom|PLMDokumentnummer:<SummaryInformation|Stichwörter>   <DocumentSummaryInformation|Kategorie>'" & ControlChars.CrLf & "  Werte:    Stichwörter='Hallo', Kategorie='Welt'" & ControlChars.CrLf & "  Ergebnis: PLMDokumentnummer='Hallo    Welt'"), Category("MappingOptions")> Public Property PropertyMappings As List(Of MappingDefinition) = New List(Of MappingDefinition)
    <Description("Dieser Name wird gesetzt, wenn der Windows Name nicht in der Tabelle gefunden wird."), Category("User Translations")> Public Property StandardUsername As String = "N.N."
    <Description("Benutzernamen Tabelle, wird nur mit dem Eigenschaftsdialog benutzt." & ControlChars.CrLf & "Der Windows Anmeldename wird durch den TranslatedUserName der Tabelle ersetzt." & ControlChars.CrLf & "Beim Windows Namen wird nicht auf Groß/Kleinschreibung geachtet!" & ControlChars.CrLf & "Der Name wird in die Eigenschaft 'Autor' geschrieben." & ControlChars.CrLf & "Das passiert nur beim ersten Speichern der Datei oder wenn der Wert in 'Autor' leer ist."), Category("User Translations")> Public Property User As List(Of UserTranslation) = New List(Of UserTranslation)
    ''' <summary>
    ''' Scans User in list order and returns the first entry whose WindowsUserName equals sUsername
    ''' after both are lowercased, so a login of "ABC" matches an entry "abc". If two entries share
    ''' a login, only the first one counts. If sUsername is Nothing and the list has any entries,
    ''' the ToLower call throws NullReferenceException, and so does an entry whose WindowsUserName
    ''' is Nothing.
    ''' </summary>
    Function GetUserByName(ByVal sUsername As String) As String
        For Each Translation As UserTranslation In User
            If Translation.WindowsUserName.ToLower = sUsername.ToLower Then Return Translation.TranslatedUserName
        Next
        ' Reached when the list is empty or nothing matches, so with the default settings the
        ' result is "N.N.".
        Return StandardUsername
    End Function
End Class
''' <summary>
''' One conditional rule: KeyProperty is the condition and Mapping is the composed value for the
''' target property.
''' </summary>
Public Class MappingDefinition
    <Description("Condition Property/ProperyValue")> Public Property KeyProperty As String
    <Description("Mapping, combine the source string to get the result for the target property")> Public Property Mapping As String
    <Description("if true, do not show a message if the Key property is not found ")> Public Property NoDialogWhenKeyMatch As Boolean = False
    ''' <summary>
    ''' Leaves KeyProperty and Mapping as Nothing and NoDialogWhenKeyMatch as False.
    ''' </summary>
    Public Sub New()
        'needed
    End Sub
    Public Sub New(ByVal Key As String, ByVal MappingText As String, ByVal NoDialog As Boolean)
        KeyProperty = Key
        Mapping = MappingText
        NoDialogWhenKeyMatch = NoDialog
    End Sub
    ''' <summary>
    ''' Gives output such as "IF &lt;Custom|A&gt; THEN &lt;B&gt; ( Dialog=False )", where a Boolean
    ''' is formatted as True or False.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("IF <{0}> THEN <{1}> ( Dialog={2} )", KeyProperty, Mapping, NoDialogWhenKeyMatch)
    End Function
End Class
''' <summary>
''' One input row of the properties dialog. Rows are displayed in the same order as they appear in
''' DialogFields.
''' </summary>
Public Class DialogField
    Public Property PropertyName As String
    Public Property PropertyTitle As String
    Public Property Mandatory As Boolean
    Public Property DefaultValue As String
    Public Property FilenameConnect As Boolean
    Public Property FieldOptions As String

    Public Sub New()
        'needed
    End Sub
    Public Sub New(ByVal Name As String, ByVal Title As String, ByVal Mandatory As Boolean, ByVal DefaultValue As String, ByVal FileConnect As Boolean, ByVal Options As String)
        PropertyName = Name
        PropertyTitle = Title
        ' Me is required here because the parameters Mandatory and DefaultValue share their names
        ' with the properties. Without it, each line would assign the parameter to itself and
        ' leave the property unset.
        Me.Mandatory = Mandatory
        Me.DefaultValue = DefaultValue
        FilenameConnect = FileConnect
        FieldOptions = Options
    End Sub
    ''' <summary>
    ''' Shows the title first and then the property name, for example "&lt;Title&gt; from
    ''' &lt;Group|Name&gt;".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("<{0}> from <{1}>", PropertyTitle, PropertyName)
    End Function
End Class
''' <summary>
''' Maps a login name to the display name that GetUserByName returns.
''' </summary>
Public Class UserTranslation
    <Description("Anmeldename des Anwenders")> Public Property WindowsUserName As String
    <Description("Übersetzter Name des Anwenders")> Public Property TranslatedUserName As String

    Public Sub New()
        'needed
    End Sub
    ''' <summary>
    ''' Splits a combined entry on Seperator. For example, "login;Shown Name" with ';' gives
    ''' WindowsUserName "login" and TranslatedUserName "Shown Name". Any parts after the second are
    ''' ignored. Split always returns at least one element for a non-null string, so the Length
    ''' check passes even for "", which yields an empty login. A Nothing CombinedString throws
    ''' before that check is reached.
    ''' </summary>
    Public Sub New(ByVal CombinedString As String, ByVal Seperator As Char)
        Dim aTrans() As String = CombinedString.Split(Seperator)
        If aTrans.Length > 0 Then
            ' The login is stored in lowercase. GetUserByName also lowercases both sides when
            ' comparing, so the result is the same either way.
            WindowsUserName = aTrans(0).ToLower
            If aTrans.Length < 2 Then
                ' An entry with no separator still gets a placeholder display name instead of
                ' Nothing.
                TranslatedUserName = "missing user name"
            Else
                TranslatedUserName = aTrans(1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Output looks like "Trans. user:&lt;login&gt; to:&lt;Shown Name&gt;".
    ''' </summary>
    Public Overrides Function ToString() As String
    Return String.Format("Trans. user:<{0}> to:<{1}>", WindowsUserName, TranslatedUserName)
    End Function
End Class
