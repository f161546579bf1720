' Collects Solid Edge document properties for a configurable dialog, lets the user edit them, and
' writes them back. GetConfiguration must run first: it turns the configured dialog fields into
' the shared PropFields list and stores layout values in DialogData. ShowPropertyDialog then runs
' the steps for one document: it fills DialogData, resets the field values, reads them from the
' document and, for drawings, from the linked model, and applies the customer rule and mappings.
' It then optionally shows PropDialog, applies author and material changes, and saves the
' properties. The material-list helpers give the dialog library names and material names; list
' entry 0 stands for recent and favorite materials, and higher entries stand for library files.
Option Explicit On
Option Strict On
Imports VALRETIA.SolidEdge.Basic
Imports SolidEdgeFramework = SolidEdgeFramework_VALRETIA
Imports SolidEdgeDraft = SolidEdgeDraft_VALRETIA
Imports SolidEdgePart = SolidEdgePart_VALRETIA

Friend Module SE_AskProperties

    ''' <summary>
    ''' Kept from GetConfiguration so that ShowPropertyDialog can reach the main and extended
    ''' settings, so it must be set before the first dialog call.
    ''' </summary>
    Private GConfig As MyProgramOptions
    ''' <summary>
    ''' Module-level storage, so layout values persist across documents, while the per-document
    ''' members are overwritten on each ShowPropertyDialog call.
    ''' </summary>
    Friend DialogData As tPropertyDialogData  'enthält die Werte für den Dialog
    ''' <summary>
    ''' Material read from a part or sheet-metal document's global parameter in
    ''' GetValuesFromDocument; SaveFormSpecialValues compares it with sNewMaterial to decide whether
    ''' to apply a material.
    ''' </summary>
    Friend sOldMaterial As String
    ''' <summary>
    ''' When True, SaveFormSpecialValues writes sNewMaterial straight into the global material
    ''' parameter instead of going through the material table.
    ''' </summary>
    Friend NewMatNotInTable As Boolean
    Friend sNewMaterial As String

    'Dialogfelder
    Friend PropFields As New List(Of PropertyField)

    ''' <summary>
    ''' Copied from the extended config; decides whether the material-table list starts at entry 0
    ''' (recent and favorite materials) or at entry 1 (the first library file).
    ''' </summary>
    Friend ShowFavoriteMaterials As Boolean
    Friend MatTablesStartIndex As Integer = 0   'Index in der Liste der Materialtabellen, ab der die Materialien angezeigt werden
    ''' <summary>
    ''' Reset to MatTablesStartIndex by GetConfiguration; GetMaterialNames treats 0 as the
    ''' recent/favorite list and any higher value as an index into the list from GetMaterialTables.
    ''' </summary>
    Friend MatTablesCurrentIndex As Integer = 0
    ''' <summary>
    ''' Created on first need and then reused for every later document, so one instance lives as
    ''' long as the module.
    ''' </summary>
    Private UserDialog As PropDialog

    ''' <summary>
    '''  Reads the configuration from global config file and sets the values local
    ''' </summary>
    ''' <param name="MyConfig">Config class with all values</param>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        GConfig = MyConfig

        Dim GConfigExt As ToolGlobalPropertiesExtended = GConfig.GlobalConfigExtended

        ' Entry 0 of the GetMaterialTables list is the recent/favorite pseudo-table, so hiding
        ' favorites means starting at 1.
        ShowFavoriteMaterials = GConfigExt.ShowFavoriteMaterials
        If ShowFavoriteMaterials Then
            MatTablesStartIndex = 0
        Else
            MatTablesStartIndex = 1
        End If
        MatTablesCurrentIndex = MatTablesStartIndex

        DialogData.nFieldWidth1 = GConfigExt.TitleWidth
        DialogData.nFieldWidth2 = GConfigExt.FieldWidth
        DialogData.StdColor = GConfigExt.FieldColorStd
        DialogData.MandColor = GConfigExt.FieldColorMandatory

        DialogData.sCustomer = GConfigExt.Customer

        'Dialogfelder durchlaufen
        Dim FirstMat As Boolean = True
        For Each DialogField As DialogField In GConfigExt.DialogFields
            Dim NewField As New PropertyField
            ' A configured name without the '|' separator leaves PropName empty, and the check
            ' below then drops that field.
            NewField.SetPropertyName(DialogField.PropertyName, "|"c)

            If NewField.PropName <> "" Then
                NewField.SetOptions(DialogField.FieldOptions, ";"c, FirstMat)

                NewField.DisplayName = DialogField.PropertyTitle
                NewField.DefaultValue = DialogField.DefaultValue
                NewField.ValueRequired = DialogField.Mandatory
                NewField.FilenameConnect = DialogField.FilenameConnect

                ' Each call appends, so fields from an earlier call to this method stay in the
                ' list.
                PropFields.Add(NewField)
            End If
        Next

        If GConfig.GlobalConfigMain.EnableDialog Then
            g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Customer: " & DialogData.sCustomer)
            g_Logging.WriteLog("CONF", 0, 0, "Width1: " & DialogData.nFieldWidth1 & ", " & "Width2: " & DialogData.nFieldWidth2 & ", " &
                                     "Std. Color: " & DialogData.StdColor & ", " & "Mand.Color: " & DialogData.MandColor)
            g_Logging.WriteLog("CONF", 0, 0, "Flags: R= Value required, D= in Draft, A= in Assembly, F= copy from filename, M= Material")

            ' Logs one line per field through PropertyField.ToString, whose flag letters follow
            ' the legend written just above.
            For iField As Integer = 0 To PropFields.Count - 1
                g_Logging.WriteLog("CONF", 0, 0, "FormField " & iField & PropFields(iField).ToString)
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::User Dialog:: OFF")
        End If

        ' Only clears the local reference; the configuration object stays reachable through
        ' GConfig.
        GConfigExt = Nothing
    End Sub

    ''' <summary>
    ''' Shoes the property dialog
    ''' </summary>
    ''' <param name="oDocument">Active document to show properties for</param>
    Public Sub ShowPropertyDialog(ByRef oDocument As SolidEdgeFramework.SolidEdgeDocument)
        Dim sValue As String = ""

        ' Paired with UnindentLog at the end of the method.
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "AskP"
        g_Logging.WriteLog("AskP", 2, "Begin Show Property Dialog")

        'Werte für Dialog lesen
        DialogData.sCurrentFile = oDocument.FullName
        DialogData.sCurrentUser = GetUserName()
        ' bIsASM and bIsDraft decide which fields are enabled and whether model values are read;
        ' both False means a part or sheet-metal document.
        DialogData.bIsASM = (oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igAssemblyDocument)
        DialogData.bIsDraft = (oDocument.Type = SolidEdgeFramework.DocumentTypeConstants.igDraftDocument)
        DialogData.sFileAutorName = SEProperties.GetDocPropertyByID(oDocument, SEProperties.eFileProperties.igFileAuthor, sValue)
        ' The calculated author reaches the file only in SaveFormSpecialValues, and only on a
        ' first save or when the file has no author.
        DialogData.sCalculatedAutorName = GConfig.GlobalConfigExtended.GetUserByName(DialogData.sCurrentUser)
        InitPropertiesIntern()

        ' PropFields persists across documents, so model values from a previous drawing must be
        ' cleared; otherwise a part, or a drawing without a model link, would keep stale values.
        ClearValuesFrom3DDocument()         'Lösche die Werte aus dem Modell

        ' Must run before the customer rule and the mappings, because it loads the values they
        ' read and may fill filename-connected fields.
        GetValuesFromDocument(oDocument)    'Lese die Werte aus Dokument

        If DialogData.bIsDraft Then
            'Lese die Werte aus dem Teil/Assembly, falls Drawing
            Dim oDraft As SolidEdgeDraft.DraftDocument = TryCast(oDocument, SolidEdgeDraft.DraftDocument)
            ' Fills DVModelValue for each field from the drawing's first linked model and sets
            ' HasDrawingView.
            GetValuesFrom3DDocument(oDraft)             'Property holen
        End If

        ' Runs after the document values are loaded because the rule derives one property from
        ' another already held in PropertiesIntern.
        GetCustomValues(DialogData.sCustomer)

        CalculatePropertyMappings(oDocument) 'Properties Verarbeitung für Mappings berechnen

        ' When this is False the properties are still saved below, but the author and material
        ' stay untouched.
        If UserDialogWished() Then 'Nur ausführen, wenn Dialog gewünscht wird, sonst Unterdrückung!
            If UserDialog Is Nothing Then
                UserDialog = New PropDialog
            End If
            g_Logging.WriteLog("AskP", 4, "Show Dialog")
            ' The dialog gets the application (the document's parent) and both config sections on
            ' every call, since one PropDialog instance serves all documents.
            UserDialog.SEAppl = oDocument.Parent
            UserDialog.GConfigMain = GConfig.GlobalConfigMain
            UserDialog.GConfigExt = GConfig.GlobalConfigExtended
            ' SaveFormSpecialValues follows only a shown dialog, so author, material and
            ' IsFirstSave change only then. The new material starts as the document's, so Cancel
            ' keeps it.
            sNewMaterial = sOldMaterial
            UserDialog.ShowDialog()

            'Anpassen der Werte aus dem Dialog
            SaveFormSpecialValues(oDocument)
        Else
            g_Logging.WriteLog("AskP", 4, "NOT show Dialog")
        End If

        ' Runs whether or not the dialog was shown, so values from filename connection and the
        ' customer rule reach the document even without user input.
        SavePropertiesToFile(oDocument) 'Properties ins Dokument schreiben

        g_Logging.WriteLog("AskP", 2, "End Show Property Dialog")
        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Make customer specific values - currently for BRADAVEL only
    ''' </summary>
    ''' <param name="CustomerName"></param>
    Public Sub GetCustomValues(ByVal CustomerName As String)

        ' Only the customer "BRADAVEL" has a rule. It derives Positionsnummer from
        ' PLMDokumentnummer as already held in PropertiesIntern.
        If CustomerName = "" Then
            Exit Sub
        End If
        Dim index As Integer
        Dim PLMIndex As Integer
        Dim position As Integer
        ' Finds the indexes of the two named fields; an index keeps its initial 0 if that name is
        ' not configured.
        For index = 0 To PropFields.Count - 1
            With PropFields.Item(index)
                If CustomerName = "BRADAVEL" Then
                    If .PropName = "PLMDokumentnummer" Then
                        PLMIndex = index
                    End If
                    If .PropName = "Positionsnummer" Then
                        position = index
                    End If
                End If
            End With
        Next
        If CustomerName = "BRADAVEL" Then
            ' The rule is skipped when the target field is disabled for the current document type.
            If DialogData.bIsDraft And PropFields(position).NoDft Then Exit Sub
            If DialogData.bIsASM And PropFields(position).NoAsm Then Exit Sub
            'Positionsnummer aus PLMDokumentnummer ermitteln, nach dem Punkt

            g_Logging.WriteLog("AskP", 4, "Do Custom action: " & DialogData.sCustomer)

            Dim PlmNumber As String
            Dim FirstDot As Integer
            Dim SecondDot As Integer
            Dim IsMapTarget As Boolean
            Dim IsChanged As Boolean
            Try
                ' No document is passed, so the value comes from what PropertiesIntern already
                ' holds from the reads earlier in this run.
                PlmNumber = PropertiesIntern.GetProperty(Nothing, PropFields(PLMIndex).PropCol, PropFields(PLMIndex).PropName, IsChanged, IsMapTarget) 'PLMDokumentnummer
                ' InStr is 1-based and returns 0 when the text is absent. Example: for '15.0042.7'
                ' FirstDot is 3 and SecondDot is 8.
                FirstDot = InStr(1, PlmNumber, ".")
                SecondDot = InStr(FirstDot + 1, PlmNumber, ".")

                If FirstDot > 0 And SecondDot > 0 Then
                    ' FirstDot - 1 is the length of the text before the first dot, so Substring(0,
                    ' 2) yields the prefix '15' in the example.
                    If PlmNumber.Substring(0, FirstDot - 1) = "15" Then
                        PropertiesIntern.SetPropertyValue(PropFields(position).PropCol, PropFields(position).PropName, "") 'Positionsnummer
                        ' Takes the text between the two dots, and CInt drops its leading zeros:
                        ' '15.0042.7' gives '42'. A non-numeric middle part throws into the empty
                        ' Catch, leaving the field at the empty value set just above.
                        PropertiesIntern.SetPropertyValue(PropFields(position).PropCol, PropFields(position).PropName, CInt(PlmNumber.Substring(FirstDot, SecondDot - FirstDot - 1)).ToString) 'Positionsnummer
                    ElseIf PlmNumber.Substring(0, FirstDot - 1) = "16" Then
                        PropertiesIntern.SetPropertyValue(PropFields(position).PropCol, PropFields(position).PropName, "") 'Positionsnummer
                        ' Keeps everything before the second dot: '16.0042.7' gives '16.0042'.
                        ' Other prefixes, or numbers with fewer than two dots, leave the field as
                        ' it was.
                        PropertiesIntern.SetPropertyValue(PropFields(position).PropCol, PropFields(position).PropName, PlmNumber.Substring(0, SecondDot - 1)) 'Positionsnummer
                    End If
                End If
            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' Just in case no values were filled. Important for ILE-file.
    ''' </summary>
    Private Sub ClearValuesFrom3DDocument()
        For i As Integer = 0 To PropFields.Count - 1
            PropFields.Item(i).DVModelValue = ""
        Next
    End Sub

    ''' <summary>
    ''' Read the values from Assembly
    ''' </summary>
    ''' <param name="oDocument"></param>
    Private Sub GetValuesFrom3DDocument(ByRef oDocument As SolidEdgeDraft.DraftDocument)
        Dim oDraftDocument As SolidEdgeDraft.DraftDocument
        Dim oModelLinks As SolidEdgeDraft.ModelLinks = Nothing
        Dim oModelLink As SolidEdgeDraft.ModelLink = Nothing
        Dim oDoc3D As SolidEdgeFramework.SolidEdgeDocument = Nothing 'DocumentModel
        Try
            oDraftDocument = oDocument
            oModelLinks = oDocument.ModelLinks
            ' Model links form a 1-based COM collection, and only the first linked model is used.
            ' Any failure in this block leaves oDoc3D as Nothing, so HasDrawingView becomes False.
            oModelLink = oModelLinks.Item(1)
            oDoc3D = TryCast(oModelLink.ModelDocument, SolidEdgeFramework.SolidEdgeDocument)  'DocumentModel
        Catch ex As Exception

        End Try
        If Not (oDoc3D Is Nothing) Then 'DocumentModel
            DialogData.HasDrawingView = True
            For i As Integer = 0 To PropFields.Count - 1
                With PropFields.Item(i)
                    ' Material comes from the model's global parameter rather than from a
                    ' property; for an assembly model PartMaterialNameFromGlobal returns an empty
                    ' string.
                    If .IsMaterial Then 'Make sure, that also the master parts are considered
                        .DVModelValue = PartMaterialNameFromGlobal(oDoc3D)
                    Else
                        .DVModelValue = SEProperties.GetDocPropertyByName(oDoc3D,
                                                                                   .PropCol, .PropName)
                    End If
                End With
            Next

        Else
            DialogData.HasDrawingView = False
        End If

        g_Logging.WriteLog("AskP", 4, "Has a drawing view: " & DialogData.HasDrawingView.ToString)
        ' References are handed to ReleaseCOM in reverse order of acquisition; the drawing passed
        ' in is left to the caller.
        ReleaseCOM(oDoc3D)
        ReleaseCOM(oModelLink)
        ReleaseCOM(oModelLinks)
        oDraftDocument = Nothing
    End Sub

    ''' <summary>
    ''' Reads the values from the document and files
    ''' </summary>
    ''' <param name="oDocument">Document to handle</param>
    Private Sub GetValuesFromDocument(ByRef oDocument As SolidEdgeFramework.SolidEdgeDocument)
        ' Computed once per document and used by every filename-connected field below.
        DialogData.sNameFromFile = sGetStringFromFilename(oDocument)

        For i As Integer = 0 To PropFields.Count - 1
            With PropFields.Item(i)
                Dim sTempValue As String
                Dim IsMapTarget As Boolean
                Dim IsChanged As Boolean

                ' Reset for each document because PropFields is shared and a previous document may
                ' have disabled the field.
                .FieldEnabled = True

                ' SetOptions gives every material field NoAsm and NoDft, so in assemblies and
                ' drawings those fields are disabled here and never reach the material branch.
                If (DialogData.bIsASM And .NoAsm) Or (DialogData.bIsDraft And .NoDft) Then
                    .FieldEnabled = False
                ElseIf Not (DialogData.bIsASM Or DialogData.bIsDraft) And .IsMaterial Then
                    ' Stores the current material so that SaveFormSpecialValues can tell whether
                    ' the user changed it.
                    sOldMaterial = PartMaterialNameFromGlobal(oDocument)
                    sTempValue = PropertiesIntern.GetProperty(oDocument, .PropCol, .PropName)

                Else
                    sTempValue = PropertiesIntern.GetProperty(oDocument, .PropCol, .PropName, IsChanged, IsMapTarget)
                    ' A filename-connected field is filled from the file name when it is empty,
                    ' and on a first save it is overwritten even if it already holds a value.
                    If .FilenameConnect And (sTempValue = "" Or IsFirstSave) Then
                        PropertiesIntern.SetPropertyValue(.PropCol, .PropName, DialogData.sNameFromFile)
                    End If
                End If

            End With
        Next

    End Sub

    ''' <summary>
    ''' Write Material into Global Parameter
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="MatName"></param>
    Private Sub SetMaterialGlobalParam(ByVal oDoc As SolidEdgeFramework.SolidEdgeDocument, ByVal MatName As String)
        Dim sName As Object = Nothing
        ' Does nothing for a missing document or for types other than part and sheet metal; errors
        ' from the COM call are swallowed, so the material may stay unchanged.
        If oDoc Is Nothing Then
            'Nothing
        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igPartDocument Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncPartDocument Then
            Try
                DirectCast(oDoc, SolidEdgePart.PartDocument).SetGlobalParameter(SolidEdgePart.PartGlobalConstants.seMaterial, MatName)
            Catch ex As Exception
            End Try
        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSheetMetalDocument Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Try
                DirectCast(oDoc, SolidEdgePart.SheetMetalDocument).SetGlobalParameter(SolidEdgePart.SheetMetalGlobalConstants.sesmMaterial, MatName)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Read Material from Global Parameter
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <returns></returns>
    Private Function PartMaterialNameFromGlobal(ByVal oDoc As SolidEdgeFramework.SolidEdgeDocument) As String
        Dim sName As Object = Nothing
        ' Returns an empty string for Nothing and for every type other than part and sheet metal,
        ' which includes assemblies and drawings.
        If oDoc Is Nothing Then
            Return ""
        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igPartDocument Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncPartDocument Then
            Try
                ' GetGlobalParameter fills sName ByRef as an Object, and its text form is returned
                ' as the material name.
                DirectCast(oDoc, SolidEdgePart.PartDocument).GetGlobalParameter(SolidEdgePart.PartGlobalConstants.seMaterial, sName)
                Return sName.ToString
            Catch ex As Exception
            End Try
            Return sName.ToString

        ElseIf oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSheetMetalDocument Or oDoc.Type = SolidEdgeFramework.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Try
                DirectCast(oDoc, SolidEdgePart.SheetMetalDocument).GetGlobalParameter(SolidEdgePart.SheetMetalGlobalConstants.sesmMaterial, sName)
            Catch ex As Exception
            End Try
            Return sName.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Save values to document which belong to the form
    ''' </summary>
    ''' <param name="oDocument">Document to handle</param>
    Private Sub SaveFormSpecialValues(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument)
        Dim MatTable As SolidEdgeFramework.MatTable = Nothing

        ' IsFirstSave is cleared at the end of this method, so after this call only an empty
        ' author gets filled, unless IsFirstSave is set again.
        If IsFirstSave Or DialogData.sFileAutorName = "" Then
            'select the given value to autor
            SEProperties.SetDocPropertyByID(oDocument, VALRETIA.SolidEdge.Basic.SEProperties.eFileProperties.igFileAuthor, DialogData.sCalculatedAutorName)
        End If

        'Material setzen
        If sNewMaterial <> sOldMaterial Then
            Try
                If NewMatNotInTable Then
                    SetMaterialGlobalParam(oDocument, sNewMaterial)
                Else
                    MatTable = oDocument.Parent.GetMaterialTable
                    MatTable.ApplyMaterial(oDocument, sNewMaterial)
                End If
            Catch ex As Exception
            End Try
        End If
        ' MatTable stays Nothing unless the table branch ran; ReleaseCOM is called either way.
        ReleaseCOM(MatTable)
        ' Clearing the flag stops later runs from overwriting the author and the
        ' filename-connected fields as on a first save.
        IsFirstSave = False
    End Sub

    ''' <summary>
    '''  Get from name in config file the usage of advanced property
    ''' </summary>
    ''' <param name="sPropColl">name in config file and property</param>
    ''' <param name="MappingIndex">MappingIndex used to store entry in PropFields</param>
    ''' <returns>-1 if not used or entry in formfield number</returns>
    Public Function SetPropDialogIndex(ByVal sPropColl As String, ByVal sPropName As String, ByVal MappingIndex As Integer) As Integer
        Dim iFormIndex As Integer = -1

        ' SetPropertyName already stores PropCol in lower case, so only the argument is lowered,
        ' and property names compare case-insensitively. Only the first matching field gets
        ' MappingIndex; -1 is returned when none matches.
        For FormIndex As Integer = 0 To PropFields.Count - 1
            If PropFields.Item(FormIndex).PropCol = sPropColl.ToLower And
               PropFields.Item(FormIndex).PropName.ToLower = sPropName.ToLower Then
                PropFields.Item(FormIndex).MapIndex = MappingIndex
                iFormIndex = FormIndex
                Exit For
            End If
        Next

        Return iFormIndex
    End Function

    ''' <summary>
    ''' Builds the list of material tables: entry 0 is a localized label that GetMaterialNames
    ''' treats as recent plus favorite materials, followed by each library file name without folder
    ''' or extension. On any error, the entries gathered so far are returned.
    ''' </summary>
    Friend Function GetMaterialTables(ByVal oAppl As SolidEdgeFramework.Application) As List(Of String)
        Dim MatTables As New List(Of String)
        Dim oMatTab As SolidEdgeFramework.MatTable = Nothing
        Dim LibraryNames As Object = Nothing
        Dim nbrLibraryNames As Integer
        Dim nRC As Integer

        Try
            oMatTab = oAppl.GetMaterialTable

            oMatTab.GetMaterialLibraryFileList(LibraryNames, nbrLibraryNames)
            MatTables.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.MatTableUser", nRC))

            ' LibraryNames comes back as a COM array of path strings; its length, not
            ' nbrLibraryNames, decides how many entries are added.
            For Each SingleTable As Object In DirectCast(LibraryNames, Array)
                MatTables.Add(System.IO.Path.GetFileNameWithoutExtension(SingleTable.ToString))
            Next
            Return MatTables
        Catch ex As Exception
            Return MatTables
        End Try
    End Function

    ''' <summary>
    ''' Index 0 yields the recent materials followed by the favorites, each under its label; any
    ''' higher index lists all materials of that library file. TableNames must be the list from
    ''' GetMaterialTables so that the indexes line up.
    ''' </summary>
    Friend Function GetMaterialNames(ByVal oAppl As SolidEdgeFramework.Application, ByVal TableNames As List(Of String), ByVal TablesIndex As Integer) As List(Of String)
        Dim MList As New List(Of String)
        Dim MatList As Object = Nothing

        Try
            g_Logging.WriteLog("DIAL", 3, "Get Materials")
            Dim oMatTab As SolidEdgeFramework.MatTable
            oMatTab = oAppl.GetMaterialTable

            If TablesIndex > 0 Then
                g_Logging.WriteLog("DIAL", 3, "Get all materials")
                ' The same MList instance is passed in and returned, so each helper appends to it.
                MList = GetAllMaterialNames(oMatTab, TableNames(TablesIndex), MList)
            Else
                g_Logging.WriteLog("DIAL", 3, "Get MRU materials")
                MList = GetMRUMaterialNames(oMatTab, MList)

                g_Logging.WriteLog("DIAL", 3, "Get favorite materials")
                MList = GetFavoriteMaterialNames(oMatTab, MList)
            End If

            Return MList
        Catch ex As Exception
            Return MList
        End Try
    End Function


    ''' <summary>
    ''' Appends every material of the named library to MList, or one localized 'no materials' entry
    ''' when the library is empty; on error MList comes back with what it already held.
    ''' </summary>
    Private Function GetAllMaterialNames(ByVal oMatTab As SolidEdgeFramework.MatTable, ByVal TableName As String, ByVal MList As List(Of String)) As List(Of String)
        Dim nbrMat As Integer
        Dim MatList As Object = Nothing
        Dim nlsIndex As Integer

        Try
            oMatTab.GetMaterialListFromLibrary(TableName, nbrMat, MatList)

            If nbrMat > 0 Then
                For Each MatName As Object In DirectCast(MatList, Array)
                    MList.Add(MatName.ToString)
                Next
            Else
                MList.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.NoMaterials", nlsIndex))
            End If

            g_Logging.WriteLog("AskP", 4, "Materials found: " & nbrMat.ToString)
            Return MList
        Catch ex As Exception
            g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
            Return MList
        End Try
    End Function


    ''' <summary>
    ''' Appends the localized recent-materials label and then the material names; with a count of
    ''' zero only the label is added, so the section header still appears.
    ''' </summary>
    Private Function GetMRUMaterialNames(ByVal oMatTab As SolidEdgeFramework.MatTable, ByVal MList As List(Of String)) As List(Of String)
        Dim nbrMat As Integer
        Dim MatList As Object = Nothing
        Dim TableList As Object = Nothing
        Dim nlsIndex As Integer

        Try
            oMatTab.GetMRUMaterialList(TableList, MatList, nbrMat)

            If nbrMat > 0 Then
                ' The label is added only when the table list is non-empty as well.
                If DirectCast(TableList, Array).Length > 0 Then
                    MList.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.MRUMaterials", nlsIndex))
                End If
                For Each MatName As Object In DirectCast(MatList, Array)
                    MList.Add(MatName.ToString)
                Next
            Else
                MList.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.MRUMaterials", nlsIndex))
            End If

            g_Logging.WriteLog("AskP", 4, "Last Used Materials found: " & nbrMat.ToString)
            Return MList
        Catch ex As Exception
            g_Logging.WriteLog("AskP", 4, "Error reading MRU materials: " & ex.Message)
            Return MList
        End Try
    End Function


    ''' <summary>
    ''' Works like GetMRUMaterialNames for the favorites list: label first, then the names, and the
    ''' label alone when none are found.
    ''' </summary>
    Private Function GetFavoriteMaterialNames(ByVal oMatTab As SolidEdgeFramework.MatTable, ByVal MList As List(Of String)) As List(Of String)
        Dim nbrMat As Integer
        Dim MatList As Object = Nothing
        Dim TableList As Object = Nothing
        Dim nlsIndex As Integer

        Try
            oMatTab.GetFavoriteMaterialList(TableList, MatList, nbrMat)

            If nbrMat > 0 Then
                If DirectCast(TableList, Array).Length > 0 Then
                    MList.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.FavoriteMaterials", nlsIndex))
                End If
                For Each MatName As Object In DirectCast(MatList, Array)
                    MList.Add(MatName.ToString)
                Next
            Else
                MList.Add(VALRETIATool.MyNls.GetNLString("PropertyDialog.FavoriteMaterials", nlsIndex))
            End If

            g_Logging.WriteLog("AskP", 4, "Favorite Materials found: " & nbrMat.ToString)
            Return MList
        Catch ex As Exception
            g_Logging.WriteLog("AskP", 4, "Error reading favorite materials: " & ex.Message)
            Return MList
        End Try
    End Function

    ''' <summary>
    ''' Get part number from filename.
    ''' If it has a underscore _ the part to the left is splitted off.
    ''' </summary>
    ''' <param name="oDocument"></param>
    ''' <returns>Partnumber from filename</returns>
    Private Function sGetStringFromFilename(ByVal oDocument As SolidEdgeFramework.SolidEdgeDocument) As String
        ' Name holds no folder; an unsaved document, with an empty Path, returns it unchanged
        ' without the extension being cut.
        Dim sFN As String = oDocument.Name

        If oDocument.Path = "" Then
            Return sFN
        End If

        Dim Pos1 As Integer
        Dim Pos2 As Integer

        ' The search for '!' starts at index 1. Example: 'A.asm!Sub' gives 5, so the extension
        ' search starts to the left of that mark.
        Pos2 = sFN.IndexOf("!", 1)

        If Pos2 = -1 Then
            Pos1 = sFN.Length
            Pos2 = 0
        Else
            Pos1 = Pos2
        End If
        ' LastIndexOf searches backward from Pos1. For '12345.par' Pos1 is 9 and the dot is at 5,
        ' giving '12345'; for 'A.asm!Sub' the dot at 1 gives 'A'.
        Pos2 = sFN.LastIndexOf(".", Pos1)
        Return sFN.Substring(0, Pos2)
    End Function

    ''' <summary>
    ''' Holds per-document facts (file, user, type, authors) next to the layout values from
    ''' GetConfiguration; HasDrawingView is written only for drawings.
    ''' </summary>
    Public Structure tPropertyDialogData
        Dim sCurrentUser As String                  'Windows Account Name
        Dim sCurrentFile As String                  'Complete Filename
        Dim sNameFromFile As String                 'Without Path and Ext
        Dim bIsDraft As Boolean
        Dim HasDrawingView As Boolean               'Do we have an associated Part/ASM ?
        Dim bIsASM As Boolean

        Dim nFieldWidth1 As Integer
        Dim nFieldWidth2 As Integer
        Dim StdColor As String
        Dim MandColor As String

        Dim sFileAutorName As String                'Author from File
        Dim sCalculatedAutorName As String          'Autorname mapped to username, used in form
        Dim sCustomer As String
    End Structure

    ''' <summary>
    ''' One configured dialog field: where its property lives (PropCol, PropName), how it is shown,
    ''' and per-document state (FieldEnabled, DVModelValue) that ShowPropertyDialog rewrites for
    ''' each document.
    ''' </summary>
    Friend Class PropertyField

        Private Const CONF_PROPS_OPTION_STD As String = " "
        Private Const CONF_PROPS_OPTION_NO_ASM As String = "NOASM"
        Private Const CONF_PROPS_OPTION_NO_DFT As String = "NODFT"
        Private Const CONF_PROPS_OPTION_MAT As String = "MATERIAL"

        Private _DisplayName As String
        Private _FieldEnabled As Boolean
        Private _PropName As String
        Private _PropCol As String
        Private _DefaultValue As String
        Private _DVModelValue As String
        Private _ValueRequired As Boolean
        Private _NoDft As Boolean
        Private _NoAsm As Boolean
        Private _IsMaterial As Boolean
        Private _FilenameConnect As Boolean
        Private _MapIndex As Integer

        Public Sub New()
            ' -1 means the field has no mapping until SetPropDialogIndex assigns one.
            MapIndex = -1
        End Sub

        Public Property DisplayName() As String
            Get
                Return _DisplayName
            End Get
            Set(ByVal Value As String)
                _DisplayName = Value
            End Set
        End Property

        ''' <summary>
        ''' Set per document in GetValuesFromDocument from the document type and the NoAsm/NoDft
        ''' flags.
        ''' </summary>
        Public Property FieldEnabled() As Boolean
            Get
                Return _FieldEnabled
            End Get
            Set(ByVal value As Boolean)
                _FieldEnabled = value
            End Set
        End Property

        Public Property PropName() As String
            Get
                Return _PropName
            End Get
            Set(ByVal Value As String)
                _PropName = Value
            End Set
        End Property

        ''' <summary>
        ''' SetPropertyName stores this in lower case, and SetPropDialogIndex relies on that for its
        ''' comparison.
        ''' </summary>
        Public Property PropCol() As String
            Get
                Return _PropCol
            End Get
            Set(ByVal Value As String)
                _PropCol = Value
            End Set
        End Property

        Public Property DefaultValue() As String
            Get
                Return _DefaultValue
            End Get
            Set(ByVal Value As String)
                _DefaultValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Value read from the drawing's linked model; it stays empty for other documents because
        ''' ShowPropertyDialog clears it first.
        ''' </summary>
        Public Property DVModelValue() As String
            Get
                Return _DVModelValue
            End Get
            Set(ByVal Value As String)
                _DVModelValue = Value
            End Set
        End Property

        Public Property ValueRequired() As Boolean
            Get
                Return _ValueRequired
            End Get
            Set(ByVal Value As Boolean)
                _ValueRequired = Value
            End Set
        End Property

        Public Property NoDft() As Boolean
            Get
                Return _NoDft
            End Get
            Set(ByVal Value As Boolean)
                _NoDft = Value
            End Set
        End Property

        Public Property NoAsm() As Boolean
            Get
                Return _NoAsm
            End Get
            Set(ByVal Value As Boolean)
                _NoAsm = Value
            End Set
        End Property

        Public Property IsMaterial() As Boolean
            Get
                Return _IsMaterial
            End Get
            Set(ByVal Value As Boolean)
                _IsMaterial = Value
            End Set
        End Property

        Public Property FilenameConnect() As Boolean
            Get
                Return _FilenameConnect
            End Get
            Set(ByVal Value As Boolean)
                _FilenameConnect = Value
            End Set
        End Property

        Public Property MapIndex() As Integer
            Get
                Return _MapIndex
            End Get
            Set(ByVal Value As Integer)
                _MapIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Splits on the separator: 'Custom|Weight' gives PropCol 'custom' and PropName 'Weight'.
        ''' Extra parts are ignored, and a text without the separator clears both.
        ''' </summary>
        Public Sub SetPropertyName(ByVal CombText As String, ByVal Separtor As Char)
            Dim SepArray() As String = CombText.Split(Separtor)
            If SepArray.Length >= 2 Then
                PropCol = SepArray(0).ToLower
                PropName = SepArray(1)
            Else
                PropCol = ""
                PropName = ""
            End If
        End Sub

        ''' <summary>
        ''' Tokens are matched case-insensitively, and empty tokens are skipped. Returns False if
        ''' any token is unknown, yet known tokens are still applied. Example: 'noasm;Material;xyz'
        ''' with DoMaterial True sets NoAsm, makes this the material field and stops before 'xyz',
        ''' returning True.
        ''' </summary>
        Public Function SetOptions(ByVal CombText As String, ByVal Separtor As Char, ByRef DoMaterial As Boolean) As Boolean
            Dim SepArray() As String = CombText.Split(Separtor)
            Dim Success As Boolean = True
            For i As Integer = 0 To SepArray.Length - 1
                Dim SepString As String = SepArray(i).ToUpper
                If SepString = "" Then
                    'Nothing
                ElseIf SepString = CONF_PROPS_OPTION_MAT Then    'cannot appear twice!
                    ' A MATERIAL token that arrives after the material field was taken is ignored
                    ' without marking a failure.
                    If DoMaterial Then
                        IsMaterial = True
                        DoMaterial = False
                        ' The material field is disabled in assemblies and drawings, and any later
                        ' tokens are not read.
                        NoAsm = True
                        NoDft = True
                        Exit For
                    End If
                ElseIf SepString = CONF_PROPS_OPTION_NO_ASM Then
                    NoAsm = True
                ElseIf SepString = CONF_PROPS_OPTION_NO_DFT Then
                    NoDft = True
                Else
                    Success = False
                End If
            Next
            Return Success
        End Function

        ''' <summary>
        ''' Letter case shows each flag: R/r for required, D/d and A/a for shown or hidden in drafts
        ''' and assemblies, F/f for filename connect, and M only for material. Example: required
        ''' with NoAsm and nothing else gives 'RDaf'.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ": <" & DisplayName & "> from <" & PropCol & ">|<" & PropName _
                 & ">, default=<" & DefaultValue & ">, Flags: " _
                 & IIf(ValueRequired, "R", "r").ToString _
                 & IIf(NoDft, "d", "D").ToString _
                 & IIf(NoAsm, "a", "A").ToString _
                 & IIf(FilenameConnect, "F", "f").ToString _
                 & IIf(IsMaterial, "M", "").ToString
        End Function
    End Class

End Module
