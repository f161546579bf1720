''' <summary>
''' Applies configured property-mapping rules to a Solid Edge document. Each rule can test a key
''' property; when it matches, the rule fills a template of &lt;Collection|Property&gt; tags with
''' property values and writes the result into a destination property. GetConfiguration must run
''' first: it parses the rule strings into the cMapping array, sizes the parallel found-flag array
''' and logs the configuration. SetMappedProperties then clears the shared cPropertiesIntern cache,
''' evaluates every rule in order through CalculateMapping and sGetMappedString, and writes back
''' only the cached properties whose value changed. All reads go through the cache, so a value set
''' by an earlier rule is what later rules see, and UserDialogWished reports on the flags left by
''' the last evaluation.
''' </summary>
Module SE_PropMapping

    ' property mapping script:
    ' SolidEdge Prop -> System prop -- Mapping -> Logo Prop
    ' Specific Properties -> All
    ' <Custom|AX_LANGUAGE2>:<Custom|ArticleNumber><Custom|AX_LANGUAGE1>
    '
    '---------------------------------------------------------------------------
    ' Module Variables
    Private GConfig As MyProgramOptions

    Private sCurrentUser As String


    '========================================================================
    '   Compute all property mappings
    '========================================================================

    'Declaration of variables


    Public PropertiesIntern As cPropertiesIntern

    ''' <summary>
    ''' One parsed rule per configured PropertyMappings entry, at the same index as in the
    ''' configuration; rejected rules keep their slot with an empty or unset destination.
    ''' </summary>
    Private aMappings() As cMapping

    ''' <summary>
    ''' Parallel to aMappings: entry j is True when rule j's key matched in the most recent
    ''' CalculatePropertyMappings run. It stays unallocated when there are no rules, which is why
    ''' UserDialogWished checks aMappings.Length before reading it.
    ''' </summary>
    Private aMapKeyFound() As Boolean


    ''' <summary>
    ''' Must be called before the other public members, since it creates PropertiesIntern and fills
    ''' aMappings; calling it again replaces both and discards the cache and all found flags.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        Dim j, Length As Integer
        Dim ok As Boolean
        Dim TempConfig As ToolGlobalPropertiesExtended
        Dim KeyParts() As String, MappingParts() As String
        Dim TempUser As UserTranslation


        GConfig = MyConfig
        PropertiesIntern = New cPropertiesIntern


        TempConfig = GConfig.GlobalConfigExtended


        '-------------- read mapping from config --------------------------

        Length = TempConfig.PropertyMappings.Count

        ' Without rules the list is empty, not missing.
        ReDim aMappings(Length - 1)

        For j = 0 To Length - 1
            ok = True

            ' The key is "Collection|Property|Value"; for example "Custom|Status|Released" gives
            ' collection Custom, property Status and required value Released.
            KeyParts = TempConfig.PropertyMappings(j).KeyProperty.Split("|"c)

            ' Split always yields at least one element, so a key without "|" is a bare custom
            ' property name such as "ArticleNumber", and an empty key makes the rule
            ' unconditional.
            If KeyParts.Length <= 1 Then

                If KeyParts(0) = "" Then
                    aMappings(j) = New cMapping
                    aMappings(j).sKeyColl = ""
                    aMappings(j).sKeyProp = ""

                Else
                    aMappings(j) = New cMapping
                    aMappings(j).sKeyColl = "Custom"
                    aMappings(j).sKeyProp = KeyParts(0)

                End If

            ElseIf KeyParts.Length >= 2 Then

                ' Only keys with an explicit collection reach this branch, so NoDialogWhenKeyFound
                ' stays False for empty or single-name keys.
                aMappings(j) = New cMapping
                aMappings(j).sKeyColl = KeyParts(0)
                aMappings(j).sKeyProp = KeyParts(1)

                If aMappings(j).sKeyColl = "" Or aMappings(j).sKeyProp = "" Then
                    ok = False
                End If

                aMappings(j).NoDialogWhenKeyFound = TempConfig.PropertyMappings(j).NoDialogWhenKeyMatch

            End If

            ' Without a third part sKeyValue stays Nothing, which CalculateMapping treats as "any
            ' existing key value matches".
            If KeyParts.Length >= 3 Then
                aMappings(j).sKeyValue = KeyParts(2)

            End If


            ' A rule rejected here still keeps its slot in aMappings. Only the mapping and
            ' dialog-index setup are skipped, and CalculateMapping skips a rule without destination.
            If ok Then
                With aMappings(j)

                    ' The rule text is "Destination:Template"; only the text before the first
                    ' colon and between the first and second colon is used, e.g.
                    ' "Custom|Title:<Custom|A>-<Custom|B>" gives destination Custom|Title and
                    ' template "<Custom|A>-<Custom|B>".
                    MappingParts = GConfig.GlobalConfigExtended.PropertyMappings(j).Mapping.Split(":"c)

                    If MappingParts.Length > 1 Then

                        Dim DestProp() As String

                        DestProp = MappingParts(0).Split("|"c)
                        If DestProp.Length > 1 Then
                            .sDestColl = DestProp(0)
                            .sDestProp = DestProp(1)

                        Else
                            ' An empty destination name leaves sDestProp unset, which
                            ' CalculateMapping later treats the same as having no destination.
                            If DestProp(0) = "" Then
                                ' nop destination property-> no mapping
                                ok = False
                            Else
                                ' no collection explicit defined -> acces to custom property
                                .sDestProp = DestProp(0)
                                .sDestColl = "Custom"
                            End If
                        End If
                        .sMapping = MappingParts(1)
                    Else
                        ' mapping including no : -> no destination property -> no mapping
                        ok = False
                        .sDestProp = ""
                        .sDestColl = ""
                        .sMapping = ""
                    End If

                    ' Get index of Property Dialog
                    .nPropFieldIndex = -1
                    If GConfig.GlobalConfigMain.EnableDialog Then
                        .nPropFieldIndex = PropPublisher.SE_AskProperties.SetPropDialogIndex(.sDestColl, .sDestProp, j)
                    End If

                End With
            End If
        Next

        If Length > 0 Then
            If Length > j Then
                ReDim Preserve aMappings(j - 1)
            End If

            ' Sized from the final aMappings so every rule index has a flag; the ReDim also resets
            ' all flags to False.
            ReDim aMapKeyFound(aMappings.Length - 1)
            Length = j

        End If


        'Create Configuration Report for reading mapping definitions
        If GConfig.GlobalConfigMain.EnablePropertyMapping Then

            ' This report is only written when mapping is on, but the rule list above is built
            ' either way.
            Call g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: ON")
            Call g_Logging.WriteLog("CONF", 0, 0, "Mappings: " & Length)
            For j = 0 To Length - 1
                With aMappings(j)
                    Call g_Logging.WriteLog("CONF", 0, 0, "Mapping " & j &
                                        ": IF <" & .sKeyColl & ">|<" & .sKeyProp &
                                        "> == (" & .sKeyValue & ") THEN <" & .sDestColl & ">|<" & .sDestProp & "> := <" & .sMapping &
                                        ">,  Dialog=" & (Not .NoDialogWhenKeyFound).ToString)
                End With
            Next

            Call g_Logging.WriteLog("CONF", 0, 0, "User replaces Standard name <" & TempConfig.StandardUsername & ">")
            Call g_Logging.WriteLog("CONF", 0, 0, "Users: " & TempConfig.User.Count)
            For Each TempUser In TempConfig.User
                Call g_Logging.WriteLog("CONF", 0, 0, "Replace " & TempUser.ToString)
            Next

        Else

            Call g_Logging.WriteLog("CONF", 0, 0, "::Mapping:: OFF")

        End If


        '---------------------------------------------------------
        ' cleanup
        TempConfig = Nothing

    End Sub

    ' ==================================================================================================
    '  SetMappedProperties
    ' -----------------------------------------------------------------------------------------------------
    Public Sub SetMappedProperties(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        ' Calculate all Property Mappings
        If GConfig.GlobalConfigMain.EnablePropertyMapping Then
            g_Logging.IndentLog()
            g_Logging.LoggingModule = "MAP "

            g_Logging.WriteLog(2, "Begin Set mapped properties")

            ' Clearing first makes every run start from the document's current values instead of
            ' values cached from an earlier document.
            Call InitPropertiesIntern()

            Call CalculatePropertyMappings(oDocument)

            ' Must follow the calculation, because only entries the calculation marked Changed are
            ' written.
            Call SavePropertiesToFile(oDocument)

            g_Logging.WriteLog(2, "End Set mapped properties")
            g_Logging.UnindentLog()
        End If

    End Sub

    Public Sub InitPropertiesIntern()
        Call PropertiesIntern.Clear()

    End Sub


    ''' <summary>
    ''' Returns False as soon as a rule whose key matched in the last calculation has
    ''' NoDialogWhenKeyFound set; otherwise True, and True whenever mapping is disabled. Call it
    ''' after CalculatePropertyMappings, since the flags are only set there.
    ''' </summary>
    Public Function UserDialogWished() As Boolean
        Dim j As Integer
        If GConfig.GlobalConfigMain.EnablePropertyMapping Then
            UserDialogWished = True
            If aMappings.Length > 0 Then
                For j = 0 To aMappings.Length - 1
                    If aMapKeyFound(j) And aMappings(j).NoDialogWhenKeyFound Then
                        g_Logging.WriteLog("MAP ", Log_Helper.MSG_DEBUG_INFO, "No Dialog, Key found: " & aMappings(j).sKeyProp)
                        UserDialogWished = False
                        Exit For
                    End If
                Next
            End If
        Else
            UserDialogWished = True
        End If
    End Function
    Public Sub SavePropertiesToFile(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        Dim IProp As cProperty

        ' With the dialog enabled and DoDialog set, all rules are evaluated again against the
        ' cache before writing, so within SetMappedProperties the rules then run twice.
        If GConfig.GlobalConfigMain.EnableDialog And DoDialog Then
            Call CalculatePropertyMappings(oDocument)
        End If

        ' Save Changes character and numeric properties of the document back to the file
        '--------------------------------------------------------------------------------

        g_Logging.WriteLog("MAP ", 4, "Save changed Properties")

        ' Iterates the cache in sorted key order; only entries whose value differs from the one
        ' first read are written, and each value is trimmed, so a mapped "AB " is stored as "AB".
        For Each IProp In PropertiesIntern
            With IProp
                If .Changed Then
                    g_Logging.WriteLog("MAP ", 4, String.Format("Set property {0} in {1} = {2}", .PropName, .PropCollection, .Value))
                    VALRETIA.SolidEdge.Basic.SEProperties.SetDocPropertyByName(oDocument, .PropCollection, .PropName, .Value.Trim)
                End If
            End With
        Next

    End Sub

    ''' <summary>
    ''' Each found flag is cleared just before its rule runs, so the flags describe this run only.
    ''' Rules run in configuration order, and because all reads and writes go through
    ''' PropertiesIntern, a destination set by rule 0 is the value rule 1 sees if it uses that
    ''' property as its key or in a tag.
    ''' </summary>
    Public Sub CalculatePropertyMappings(ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        Dim j As Integer

        ' Calculate all Property Mappings
        If Not GConfig.GlobalConfigMain.EnablePropertyMapping Then Return

        g_Logging.IndentLog()
        g_Logging.WriteLog("MAP ", 2, "Calculate all mappings")

        For j = 0 To aMappings.Length - 1
            aMapKeyFound(j) = False
            CalculateMapping(j, oDocument)
        Next

        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Besides the return value, the destination is loaded into the cache and flagged as a map
    ''' target whenever the template resolves or the key does not match, and its cached value is
    ''' replaced on a match, which is what SavePropertiesToFile later writes.
    ''' </summary>
    Public Function CalculateMapping(ByVal Mapindex As Integer, ByRef oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As String
        Dim sNewValue As String
        Dim sOldValue As String
        Dim IsChanged As Boolean
        Dim IsMapTarget As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "MAP "

        ' Returns Nothing when the index is out of range, the rule was rejected in GetConfiguration
        ' and has no destination, the key is missing or does not match, or the template cannot be
        ' resolved.
        CalculateMapping = Nothing

        Dim oKey As String

        ' A rule without a destination has sDestProp Nothing, which the VB string <> treats as
        ' equal to "", so such rules are skipped here together with empty destinations.
        If Mapindex >= 0 And Mapindex < (aMappings.Length) AndAlso aMappings(Mapindex).sDestProp <> "" Then

            With aMappings(Mapindex)

                ' --- Calculate Mapping conditions ----------------------------
                If .sKeyColl = "" And .sKeyProp = "" Then
                    ' An empty string rather than Nothing, so an unconditional rule reaches the
                    ' match test and, having no sKeyValue, always matches.
                    oKey = ""
                Else

                    ' Use Map internal copy of Properties
                    oKey = PropertiesIntern.GetProperty(oDocument, .sKeyColl, .sKeyProp, IsChanged, IsMapTarget)
                End If

                '--- Test for Keyproperty valid -----------------------------

                If oKey Is Nothing Then
                    ' No key property -> eval set/load default value
                    sOldValue = PropertiesIntern.GetTargetProperty(oDocument, .sDestColl, .sDestProp)
                    ' Reading through GetTargetProperty caches the destination and flags it as a
                    ' target; writing the same value back leaves Changed False, because
                    ' cProperty.Value only flags a difference.
                    Call PropertiesIntern.SetPropertyValue(.sDestColl, .sDestProp, sOldValue)

                    Call g_Logging.WriteLog("MAP ", 3, "Key Property not found: " & .sKeyProp & " in " & .sKeyColl)
                Else

                    '--- Test for Keyvalue valid -----------
                    If Not (.sKeyValue Is Nothing) Then

                        ' The whole value is compared: with sKeyValue "Released", a key value of
                        ' "Released " does not match.
                        If (.sKeyValue = oKey) Then
                            ' Found Conditon -> output as Value
                            aMapKeyFound(Mapindex) = True

                        End If
                    Else
                        ' Found Conditon -> output as Value
                        aMapKeyFound(Mapindex) = True

                    End If

                    If aMapKeyFound(Mapindex) Then
                        ' --- Calculate MAP Expression
                        Call g_Logging.WriteLog("MAP ", 1, "Key found: " & .sKeyProp & " in " & .sKeyColl & (IIf(Not (.sKeyValue Is Nothing), "(" & .sKeyValue & ")", "")).ToString)

                        ' Tags are resolved from the cache, so a tag naming this rule's own
                        ' destination sees its current cached value.
                        sNewValue = sGetMappedString(.sMapping, oDocument)

                        If sNewValue Is Nothing Then
                            Call g_Logging.WriteLog("MAP ", 1, "Error when combining new string")
                        Else
                            Call g_Logging.WriteLog("MAP ", 3, "New combined string: <" & sNewValue & ">")
                        End If

                        If Not sNewValue Is Nothing Then
                            ' New Value for Target prop
                            CalculateMapping = sNewValue
                            ' The destination must be in the cache before SetPropertyValue, which
                            ' ignores unknown keys; reading it first also records the document
                            ' value, so Changed becomes True only if sNewValue differs from it.
                            Call PropertiesIntern.GetTargetProperty(oDocument, .sDestColl, .sDestProp)
                            Call PropertiesIntern.SetPropertyValue(.sDestColl, .sDestProp, sNewValue)

                        End If

                    Else
                        ' If no change value -> eval set/load default value
                        sOldValue = PropertiesIntern.GetTargetProperty(oDocument, .sDestColl, .sDestProp)
                        ' A present key with a non-matching value leaves the destination as read,
                        ' just like a missing key.
                        Call PropertiesIntern.SetPropertyValue(.sDestColl, .sDestProp, sOldValue)

                        Call g_Logging.WriteLog("MAP ", 2, "Key not found: " & .sKeyProp & " in " & .sKeyColl & (IIf(Not (.sKeyValue Is Nothing), "(" & .sKeyValue & ")", "")).ToString)
                    End If
                End If
            End With
        End If
        g_Logging.UnindentLog()
    End Function

    ' Replace all <Collection|Property> tags of the mapping with the property values
    Private Function sGetMappedString(ByVal sMapping As String, ByVal oDocument As Object) As String
        Dim i, nPos, nCount As Integer
        ' A tag takes at least two characters, so the template's length bounds the tag count.
        Dim sTagNames(Len(sMapping)) As String
        Dim sColls(Len(sMapping)) As String, sProps(Len(sMapping)) As String
        ' Per tag: 0 uses the whole value, 1 the text before the first '-', 2 the text after it.
        Dim nSplitMode(Len(sMapping)) As Integer

        If sMapping <> "" Then
            nPos = 0
            nCount = 0
            Dim sTag As String = StringFunctions.sGetNamedSubString(nPos, sMapping, "<", ">")
            Dim sValue As String

            ' The loop runs only while nPos stays positive, so it ends once sGetNamedSubString
            ' leaves nPos at zero or less.
            Do While nPos > 0
                ' Empty tags such as "<>" are skipped without taking a slot.
                If sTag <> "" Then
                    sTagNames(nCount) = sTag
                    Dim sParts() As String
                    sParts = sTag.Split("|"c)
                    nSplitMode(nCount) = 0
                    If sParts.Length >= 2 Then
                        sColls(nCount) = sParts(0)
                        sProps(nCount) = sParts(1)
                        ' Example: tag "<(STDP1)Custom|Code>" reads Custom|Code; a value "AB-12"
                        ' gives "AB" in mode 1 and "12" in mode 2.
                        If sColls(nCount).StartsWith("(STDP1)") Then
                            nSplitMode(nCount) = 1
                            sColls(nCount) = sParts(0).Substring("(STDP1)".Length)
                        ElseIf sColls(nCount).StartsWith("(STDP2)") Then
                            nSplitMode(nCount) = 2
                            sColls(nCount) = sParts(0).Substring("(STDP2)".Length)
                        End If
                        nCount += 1
                    ElseIf sParts.Length >= 1 Then
                        ' A tag without "|" names a custom property, e.g. "<ArticleNumber>" reads
                        ' Custom|ArticleNumber.
                        sColls(nCount) = "Custom"
                        sProps(nCount) = sParts(0)
                        nCount += 1
                    Else
                        nCount = 0
                        sGetMappedString = "ERROR"
                        Exit Do
                    End If
                End If
                sTag = StringFunctions.sGetNamedSubString(nPos, sMapping, "<", ">")
            Loop

            ' The template itself becomes the result and is filled in tag by tag.
            sTag = sMapping
            For i = 0 To nCount - 1
                ' The two-argument GetProperty reads from the cache, or from the document on first
                ' access.
                sValue = PropertiesIntern.GetProperty(oDocument, sColls(i), sProps(i))
                If sValue IsNot Nothing AndAlso nSplitMode(i) = 1 Then
                    ' Without a '-', the whole trimmed value is used.
                    sValue = sValue.Split("-"c)(0).Trim
                End If
                If sValue IsNot Nothing AndAlso nSplitMode(i) = 2 Then
                    ' IndexOf returns -1 when there is no '-', so Substring(0) keeps the whole
                    ' value, trimmed.
                    sValue = sValue.Substring(sValue.IndexOf("-"c) + 1).Trim
                End If
                If sValue IsNot Nothing Then
                    sTag = StringFunctions.sReplaceNamedSubString(sTag, sTagNames(i), sValue, "<", ">")
                Else
                    ' One unreadable tag voids the whole result; CalculateMapping then logs an
                    ' error and leaves the destination untouched.
                    sTag = Nothing
                    Exit For
                End If
            Next
            sGetMappedString = sTag
        Else
            ' An empty template yields "" rather than Nothing, so a rule such as "Custom|Title:"
            ' clears its destination when the key matches.
            sGetMappedString = ""
        End If
    End Function


    '---------------------------------------------------------------
    '   Internal Functions
    '---------------------------------------------------------------
    '   Read properties from Document and save to internal list
    '   initially connect read proeprty with write property

    'Helper Class of Properties
    Friend Class cPropertiesIntern
        Implements IEnumerable

        ' List of Properties, key = DocPropKey
        Private _PropertiesList As SortedList(Of String, cProperty)

        ' Create empty list
        Public Sub New()
            ' Keys come from cProperty.Key in lower case, so lookups ignore case:
            ' "Custom","ArticleNumber" and "custom","articlenumber" share one entry.
            _PropertiesList = New SortedList(Of String, cProperty)

        End Sub

        ' Clear List, reset to initial state
        Public Sub Clear()
            Dim oProp As cProperty
            For Each oProp In _PropertiesList.Values
                oProp = Nothing
            Next
            ' Afterwards the next GetProperty for any property reads it from the document again.
            _PropertiesList.Clear()
        End Sub

        ' set the value of a property already in the list
        ' if the property is not in the list -> nothing happens
        Public Sub SetPropertyValue(ByVal sCollection As String, ByVal sPropertyName As String, ByVal sValue As String)
            Dim sKey As String
            Dim oProp As cProperty
            sKey = cProperty.Key(sCollection, sPropertyName)
            ' Only entries already cached are updated, so callers read the property first, as
            ' CalculateMapping does through GetTargetProperty.
            If _PropertiesList.ContainsKey(sKey) Then
                oProp = _PropertiesList(sKey)
                oProp.Value = sValue
                oProp = Nothing
            Else
                ' Property kann nicht gefunden werden

            End If
        End Sub
        ' Property Value is target, a value is needed

        Public Function GetTargetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As String
            Dim IsChanged As Boolean
            Dim IsMapTarget As Boolean

            GetTargetProperty = GetProperty(oDocument, sCollection, sPropertyName, IsChanged, IsMapTarget)
            ' Set Target property flag
            _PropertiesList(cProperty.Key(sCollection, sPropertyName)).IsMapTarget = True

        End Function

        ' ReadProperty from SolidEdge Document
        Public Function GetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String) As String

            Dim IsChanged As Boolean
            Dim IsMapTarget As Boolean

            ' The change and target flags are read but discarded here.
            GetProperty = GetProperty(oDocument, sCollection, sPropertyName, IsChanged, IsMapTarget)

        End Function

        ''' <summary>
        ''' Returns the cached value when present. Otherwise, with a document, it adds an entry and
        ''' reads the value from the document once, caching it even when the read gives Nothing, so
        ''' later calls do not consult the document again until Clear. Without a document only the
        ''' cache is searched, and a miss returns Nothing with the caller's flags left as passed.
        ''' </summary>
        Public Function GetProperty(ByVal oDocument As Object, ByVal sCollection As String, ByVal sPropertyName As String, ByRef IsChanged As Boolean, ByRef IsMapTarget As Boolean) As String
            Dim oProp As cProperty
            Dim sKey As String
            sKey = cProperty.Key(sCollection, sPropertyName)

            GetProperty = Nothing

            If oDocument IsNot Nothing Then
                ' get Property Value from Documene

                If _PropertiesList.ContainsKey(sKey) Then
                    oProp = _PropertiesList(sKey)
                    GetProperty = oProp.Value
                    IsChanged = oProp.Changed
                    IsMapTarget = oProp.IsMapTarget
                    oProp = Nothing
                Else
                    _PropertiesList.Add(sKey, New cProperty(sCollection, sPropertyName))
                    oProp = _PropertiesList(sKey)
                    oProp.Value = VALRETIA.SolidEdge.Basic.SEProperties.GetDocPropertyByName(oDocument, sCollection, sPropertyName)
                    ' A missing custom property is silent and cached as Nothing; for any other
                    ' collection, compared case-insensitively, a message box names the property
                    ' and collection.
                    If (oProp.Value Is Nothing) And (sCollection.ToLower <> "custom") Then
                        MsgBox("Fehler: Eigenschaft <" & sPropertyName & "> ist unbekannt in <" & sCollection & ">")
                    End If

                    GetProperty = oProp.Value
                    ' A freshly read entry is neither changed nor a target yet.
                    IsChanged = False
                    IsMapTarget = False

                    oProp = Nothing

                End If
            Else

                ' get Property only from IntermalList
                If _PropertiesList.ContainsKey(sKey) Then
                    ' get Property from internal List
                    oProp = _PropertiesList(sKey)
                    GetProperty = oProp.Value
                    IsChanged = oProp.Changed
                    IsMapTarget = oProp.IsMapTarget
                    oProp = Nothing
                Else
                    'not found
                End If


            End If

        End Function

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Enumerates the cached cProperty values in sorted key order, as SavePropertiesToFile
            ' needs.
            Return New PropInternEnum(_PropertiesList)
        End Function
    End Class


    'Own PropInternedList enumerator
    Public Class PropInternEnum
        Implements IEnumerator

        ''' <summary>
        ''' The container's own list, so enumeration sees its live contents.
        ''' </summary>
        Friend _PropertiesList As SortedList(Of String, cProperty)
        Private position As Integer = -1

        Public Sub New(ByVal list As SortedList(Of String, cProperty))
            _PropertiesList = list
        End Sub

        ''' <summary>
        ''' Starts at -1, so the first call moves to 0 and returns False for an empty list.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            position += 1
            Return (position < _PropertiesList.Count)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            position = -1
        End Sub


        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                Try
                    ' Valid only after MoveNext has returned True; reads by position from the
                    ' sorted values.
                    Return _PropertiesList.Values(position)
                Catch ex As IndexOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

    End Class

    'Representing a Property
    Friend Class cProperty
        ''' <summary>
        ''' A cached property keeps the value first read from the document and flags Changed only
        ''' when a later value differs from it.
        ''' </summary>
        Private _PropCollection As String
        Private _PropName As String
        Private _Value As String
        Private _Changed As Boolean = False
        ''' <summary>
        ''' Becomes True on the first Value assignment, even when that assignment is Nothing.
        ''' </summary>
        Private _ValueInitialized As Boolean
        Private _IsMapTarget As Boolean = False

        Public Sub New()
            ' use lists only
            _ValueInitialized = False
        End Sub

        Public Sub New(ByVal PropCollection As String, ByVal PropertyName As String)
            ' initial state -> Property is not initialized
            _PropCollection = PropCollection
            _PropName = PropertyName
            _Value = Nothing
            _Changed = False
            _ValueInitialized = False
            _IsMapTarget = False
        End Sub

        Friend Property PropCollection As String
            Get
                Return _PropCollection
            End Get
            Set(value As String)
                _PropCollection = value
            End Set
        End Property

        Friend Property PropName As String
            Get
                Return _PropName

            End Get
            Set(value As String)
                _PropName = value
            End Set
        End Property

        Friend Property Value As String
            Get
                Return _Value
            End Get

            Set(value As String)
                ' Example: first set "A" gives value "A", unchanged; setting "A" again changes
                ' nothing; setting "B" marks Changed and stores "B". Once Changed, every later
                ' value, including Nothing, is taken as-is and the flag stays True even if "A" is
                ' set back. Before a change, Nothing is ignored.
                If _ValueInitialized Then
                    ' Property is already initialized
                    ' follow, if the Property is changed
                    If _Changed Then
                        ' Property is changed -> take the new value
                        _Value = value
                    Else
                        ' Test now, if the value is changed 
                        If value IsNot Nothing Then
                            ' if Property has not been changed has to be checked
                            ' if the new value is the same as the old one
                            If _Value <> value Then
                                ' Property is Changed -> new value
                                _Changed = True
                                _Value = value
                            End If
                        End If
                    End If
                Else
                    ' for the first Time initialize the value
                    _ValueInitialized = True
                    If value IsNot Nothing Then
                        ' initially set the value, if the value is present
                        _Value = value
                    Else
                        ' no value is read -> nothing
                    End If
                    ' but the change flag to false (not changed)
                    _Changed = False

                End If
            End Set

        End Property

        ''' <summary>
        ''' Set to True once a rule has used this property as its destination.
        ''' </summary>
        Friend Property IsMapTarget As Boolean
            Get
                Return _IsMapTarget
            End Get
            Set(value As Boolean)
                _IsMapTarget = value
            End Set
        End Property

        Friend ReadOnly Property Changed As Boolean
            Get
                Return _Changed
            End Get
        End Property

        ''' <summary>
        ''' Same format as Key, but Nothing when either part is missing.
        ''' </summary>
        Friend ReadOnly Property GetKey As String
            Get
                If _PropCollection IsNot Nothing And _PropName IsNot Nothing Then
                    GetKey = _PropCollection.ToLower & "|" & _PropName.ToLower
                Else
                    ' Invalid Operation
                    GetKey = Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Example: Key("Custom", "ArticleNumber") gives "custom|articlenumber".
        ''' </summary>
        Friend Shared Function Key(ByVal PropCollection As String, ByVal PropertyName As String) As String
            ' Key generieren
            Key = PropCollection.ToLower & "|" & PropertyName.ToLower

        End Function


    End Class


    Private Structure tUserReplaces
        Public FromUserName As String
        Public ToUserName As String
    End Structure

    ' ..................................................................................
    ' one mapping rule with Keyproperty, KeyValue, Mapping and Targetproperty
    ' If a SolidEdge Document is opened, this mapping is used to set a property on the prop book
    ' as defined in Application_Frame_PropPublisher language file

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Performance", "CA1812:AvoidUninstantiatedInternalClasses")> _
    Private Class cMapping
        ''' <summary>
        ''' When both the key collection and the key property are empty, the rule has no condition.
        ''' </summary>
        Public sKeyColl As String
        Public sKeyProp As String

        ''' <summary>
        ''' Nothing means any present key value matches.
        ''' </summary>
        Public sKeyValue As String
        Public NoDialogWhenKeyFound As Boolean
        Public sDestColl As String
        Public sDestProp As String

        ''' <summary>
        ''' Stays -1 unless the dialog is enabled and the rule passed key parsing.
        ''' </summary>
        Public nPropFieldIndex As Integer

        ''' <summary>
        ''' Template text with &lt;Collection|Property&gt; tags, whose collection may carry a
        ''' (STDP1) or (STDP2) prefix.
        ''' </summary>
        Public sMapping As String

    End Class
End Module
