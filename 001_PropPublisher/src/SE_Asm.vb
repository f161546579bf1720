' Computes mass, volume and surface-area totals for an assembly and publishes them as document
' variables and, optionally, as split value and unit custom properties. GetConfiguration must run
' first because it fills the module-level state that every other routine reads.
' SetAsmPhysicalAttributes decides whether the assembly's physical properties can be trusted. If
' not, it may prompt the user or force a recalculation through UpdateSubParts, which walks the
' occurrence tree via StartProcessOccurrences, ProcessAsmOccurrences, ProcessAsmOccurrence and
' ProcessParOccurrence. GetSums then gathers the totals, reading subassembly surfaces from their
' published variables through getVariableValue, and any failed sum clears the __PAP_Phys_Version
' custom property.
Option Strict On
Option Explicit On
Option Infer Off

Imports VALRETIA.SolidEdge.Basic
Imports VALRETIA.SolidEdge.Model

Imports SolidEdgePart = SolidEdgePart_VALRETIA
Imports SEAsm = SolidEdgeAssembly_VALRETIA

Module SE_Asm
    ''' <summary>
    ''' Result of getVariableValue: NotFound when the variable is missing or cannot be translated,
    ''' InvalidValue for a negative value or a mismatched comment, and ValidValue otherwise.
    ''' </summary>
    Private Enum VariableReturnStatus
        NotFound
        InvalidValue
        ValidValue
    End Enum


    ''' <summary>
    ''' Module-level settings, set by GetConfiguration and read by every routine below; calling the
    ''' others before GetConfiguration leaves them at their default values.
    ''' </summary>
    Private _GConfig As MyProgramOptions
    Private _ShowRecalcDialog As Boolean
    ''' <summary>
    ''' Error display mode used by SetAsmPhysicalAttributes and GetSums. OnlyFirstError limits
    ''' dialogs to one per pass, numeric modes at or above 1 show every error, and a negative mode
    ''' suppresses dialogs and makes GetSums stop at the first stale subassembly.
    ''' </summary>
    Private _DisplayErrors As ToolOptionsValues.AsmSumErrorMode

    Private _LocalToolName As String
    ''' <summary>
    ''' Alternate surface variable name, checked whenever the published surface variable is not
    ''' found. It is read without a comment check, and SetAsmPhysicalAttributes marks it as an old
    ''' variable after publishing.
    ''' </summary>
    Private _ToolSurfaceVarName As String

    ''' <summary>
    ''' Effective switches. _SurfaceEnabled gates creation of the surface variable, while the Par
    ''' and Psm flags select which part body types GetSums adds to the surface total.
    ''' </summary>
    Private _SurfaceEnabled As Boolean
    Private _MassEnabled As Boolean
    Private _VolumeEnabled As Boolean
    Private _PsmSurfaceEnabled As Boolean
    Private _ParSurfaceEnabled As Boolean

    ''' <summary>
    ''' One descriptor per published quantity, holding the variable name, the property names and the
    ''' unit type handed to ToolCreateVariable and SplitValueProperties.
    ''' </summary>
    Private _MassPublish As New VarSplitElement
    Private _VolumePublish As New VarSplitElement
    Private _SurfacePublish As New VarSplitElement

    ''' <summary>
    ''' Selects the action that ProcessParOccurrence and ProcessAsmOccurrence perform. With any
    ''' value other than PROC_OCC_UPDATE_PHYS, both do nothing and return True.
    ''' </summary>
    Private _ProcessFunction As Short
    Private Const PROC_OCC_UPDATE_PHYS As Short = 1

    ''' <summary>
    ''' Name and value of a part custom property that exempts the part from being made writable
    ''' during updates; see SkipThisPart.
    ''' </summary>
    Private _SkipParProp As String
    Private _SkipParPropValue As String

    ''' <summary>
    ''' Both collections are recreated at the start of every scan. Processed files are keyed by
    ''' occurrence file name so each file is visited once per scan. Error messages are keyed by
    ''' document name, and Visual Basic's Collection.Add raises an error when a key already exists.
    ''' </summary>
    Private _ColProcessedFiles As Collection
    Private _ColErrorFiles As Collection

    ''' <summary>
    ''' Copies the configuration model into module fields, maps the surface sum mode onto the three
    ''' surface flags, and logs the resulting setup when assembly processing is enabled.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        _GConfig = MyConfig
        Dim iMsg As Integer
        Dim oConfigModel As ToolGlobalPropertiesModel = _GConfig.GlobalConfigModel
        _LocalToolName = MyNls.GetNLString("VALRETIATool.ToolName", iMsg)
        _ShowRecalcDialog = oConfigModel.RecalculationDialog
        _DisplayErrors = oConfigModel.SumErrorMode

        _MassPublish.VariableName = "Mass"
        _MassPublish.VariablePublishName = oConfigModel.MassPropertyName
        _MassPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitMass


        _VolumePublish.VariableName = "Volume"
        _VolumePublish.VariablePublishName = oConfigModel.VolumePropertyName
        _VolumePublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitVolume

        ' Trimmed so that a name made only of spaces behaves like an empty one in the fallback
        ' tests of IsSumSurfaceSumValid and GetSums.
        _ToolSurfaceVarName = oConfigModel.SurfaceVariableName.Trim
        _SurfacePublish.VariableName = "Surface_Area"
        _SurfacePublish.VariablePublishName = oConfigModel.SurfacePropertyName
        _SurfacePublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitArea


        ' Reset before the Select Case so that a mode change between calls does not leave a stale
        ' surface flag set.
        _ParSurfaceEnabled = False
        _PsmSurfaceEnabled = False

        ' The Select has no Case Else. For any mode not listed, _SurfaceEnabled keeps the value
        ' from an earlier call while the Par and Psm flags stay False.
        Select Case oConfigModel.SumSurfaceMode
            Case ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum
                _SurfaceEnabled = False
            Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPSM
                _ParSurfaceEnabled = False
                _PsmSurfaceEnabled = True
                _SurfaceEnabled = True
            Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumPAR
                _ParSurfaceEnabled = True
                _PsmSurfaceEnabled = False
                _SurfaceEnabled = True
            Case ToolOptionsValues.AsmSumSurfaceMode.SurfaceSumAll
                _ParSurfaceEnabled = True
                _PsmSurfaceEnabled = True
                _SurfaceEnabled = True
        End Select

        ' The mass and volume switches come straight from the configuration here and are narrowed
        ' a few lines below.
        _MassEnabled = oConfigModel.SumMassMode
        _VolumeEnabled = oConfigModel.SumVolumeMode

        _SkipParProp = oConfigModel.SkipRecalculateParProp.Trim
        _SkipParPropValue = oConfigModel.SkipRecalculateParPropValue.Trim

        _MassPublish.PropValName = oConfigModel.MassPropertyNumberName
        _MassPublish.PropUOMName = oConfigModel.MassPropertyUnitName
        _VolumePublish.PropValName = oConfigModel.VolumePropertyNumberName
        _VolumePublish.PropUOMName = oConfigModel.VolumePropertyUnitName
        _SurfacePublish.PropValName = oConfigModel.SurfacePropertyNumberName
        _SurfacePublish.PropUOMName = oConfigModel.SurfacePropertyUnitName

        ' A quantity stays enabled only when its descriptor's PropValRealName is non-empty. For
        ' example, SumMassMode True with an empty PropValRealName leaves _MassEnabled False, so no
        ' mass variable is created.
        _MassEnabled = _MassEnabled And (_MassPublish.PropValRealName <> "")
        _VolumeEnabled = _VolumeEnabled And (_VolumePublish.PropValRealName <> "")
        _SurfaceEnabled = _SurfaceEnabled And (_SurfacePublish.PropValRealName <> "")
        ' Only logging depends on EnableAssembly here; the fields above are filled either way.
        If _GConfig.GlobalConfigMain.EnableAssembly Then
            g_Logging.WriteLog("CONF", 0, 0, "::Assembly:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Error mode: " & System.Enum.GetName(GetType(ToolOptionsValues.AsmSumErrorMode), _DisplayErrors) & _
                ", ShowPropDialog: " & _ShowRecalcDialog.ToString)

            If _MassEnabled Then
                g_Logging.WriteLog("CONF", 0, 0, "Mass   : " & _MassPublish.ToString)
            End If
            If _VolumeEnabled Then
                g_Logging.WriteLog("CONF", 0, 0, "Volume   : " & _VolumePublish.ToString)
            End If
            If _SurfaceEnabled Then
                g_Logging.WriteLog("CONF", 0, 0, "Surface   : " & _SurfacePublish.ToString)

                g_Logging.WriteLog("CONF", 0, 0, "Surface old  : " & _ToolSurfaceVarName)
                g_Logging.WriteLog("CONF", 0, 0, "Surface Parts      = " & _ParSurfaceEnabled)
                g_Logging.WriteLog("CONF", 0, 0, "Surface SheetMetal = " & _PsmSurfaceEnabled)
            End If

            g_Logging.WriteLog("CONF", 0, 0, "Skip Parts with <" & _SkipParProp & "> = <" & _SkipParPropValue & ">")
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Assembly:: OFF")
        End If

        oConfigModel = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when new sums were written and judged valid. It returns False when
    ''' existing published values were still valid, when properties were out of date, and whenever
    ''' the sum check fails, in which case the __PAP_Phys_Version property is cleared.
    ''' ForceRecalculation is ByRef but is only read here.
    ''' </summary>
    Public Function SetAsmPhysicalAttributes(ByRef oDoc As SEAsm.AssemblyDocument, ByRef ForceRecalculation As Boolean) As Boolean
        Dim oMsg As MsgBoxResult
        Dim bErrorDisplayed As Boolean
        Dim bGeoChanged As Boolean
        Dim bPhysUpToDate As Boolean
        Dim bIsCurrentDoc As Boolean
        Dim bDocChanged As Boolean

        Dim dMass As Double
        Dim dSurface As Double
        Dim dVolume As Double
        Dim iMsg As Integer

        Dim oApp As SolidEdgeFramework_VALRETIA.Application
        Dim MV As SolidEdgeFramework_VALRETIA.variable
        Dim PP As SEAsm.PhysicalProperties
        Dim oOccs As SEAsm.Occurrences
        Dim oUnitsOfMeasure As SolidEdgeFramework_VALRETIA.UnitsOfMeasure
        Dim bCheckSum As Boolean


        Dim sMassComment As String = ""
        Dim sVolumeComment As String = ""
        Dim sSurfaceComment As String = ""

        g_Logging.IndentLog()
        g_Logging.WriteLog(2, "Begin Assembly Physical Props: " & oDoc.FullName)

        bDocChanged = False
        oUnitsOfMeasure = oDoc.UnitsOfMeasure
        ' bIsCurrentDoc controls the Yes/No prompts below, because only the current document is
        ' offered a recalculation dialog; other documents are updated silently or not at all.
        bIsCurrentDoc = IsCurrentDocument(DirectCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument))
        bGeoChanged = IsDocumentGeoChanged(DirectCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument))

        bCheckSum = False

        oOccs = oDoc.Occurrences
        ' An assembly without occurrences skips all summing and goes to the Else branch, which
        ' publishes zeros.
        If oOccs.Count > 0 Then
            PP = oDoc.PhysicalProperties
            bPhysUpToDate = PP.IsUpToDate
            ' The dialog or forced recalculation is only considered while the assembly's physical
            ' properties are out of date.
            If (_ShowRecalcDialog Or ForceRecalculation) AndAlso Not bPhysUpToDate Then
                ' Three cases. A forced run on the current document asks before updating
                ' everything, an unforced run on the current document asks the normal
                ' recalculation question, and a forced run on another document updates silently.
                ' With the dialog enabled but no force and a non-current document, nothing is
                ' updated.
                If ForceRecalculation And bIsCurrentDoc Then
                    g_Logging.WriteLog(1, "Force ASM recalculation)")
                    oMsg = MsgBox(MyNls.GetNLString("Messages.MsgRecalcAsmAll", iMsg, oDoc.Name), _
                        (MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.SystemModal), _LocalToolName)
                    If oMsg = vbYes Then
                        ' Visits both subassemblies and parts, with duplicate files skipped. Only
                        ' a successful walk marks the properties as up to date, so a No answer or
                        ' a failed walk leaves bPhysUpToDate False.
                        If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                            PP.Update()
                            bPhysUpToDate = True
                            bGeoChanged = True
                        End If
                    End If
                ElseIf bIsCurrentDoc Then
                    g_Logging.WriteLog(1, "This is current Doc, show dialog (SetAsmVariables, recalculate?)")
                    oMsg = MsgBox(MyNls.GetNLString("Messages.MsgRecalcAsm", iMsg, oDoc.Name), _
                        (MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.SystemModal), _LocalToolName)
                    If oMsg = vbYes Then
                        If UpdateSubParts(oDoc, ForceRecalculation, False, False) Then
                            PP = oDoc.PhysicalProperties
                            PP.Update()
                            bPhysUpToDate = True
                            bGeoChanged = True
                        End If
                    End If
                ElseIf ForceRecalculation Then
                    ' Forced recalculation of a document that is not the current one updates
                    ' silently, without any dialog. bPhysUpToDate then reflects whatever IsUpToDate
                    ' reports after the update.
                    PP.Update()
                    bPhysUpToDate = PP.IsUpToDate
                    bGeoChanged = True
                End If
            End If
            'Dispose or cleanup el-PP
            ReleaseCOM(PP)
            PP = Nothing

            ' At this point bCheckSum True means the stored values can be kept. That needs
            ' properties that are up to date, no geometry change, no force, and a valid published
            ' surface variable, or surface summing switched off. For example, an unchanged,
            ' current assembly whose surface variable holds 4.2 with the expected comment gives
            ' bCheckSum True, nothing is rewritten, and the method returns False.
            If bPhysUpToDate Then
                g_Logging.WriteLog(1, "Physical Properties are up to date")
                If (bGeoChanged Or ForceRecalculation) Then
                    bCheckSum = False
                Else
                    bCheckSum = IsSumSurfaceSumValid(oDoc, _SurfaceEnabled)
                End If
            End If
            oApp = oDoc.Application
            Tool_Commons.SetStatusBar(oApp, 4, oDoc.Name)
            oApp = Nothing

            ' When the stored values cannot be kept, stale properties produce zeroed values and no
            ' write, while current properties lead to a full GetSums.
            If Not bCheckSum Then
                If Not bPhysUpToDate Then
                    g_Logging.WriteLog(1, "Physical Properties not up to date")
                    dMass = 0.0
                    dSurface = 0.0
                    dVolume = 0.0

                    sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid"
                    sVolumeComment = "VALRETIA AdvPropPublisher, value not valid"
                    sMassComment = "VALRETIA AdvPropPublisher, value not valid"

                    ' bErrorDisplayed is a local that starts False on every call, so under
                    ' OnlyFirstError the manual-recalculation message appears at most once per
                    ' call. A negative mode shows nothing.
                    If IsCurrentDocument(DirectCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)) Then
                        If _DisplayErrors >= 0 Then
                            If (_DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError And Not bErrorDisplayed) _
                                    Or (_DisplayErrors >= 1) Then
                                g_Logging.WriteLog(1, "Show User Dialog (SetAsmVariables, Sum not OK)")
                                MsgBox(MyNls.GetNLString("Messages.MsgManualRecalc", iMsg, oDoc.Name), MsgBoxStyle.SystemModal, _LocalToolName)
                                If _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError Then
                                    bErrorDisplayed = True
                                End If
                            End If
                        Else
                            bErrorDisplayed = True
                        End If

                    End If

                    ' Nothing is written for stale properties. bCheckSum is still False, so the
                    ' end of the method clears __PAP_Phys_Version.
                    bDocChanged = False
                Else
                    ' Set before GetSums, so the values are published even if the sum turns out
                    ' invalid. The invalid case is still reported through bCheckSum and the final
                    ' False return.
                    bDocChanged = True
                    g_Logging.WriteLog(1, "Calculate ASM Sum")

                    bCheckSum = GetSums(oDoc, _ParSurfaceEnabled, _PsmSurfaceEnabled, _MassEnabled, _VolumeEnabled, _
                                        dMass, dVolume, dSurface, sMassComment, sVolumeComment, sSurfaceComment)
                    ' A failed sum on the current document with surface summing enabled leads to a
                    ' second chance. After a Yes, only subassemblies are updated and the sums are
                    ' gathered again.
                    If Not bCheckSum And _SurfaceEnabled And bIsCurrentDoc Then
                        g_Logging.WriteLog(1, "Wait User Dialog (Recalculate Surface Sums?)")
                        oMsg = MsgBox(MyNls.GetNLString("Messages.MsgRecalcSurfaceSum", iMsg, oDoc.Name), _
                            (MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.SystemModal), _LocalToolName)
                        If oMsg = vbYes Then
                            g_Logging.WriteLog(1, "Yes, recalculate sum.")


                            ' VisitOnlyAsm True skips the part pass at every level. This is enough
                            ' here because part surfaces are read directly from their bodies in
                            ' GetSums, while subassembly surfaces come from their published
                            ' variables.
                            If UpdateSubParts(oDoc, ForceRecalculation, True, False) Then

                                PP = oDoc.PhysicalProperties
                                PP.Update()
                                bPhysUpToDate = True
                                bGeoChanged = True

                                'Dispose or cleanup el-PP
                                ReleaseCOM(PP)
                                PP = Nothing
                                bCheckSum = GetSums(oDoc, _ParSurfaceEnabled, _PsmSurfaceEnabled, _MassEnabled, _VolumeEnabled, _
                                                    dMass, dVolume, dSurface, sMassComment, sVolumeComment, sSurfaceComment)

                            End If
                        Else
                            g_Logging.WriteLog(1, "No recalculation.")
                        End If
                    End If
                End If
            End If
        Else
            'calc physical properties     
            g_Logging.WriteLog(1, "Empty Asm")
            ' For an empty assembly, physical properties are refreshed only if the geometry
            ' changed, and zeros with the published-variable comment are written only in that
            ' case, because bDocChanged mirrors bGeoChanged.
            PP = oDoc.PhysicalProperties
            If bGeoChanged Then
                PP.Update()
            End If
            ReleaseCOM(PP)
            PP = Nothing
            dMass = 0
            dVolume = 0
            dSurface = 0
            sSurfaceComment = "VALRETIA AdvPropPublisher, published this variable"
            sVolumeComment = "VALRETIA AdvPropPublisher, published this variable"
            sMassComment = "VALRETIA AdvPropPublisher, published this variable"
            bCheckSum = True
            bDocChanged = bGeoChanged


        End If
        ReleaseCOM(oOccs)
        oOccs = Nothing

        ' An empty comment means the value is valid, so the standard published-variable text is
        ' used; a non-empty comment from GetSums marks the value as invalid.
        If bDocChanged Then
            'set Variables
            g_Logging.WriteLog(1, "Set ASM Sum Variables, Sum OK?= " & CStr(bCheckSum))
            g_Logging.WriteLog(2, "phys.props. Mass: " & dMass.ToString)
            g_Logging.WriteLog(2, "phys.props. Volume: " & dVolume.ToString)
            g_Logging.WriteLog(2, "phys.props. Surface: " & dSurface.ToString)

            'create variables Mass, Volume, Surface
            If _MassEnabled Then
                MV = ToolCreateVariable(oDoc, _MassPublish, _
                    IIf(sMassComment = "", "VALRETIA AdvPropPublisher, published this variable", sMassComment).ToString, False)
                ReleaseCOM(MV)
            End If

            If _VolumeEnabled Then
                MV = ToolCreateVariable(oDoc, _VolumePublish, _
                    IIf(sVolumeComment = "", "VALRETIA AdvPropPublisher, published this variable", sVolumeComment).ToString, False)
                ReleaseCOM(MV)
            End If

            ' The surface variable is created with True as the last argument and then given
            ' dSurface explicitly when the current value differs. The variable named by
            ' _ToolSurfaceVarName is then commented as an old variable not to be used.
            If _SurfaceEnabled AndAlso (_PsmSurfaceEnabled Or _ParSurfaceEnabled) Then
                MV = ToolCreateVariable(DirectCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), _SurfacePublish, _
                    IIf(sSurfaceComment = "", "VALRETIA AdvPropPublisher, published this variable", sSurfaceComment).ToString, True)
                If MV IsNot Nothing AndAlso (MV.Value <> dSurface) Then
                    MV.Value = dSurface
                End If
                If MV IsNot Nothing Then
                    g_Logging.WriteLog(4, "Variable " & _SurfacePublish.VariableRealName & ": " & dSurface.ToString)
                End If
                ReleaseCOM(MV)
                SetVariableComment(DirectCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), _ToolSurfaceVarName, "VALRETIA AdvPropPublisher, old variable, do not use")

            End If


            ' When split values are enabled, each quantity gets its value and unit properties
            ' written, or both are deleted when the quantity is off. The surface properties depend
            ' on PropertyEnabled and the Par or Psm flag, not on _SurfaceEnabled.
            If g_SplitValues Then
                g_Logging.WriteLog(1, "Set ASM Sum Properties, Sum OK?= " & CStr(bCheckSum))

                If _MassPublish.PropertyEnabled And _MassEnabled Then
                    SplitValueProperties.SetSplitUnitProperties(_MassPublish, _
                        dMass, _
                        oDoc, _
                        oUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    SEProperties.DeleteDocCustomProperty(oDoc, _MassPublish.PropValRealName)
                    SEProperties.DeleteDocCustomProperty(oDoc, _MassPublish.PropUOMRealName)
                End If

                If _VolumePublish.PropertyEnabled And _VolumeEnabled Then
                    SplitValueProperties.SetSplitUnitProperties(_VolumePublish, _
                        dVolume, _
                        oDoc, _
                        oUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    SEProperties.DeleteDocCustomProperty(oDoc, _VolumePublish.PropValRealName)
                    SEProperties.DeleteDocCustomProperty(oDoc, _VolumePublish.PropUOMRealName)
                End If


                If _SurfacePublish.PropertyEnabled And (_PsmSurfaceEnabled Or _ParSurfaceEnabled) Then
                    SplitValueProperties.SetSplitUnitProperties(_SurfacePublish, _
                        dSurface, _
                        oDoc, _
                        oUnitsOfMeasure, g_UseSolidEdgeUnits, 0)
                Else
                    SEProperties.DeleteDocCustomProperty(oDoc, _SurfacePublish.PropValRealName)
                    SEProperties.DeleteDocCustomProperty(oDoc, _SurfacePublish.PropUOMRealName)
                End If


            End If
        End If

        ' The version property is cleared only when the sum check failed. A cleared version is
        ' also returned as no change, even if values were published above.
        If bCheckSum Then
        Else
            g_Logging.WriteLog(3, "Geo.Version clear")

            SEProperties.SetDocCustomProperty(oDoc, "__PAP_Phys_Version", "")
            bDocChanged = False
        End If
        ReleaseCOM(oUnitsOfMeasure)
        g_Logging.WriteLog(2, "End Assembly Physical Props: " & oDoc.Name)
        g_Logging.UnindentLog()
        Return bDocChanged
    End Function

    ''' <summary>
    ''' Fills dMass, dVolume and dSurface and returns True only when nothing stopped the walk and
    ''' all three comments are still empty. A value whose comment is set is returned as 0. The
    ''' Boolean flags are ByRef but only read.
    ''' </summary>
    Private Function GetSums(ByRef oDocument As SEAsm.AssemblyDocument, ByRef bDoPARSurf As Boolean, ByRef bDoPSMSurf As Boolean, ByRef bDoMass As Boolean, ByRef bDoVolume As Boolean, _
        ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double, _
        ByRef sMassComment As String, ByRef sVolumeComment As String, ByRef sSurfaceComment As String) As Boolean
        Dim bSumValid As Boolean
        Dim bPartError As Boolean
        Dim bCheckSum As Boolean
        Dim bPartChanged As Boolean


        Dim dPartSurface As Double
        Dim dAsmSurface As Double
        Dim mySurface As Double
        Dim myVolume As Double
        Dim myMass As Double


        Dim oPhysics As SEAsm.PhysicalProperties


        Dim oModels As SolidEdgePart.Models
        Dim oPartBody As SolidEdgeGeometry_VALRETIA.Body
        Dim oMyPart As SolidEdgePart.Model

        Dim oTempDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        Dim oTempOcc As SEAsm.Occurrence = Nothing
        Dim iMsg As Integer

        Dim sPartComment As String = ""
        Dim VarStatus As VariableReturnStatus

        oPhysics = Nothing

        g_Logging.IndentLog()


        g_Logging.LoggingModule = "ASM "


        g_Logging.WriteLog(1, "Get Asm Sums" & oDocument.Name)

        bCheckSum = False


        ' Clearing the ByRef comments matters because an empty comment means valid, both here and
        ' in the caller's variable creation.
        mySurface = 0.0
        myVolume = 0.0
        myMass = 0.0
        sSurfaceComment = ""
        sVolumeComment = ""
        sMassComment = ""


        ' A True result from GetAssemblyPhysicalProps skips the surface walk and, through
        ' bSumValid, makes GetSums return False. A False result with either surface kind enabled
        ' triggers the per-occurrence surface walk, which replaces mySurface.
        bCheckSum = GetAssemblyPhysicalProps(oDocument, myMass, myVolume, mySurface)
        Try
            If Not bCheckSum AndAlso (bDoPARSurf Or bDoPSMSurf) Then

                g_Logging.WriteLog(2, "add surfaces=all parts separately")
                mySurface = 0.0
                ' Only occurrences included in physical properties count. Within the loop,
                ' bCheckSum becomes a stop flag: once it is True the loop exits after the current
                ' occurrence.
                For Each oTempOcc In oDocument.Occurrences
                    With oTempOcc

                        If .IncludeInPhysicalProperties Then
                            ' For an occurrence with a body override, only the override body's
                            ' surface is used, and only if that body is solid. The part or
                            ' subassembly behind it is not inspected.
                            If .HasBodyOverride Then
                                oTempDoc = TryCast(.OccurrenceDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)


                                If DirectCast(.Body, SolidEdgeGeometry_VALRETIA.Body).IsSolid Then
                                    dPartSurface = GetBodySurface(TryCast(.Body, SolidEdgeGeometry_VALRETIA.Body), .OccurrenceFileName)
                                    g_Logging.WriteLog(4, String.Format("Add override ({0}): {1:0.0000}", .Name, dPartSurface))
                                    mySurface = mySurface + dPartSurface
                                End If

                                ReleaseCOM(oTempDoc)
                                oTempDoc = Nothing
                            Else
                                bPartError = False
                                ' For parts, each design body adds its surface when its type
                                ' matches an enabled kind. Solid bodies need bDoPARSurf and
                                ' sheet-metal bodies need bDoPSMSurf. For example, a part with one
                                ' solid body of 1.5 and one sheet-metal body of 2.0, with only PAR
                                ' enabled, adds 1.5.
                                If .Type = SolidEdgeFramework_VALRETIA.ObjectType.igPart Then

                                    oModels = Nothing
                                    oTempDoc = TryCast(.OccurrenceDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

                                    sPartComment = oTempDoc.Name
                                    oModels = Multibody.GetDesignModels(oTempDoc)


                                    For Each oMyPart In oModels
                                        If oMyPart.BodyType = (SolidEdgePart.AddBodyTypeConstants.igSolidBody) And bDoPARSurf Then

                                            oPartBody = TryCast(oMyPart.Body, SolidEdgeGeometry_VALRETIA.Body)
                                            dPartSurface = GetBodySurface(oPartBody, oTempDoc.Name)

                                            ' Once a stale subassembly has set sSurfaceComment,
                                            ' later bodies are no longer added, because the
                                            ' surface total is already marked invalid.
                                            If sSurfaceComment = "" Then
                                                g_Logging.WriteLog(4, "add part Body : " & oMyPart.BodyName & ": " & dPartSurface)
                                                mySurface = mySurface + dPartSurface
                                            End If
                                            ReleaseCOM(oPartBody)
                                            oPartBody = Nothing
                                        ElseIf oMyPart.BodyType = (SolidEdgePart.AddBodyTypeConstants.igSheetMetalBody) And bDoPSMSurf Then

                                            oPartBody = TryCast(oMyPart.Body, SolidEdgeGeometry_VALRETIA.Body)
                                            dPartSurface = GetBodySurface(oPartBody, oTempDoc.Name)

                                            If sSurfaceComment = "" Then
                                                g_Logging.WriteLog(4, "add part Body : " & oMyPart.BodyName & ": " & dPartSurface)

                                                mySurface = mySurface + dPartSurface
                                            End If
                                            ReleaseCOM(oPartBody)
                                            oPartBody = Nothing
                                        End If
                                    Next
                                    If oModels IsNot Nothing Then
                                        ReleaseCOM(oModels)
                                    End If


                                    ReleaseCOM(oTempDoc)
                                    oTempDoc = Nothing

                                    bCheckSum = bCheckSum Or bPartError

                                ' A subassembly's surface is not measured here. It is read from
                                ' the variable that an earlier publishing run stored in that
                                ' subassembly, and only if that subassembly's properties are
                                ' current and its geometry is unchanged.
                                ElseIf .Type = SolidEdgeFramework_VALRETIA.ObjectType.igSubAssembly Then
                                    bPartError = False

                                    If bDoPSMSurf Or bDoPARSurf Then

                                        oTempDoc = TryCast(.OccurrenceDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

                                        sPartComment = oTempDoc.Name

                                        bPartChanged = IsDocumentGeoChanged(oTempDoc)

                                        oPhysics = TryCast(.OccurrenceDocument, SEAsm.AssemblyDocument).PhysicalProperties
                                        If oPhysics.IsUpToDate And Not bPartChanged Then
                                            If sSurfaceComment = "" Then
                                                dAsmSurface = 0.0
                                                ' The published variable counts only if its comment
                                                ' equals the standard published text. The alternate
                                                ' name, if configured, is accepted without a comment
                                                ' check. With no alternate name, a missing variable
                                                ' is an error.
                                                dAsmSurface = getVariableValue(oTempDoc, _SurfacePublish.VariableRealName, "VALRETIA AdvPropPublisher, published this variable", VarStatus, sSurfaceComment)
                                                If VarStatus = VariableReturnStatus.NotFound Then
                                                    If _ToolSurfaceVarName = "" Then
                                                        dAsmSurface = 0.0
                                                        bPartError = True
                                                    Else
                                                        dAsmSurface = getVariableValue(oTempDoc, _ToolSurfaceVarName, "", VarStatus, sSurfaceComment)
                                                    End If
                                                End If
                                                ' This recomputation overrides the earlier
                                                ' assignment of bPartError, so the result rests on
                                                ' the last status alone.
                                                bPartError = (VarStatus <> VariableReturnStatus.ValidValue)

                                                If bPartError Then
                                                    bPartError = True
                                                    ' Both messages are built from the subassembly's
                                                    ' status. A NotFound status names the missing
                                                    ' variable. An InvalidValue status starts with the
                                                    ' comment of the variable, returned through
                                                    ' sSurfaceComment, followed by the rejected value.
                                                    ' Any error then sets bCheckSum, which ends the
                                                    ' loop.
                                                    If _DisplayErrors > 0 Or (_DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError And Not bCheckSum) Then
                                                        If VarStatus = VariableReturnStatus.NotFound Then
                                                            g_Logging.WriteLog(1, "Show User Dialog: no Variable (GetVariableValue)")
                                                            MsgBox(MyNls.GetNLString("Messages.ErrVariable", iMsg, _SurfacePublish.VariableRealName, oDocument.Name) & _
                                                                IIf(_DisplayErrors <> ToolOptionsValues.AsmSumErrorMode.OnlyFirstError, "", vbNewLine & MyNls.GetNLString("Messages.MsgNoMoreErrors", iMsg)).ToString, MsgBoxStyle.SystemModal, _LocalToolName)
                                                        ElseIf VarStatus = VariableReturnStatus.InvalidValue Then
                                                            g_Logging.WriteLog(1, "Show User Dialog: wrong Value (GetVariableValue)")
                                                            MsgBox(sSurfaceComment & MyNls.GetNLString("Messages.ErrVariableValue", iMsg, _SurfacePublish.VariableRealName, dAsmSurface.ToString, oDocument.Name) & _
                                                                IIf(_DisplayErrors > 0, "", vbNewLine & MyNls.GetNLString("Messages.MsgNoMoreErrors", iMsg)).ToString, MsgBoxStyle.SystemModal, _LocalToolName)
                                                        End If
                                                    End If
                                                Else
                                                    g_Logging.WriteLog(4, "add ASM Surface + " & dAsmSurface)
                                                    mySurface = mySurface + dAsmSurface
                                                End If
                                                bCheckSum = bCheckSum Or bPartError
                                            End If
                                        Else

                                            ' A stale or changed subassembly invalidates all three
                                            ' totals. The comments carry its name, so the caller
                                            ' publishes zeros marked as invalid.
                                            mySurface = 0.0

                                            myVolume = 0.0
                                            myMass = 0.0

                                            sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment
                                            sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment
                                            sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment


                                            ' Whether the walk stops depends on the mode.
                                            ' OnlyFirstError stops after showing the message, a
                                            ' negative mode stops without a message, and modes at
                                            ' or above 1 show the message and continue. In that
                                            ' last case later surfaces are skipped because the
                                            ' comment is set.
                                            If _DisplayErrors >= 0 Then
                                                If (_DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError And Not bCheckSum) Or _
                                                            (_DisplayErrors >= 1) Then

                                                    g_Logging.WriteLog(1, "Show User Dialog (GetSums, not up to date)")


                                                    MsgBox(MyNls.GetNLString("Messages.MsgErrSurfaceSum", iMsg, oTempOcc.Name, oDocument.Name) & _
                                                        IIf(_DisplayErrors <> ToolOptionsValues.AsmSumErrorMode.OnlyFirstError, "", vbNewLine & vbNewLine & MyNls.GetNLString("Messages.MsgNoMoreErrorsAsm", iMsg)).ToString, _
                                                            MsgBoxStyle.SystemModal, _LocalToolName)
                                                    If _DisplayErrors = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError Then
                                                        bCheckSum = True
                                                    End If
                                                End If
                                            Else
                                                bCheckSum = True
                                            End If
                                        End If
                                        ReleaseCOM(oPhysics)
                                        oPhysics = Nothing

                                        ReleaseCOM(oTempDoc)
                                        oTempDoc = Nothing
                                    End If
                                End If
                            End If

                        End If

                    End With
                    ReleaseCOM(oTempOcc)
                    ' Exit after releasing the occurrence, so an early stop does not leak the COM
                    ' reference.
                    If bCheckSum Then
                        Exit For
                    End If
                Next

            End If




            ' bSumValid is True only when the walk did not stop on an error and no comment was set.
            bSumValid = Not bCheckSum And sMassComment = "" And sSurfaceComment = "" And sVolumeComment = ""


        Catch ex As Exception
            ' Any exception zeroes all totals and tags every comment with the last document name
            ' seen. bSumValid was never assigned on this path, so the function returns False.
            g_Logging.WriteLog(1, "Error: " & ex.Message)
            mySurface = 0.0
            myVolume = 0.0
            myMass = 0.0
            sMassComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment
            sVolumeComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment
            sSurfaceComment = "VALRETIA AdvPropPublisher, value not valid: " & sPartComment
        End Try
        ' A surface total of exactly -1 is replaced by 0 and given a fixed surface comment, so the
        ' surface value below is returned as 0.
        If mySurface = -1 Then
            sSurfaceComment = "keine Berechnung der Flächensummen"
            mySurface = 0.0
        End If


        ' Each output carries its value only while its comment is empty. For example, a walk total
        ' of 3.5 with no comments gives dSurface 3.5, but after a stale subassembly sets
        ' sSurfaceComment, dSurface is 0.
        If sSurfaceComment = "" Then
            dSurface = mySurface
        Else
            dSurface = 0.0
        End If
        If sVolumeComment = "" Then
            dVolume = myVolume
        Else
            dVolume = 0.0
        End If
        If sMassComment = "" Then
            dMass = myMass
        Else
            dMass = 0.0
        End If
        g_Logging.WriteLog(1, "ASM Sum: M: " & myMass & " V: " & myVolume & " S: " & mySurface)
        ReleaseCOM(oPhysics)
        ReleaseCOM(oTempDoc)
        ReleaseCOM(oTempOcc)
        g_Logging.UnindentLog()
        Return bSumValid
    End Function
    ''' <summary>
    ''' Checks whether the assembly's own published surface variable can be reused. It returns True
    ''' when surface summing is off. It returns False when neither the published nor the alternate
    ''' variable exists, and otherwise returns True only for a ValidValue status.
    ''' </summary>
    Private Function IsSumSurfaceSumValid(ByVal oDocument As SEAsm.AssemblyDocument, ByVal DoSurface As Boolean) As Boolean
        Dim VarStatus As VariableReturnStatus
        Dim sTempComment As String = ""
        Dim dSurface As Double
        If DoSurface Then
            dSurface = getVariableValue(DirectCast(oDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), _SurfacePublish.VariableRealName, "VALRETIA AdvPropPublisher, published this variable", VarStatus, sTempComment)
            ' The published variable must carry the standard comment, while the alternate name is
            ' accepted with any comment. A negative value is rejected either way.
            If VarStatus = VariableReturnStatus.NotFound Then
                If _ToolSurfaceVarName = "" Then
                    Return False
                Else
                    dSurface = getVariableValue(DirectCast(oDocument, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), _ToolSurfaceVarName, "", VarStatus, sTempComment)
                    Return (VarStatus = VariableReturnStatus.ValidValue)
                End If
            Else
                Return (VarStatus = VariableReturnStatus.ValidValue)

            End If
        Else
            Return True


        End If
    End Function


    ''' <summary>
    ''' Sets _ProcessFunction so that the occurrence processors perform physical-property updates,
    ''' then runs the tree walk. On failure it clears __PAP_Phys_Version on the top assembly so that
    ''' its stored sums are not trusted. The result is returned through the function name.
    ''' </summary>
    Private Function UpdateSubParts(ByVal oASMDocument As SEAsm.AssemblyDocument, _
                ByVal ForceRecalculation As Boolean, _
                ByVal VisitOnlyAsm As Boolean, _
                ByVal VisitAllNodes As Boolean) As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        g_Logging.WriteLog(1, "Begin Update Sub Parts")
        _ProcessFunction = PROC_OCC_UPDATE_PHYS

        If StartProcessOccurrences(oASMDocument, _
                        ForceRecalculation, _
                        VisitOnlyAsm, VisitAllNodes) Then
            UpdateSubParts = True
            g_Logging.WriteLog(3, "Update OK")
        Else
            UpdateSubParts = False
            g_Logging.WriteLog(3, "Update fail, clear Geom.Version")
            SEProperties.SetDocCustomProperty(oASMDocument, "__PAP_Phys_Version", "")
        End If

        g_Logging.WriteLog(1, "End Update Sub Parts")
        g_Logging.UnindentLog()
    End Function
    ''' <summary>
    ''' Runs one full scan from level 1. It starts with empty processed-file and error collections,
    ''' shows all collected errors in a single dialog, and returns whatever ProcessAsmOccurrences
    ''' reported.
    ''' </summary>
    Private Function StartProcessOccurrences(ByVal oASMDocument As SEAsm.AssemblyDocument, _
                ByVal ForceRecalculation As Boolean, _
                ByVal OnlyAsmNodes As Boolean, _
                ByVal bVisitEachNode As Boolean) As Boolean

        Dim oSEasmOccs As SEAsm.Occurrences
        Dim msg As String
        Dim ErrMsgStr As Object
        Dim iMsg As Integer

        StartProcessOccurrences = True

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "


        ' New collections per scan mean that duplicate-file skipping and error keys apply only
        ' within this one scan.
        _ColProcessedFiles = New Collection
        _ColErrorFiles = New Collection

        g_Logging.WriteLog(2, "scan START " & oASMDocument.Name)
        g_Logging.WriteLog(3, "scan: " & oASMDocument.FullName)

        g_Logging.WriteLog(3, "Force Calc: " & ForceRecalculation & _
                ", only ASMs: " & OnlyAsmNodes & _
                ", Visit all nodes: " & bVisitEachNode)
        oSEasmOccs = oASMDocument.Occurrences
        StartProcessOccurrences = ProcessAsmOccurrences(oSEasmOccs, _
                        1, ForceRecalculation, OnlyAsmNodes, bVisitEachNode)
        ReleaseCOM(oSEasmOccs)

        ' Error lines are joined with a leading line break each, so the dialog shows the summary
        ' text followed by one file per line.
        If _ColErrorFiles.Count > 0 Then
            msg = ""
            For Each ErrMsgStr In _ColErrorFiles
                msg = msg & vbCrLf & CStr(ErrMsgStr)
            Next
            g_Logging.WriteLog(1, "Errors: " & msg)
            MsgBox(MyNls.GetNLString("Messages.ErrorSummary", iMsg) & msg, vbSystemModal, _LocalToolName)
        End If
        _ColProcessedFiles.Clear()
        _ColErrorFiles.Clear()

        g_Logging.WriteLog(2, "scan END: " & oASMDocument.FullName)
        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Processes one occurrence level in two passes: subassemblies first, recursing into each
    ''' before updating it, so children are updated before their parent, and then parts. The return
    ''' value is overwritten by every processed occurrence, so it reflects only the last one.
    ''' </summary>
    Private Function ProcessAsmOccurrences(ByVal oOccs As SEAsm.Occurrences, _
                    ByVal Level As Integer, _
                    ByVal ForceRecalculation As Boolean, _
                    ByVal AsmNodesOnly As Boolean, _
                    ByVal VisitEachNode As Boolean) As Boolean

        Dim oOcc As SEAsm.Occurrence
        Dim oAsmDoc As SEAsm.AssemblyDocument
        Dim oNestedOccs As SEAsm.Occurrences
        Dim bProcess As Boolean

        Dim iAsmCount As Integer = 0
        Dim bResult As Boolean
        Dim iParCount As Integer = 0

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "

        bResult = True

        ' With On Error Resume Next, a failing statement is skipped and the walk continues with
        ' the next statement, so one bad occurrence does not abort the scan.
        On Error Resume Next

        g_Logging.WriteLog(2, "Process level " & Level.ToString & ", " & oOccs.Count & " occurrences (total)")
        For Each oOcc In oOccs
            With oOcc
                If .Type = SolidEdgeFramework_VALRETIA.ObjectType.igSubAssembly Then

                    bProcess = True

                    ' Without VisitEachNode, a file is marked as processed before the inclusion
                    ' check. A subassembly file excluded from physical properties is therefore
                    ' also skipped on later occurrences of the same file. With VisitEachNode,
                    ' neither check runs here, and ProcessAsmOccurrence tests inclusion itself.
                    If Not VisitEachNode Then
                        If _ColProcessedFiles.Contains(.OccurrenceFileName) Then
                            g_Logging.WriteLog(5, "(skip): " & .Name & " (" & .Index & ")")
                            bProcess = False
                        End If
                        If bProcess Then
                            _ColProcessedFiles.Add("Y", .OccurrenceFileName)


                            If .IncludeInPhysicalProperties = False Then
                                g_Logging.WriteLog(3, "Not include in Phys.Prop.: " & .Name & " (" & .Index & ")")
                                bProcess = False
                            End If
                        End If
                    End If

                    If bProcess Then
                        g_Logging.WriteLog(2, "scan: " & .Name & " (" & .Index & ")")
                        iAsmCount = iAsmCount + 1
                        oAsmDoc = TryCast(.OccurrenceDocument, SEAsm.AssemblyDocument)
                        oNestedOccs = oAsmDoc.Occurrences
                        ' The nested result is replaced on the next line by the subassembly's own
                        ' update result.
                        bResult = ProcessAsmOccurrences(oNestedOccs, Level + 1, ForceRecalculation, AsmNodesOnly, VisitEachNode)
                        g_Logging.WriteLog(3, "back from: " & .Name & " (" & .Index & ") level " & Level.ToString)

                        bResult = ProcessAsmOccurrence(oOcc, ForceRecalculation)


                        ReleaseCOM(oNestedOccs)
                        ReleaseCOM(oAsmDoc)
                    End If
                End If
            End With 'oOcc
            ReleaseCOM(oOcc)
            oOcc = Nothing
        Next
        g_Logging.WriteLog(2, "Processed " & iAsmCount & " ASMs")

        ' AsmNodesOnly is passed down the recursion, so when it is True, parts are skipped at
        ' every level, not just this one.
        If Not AsmNodesOnly Then
            'Option to process ASM occurs only
            g_Logging.WriteLog(2, "Process part occurrences")
            For Each oOcc In oOccs
                bProcess = True
                With oOcc
                    'Process only parts and small sheet-metal/WM parts
                    If .Type = SolidEdgeFramework_VALRETIA.ObjectType.igPart Then
                        If Not VisitEachNode Then
                            If _ColProcessedFiles.Contains(.OccurrenceFileName) Then
                                g_Logging.WriteLog(4, "(skip): " & .Name & " (" & .Index & ")")
                                bProcess = False
                            End If
                            If bProcess Then
                                _ColProcessedFiles.Add("Y", .OccurrenceFileName)
                            End If

                        End If
                        If bProcess Then
                            iParCount = iParCount + 1
                            g_Logging.WriteLog(2, "Process " & .Name)
                            bResult = ProcessParOccurrence(oOcc, ForceRecalculation)
                        End If
                    End If
                End With
                ReleaseCOM(oOcc)
                oOcc = Nothing
            Next
            g_Logging.WriteLog(2, "Processed " & iParCount & " PARs and PSMs")
        End If
        g_Logging.UnindentLog()

        Return bResult
    End Function
    ''' <summary>
    ''' Updates one part occurrence that is included in physical properties. The part is made
    ''' writable only when the update is forced or its geometry changed, and never when SkipThisPart
    ''' matches. Returns True when nothing is done.
    ''' </summary>
    Private Function ProcessParOccurrence(ByRef oOcc As SEAsm.Occurrence, ByVal ForceRecalculation As Boolean) As Boolean
        Dim oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        Dim iMsg As Integer
        Dim bCheck As Boolean


        g_Logging.IndentLog()

        g_Logging.LoggingModule = "ASM "

        bCheck = True

        Select Case _ProcessFunction
            Case PROC_OCC_UPDATE_PHYS
                With oOcc
                    If .IncludeInPhysicalProperties Then
                        g_Logging.WriteLog(2, "Update Part Phys. : " & .Name)

                        If .HasBodyOverride Then
                            g_Logging.WriteLog(3, "!Has Body override!")
                        End If

                        Try

                            oDoc = DirectCast(.OccurrenceDocument, _
                            SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

                            ' A skipped or up-to-date part still reaches the Finally block, so
                            ' SetPropertiesAndVariablesDoc runs for every included part, even
                            ' after a write-access error.
                            If Not SkipThisPart(oDoc) Then
                                If ForceRecalculation Or IsDocumentGeoChanged(oDoc) Then
                                    .MakeWritable()
                                Else
                                    g_Logging.WriteLog(3, "Part is up to date!")
                                End If
                            End If

                        Catch ex As Exception
                            g_Logging.WriteLog(2, oDoc.Name & " kein Schreibzugriff(ERR: " & Err.Number & ")")
                            _ColErrorFiles.Add(oDoc.Name & " " & MyNls.GetNLString("Messages.ErrNoWriteAccess", iMsg), oDoc.Name)
                        Finally
                            ' Runs after both success and failure. Its result becomes the return
                            ' value of this method.
                            bCheck = SetPropertiesAndVariablesDoc(oDoc, True)
                        End Try

                        ReleaseCOM(oDoc)
                        oDoc = Nothing
                    End If
                End With
        End Select


        g_Logging.UnindentLog()

        Return bCheck
    End Function
    ''' <summary>
    ''' Updates one subassembly occurrence. Unlike parts, it calls SetPropertiesAndVariablesDoc only
    ''' when the update is forced or the geometry changed. Returns True when no refresh happens.
    ''' </summary>
    Private Function ProcessAsmOccurrence(ByRef oOcc As SEAsm.Occurrence, _
                        ByVal ForceRecalculation As Boolean) As Boolean
        Dim oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument = Nothing
        Dim bRefreshDoc As Boolean
        Dim bCheck As Boolean = True
        Dim iMsg As Integer


        g_Logging.IndentLog()
        g_Logging.LoggingModule = "ASM "
        Select Case _ProcessFunction
            Case PROC_OCC_UPDATE_PHYS
                With oOcc
                    If .IncludeInPhysicalProperties Then

                        bRefreshDoc = False

                        g_Logging.WriteLog(2, "Update Assembly Phys.: " & .Name)

                        Try
                            oDoc = DirectCast(.OccurrenceDocument, _
                            SolidEdgeFramework_VALRETIA.SolidEdgeDocument)


                            ' bRefreshDoc is set before MakeWritable. If making the occurrence
                            ' writable throws, the error is recorded and the Finally block still
                            ' refreshes the document.
                            If ForceRecalculation Or IsDocumentGeoChanged(oDoc) Then
                                bRefreshDoc = True
                                oOcc.MakeWritable()
                            End If
                        Catch ex As Exception
                            g_Logging.WriteLog(1, oDoc.Name & " kein Schreibzugriff(ERR: " & Err.Number & ")")
                            _ColErrorFiles.Add(oDoc.Name & " " & MyNls.GetNLString("Messages.ErrNoWriteAccess", iMsg), oDoc.Name)
                        Finally
                            If bRefreshDoc Then
                                bCheck = SetPropertiesAndVariablesDoc(oDoc, True)
                            End If

                        End Try

                        ReleaseCOM(oDoc)
                        oDoc = Nothing
                    End If
                End With
        End Select

        g_Logging.UnindentLog()

        Return bCheck
    End Function


    ''' <summary>
    ''' Reads a numeric variable and reports how it looks through VarStatus and sSourceComment. For
    ''' example, 12.5 with a comment equal to sValidComment gives ValidValue and 12.5, while -1
    ''' gives InvalidValue and -1. An empty sValidComment skips the comment check. When no value is
    ''' assigned, the function returns 0.
    ''' </summary>
    Private Function getVariableValue(ByVal oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal sVarName As String, ByVal sValidComment As String, _
                        ByRef VarStatus As VariableReturnStatus, ByRef sSourceComment As String) As Double
        Dim iMsg As Integer
        Dim oVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Dim oRefVariable As Object = Nothing
        Dim oVariable As SolidEdgeFramework_VALRETIA.variable
        Dim sComment As String
        g_Logging.IndentLog()

        g_Logging.LoggingModule = "ASM "
        ' VarStatus starts as NotFound. A variable that does not exist leaves both the status and
        ' sSourceComment untouched, and exceptions are swallowed with whatever status had been
        ' reached.
        VarStatus = VariableReturnStatus.NotFound
        Try
            If SEVariables.bTestVariableExists(oDocument, sVarName) Then

                oVariables = TryCast(oDocument.Variables, SolidEdgeFramework_VALRETIA.Variables)
                oRefVariable = oVariables.Translate(sVarName)

                sSourceComment = ""

                ' A variable that exists but cannot be translated keeps the NotFound status,
                ' receives an explanatory comment, and is added to the scan's error list.
                If oRefVariable Is Nothing Then
                    sSourceComment = "VALRETIA AdvPropPublisher, variable not defined: " & oDocument.Name
                    getVariableValue = 0
                    _ColErrorFiles.Add(MyNls.GetNLString("Messages.ErrVariable", iMsg, sVarName, oDocument.Name), oDocument.Name)

                Else
                    oVariable = DirectCast(oRefVariable, SolidEdgeFramework_VALRETIA.variable)

                    getVariableValue = oVariable.Value

                    ' A negative value is always invalid. Its own comment is passed back so that
                    ' the caller's message can show it.
                    If getVariableValue < 0 Then
                        sSourceComment = oVariable.GetComment
                        VarStatus = VariableReturnStatus.InvalidValue
                        _ColErrorFiles.Add(sSourceComment & MyNls.GetNLString("Messages.ErrVariableValue", iMsg, sVarName, getVariableValue.ToString, oDocument.Name), oDocument.Name)
                    Else
                        If sValidComment = "" Then
                            VarStatus = VariableReturnStatus.ValidValue
                        Else
                            sComment = oVariable.GetComment
                            If (sComment = sValidComment) Then
                                VarStatus = VariableReturnStatus.ValidValue
                            Else
                                VarStatus = VariableReturnStatus.InvalidValue
                            End If
                        End If
                        g_Logging.WriteLog(2, "Get Assembly Variable (" & oDocument.Name & "), " & sVarName & ": " & getVariableValue & " / " & VarStatus.ToString)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' Released after the Try so that both the success and the exception paths drop the COM
        ' references.
        ReleaseCOM(oRefVariable)
        ReleaseCOM(oVariables)
        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Sets the comment of an existing variable. A missing or untranslatable variable, or any
    ''' exception, is ignored.
    ''' </summary>
    Private Sub SetVariableComment(ByVal oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal sVarName As String, ByVal sComment As String)
        Dim oVariables As SolidEdgeFramework_VALRETIA.Variables = Nothing
        Dim oRefVariable As Object = Nothing
        Dim oVariable As SolidEdgeFramework_VALRETIA.variable
        g_Logging.IndentLog()

        g_Logging.LoggingModule = "ASM "

        Try
            If SEVariables.bTestVariableExists(oDocument, sVarName) Then

                oVariables = TryCast(oDocument.Variables, SolidEdgeFramework_VALRETIA.Variables)
                oRefVariable = oVariables.Translate(sVarName)


                If oRefVariable Is Nothing Then
                Else
                    oVariable = DirectCast(oRefVariable, SolidEdgeFramework_VALRETIA.variable)
                    oVariable.SetComment(sComment)
                    g_Logging.WriteLog(2, "Change Variable Comment (" & oDocument.Name & "), " & sVarName & ": " & sComment)
                End If
            End If
        Catch ex As Exception

        End Try
        ReleaseCOM(oRefVariable)
        ReleaseCOM(oVariables)
        g_Logging.UnindentLog()
    End Sub


    ''' <summary>
    ''' Returns True only when a skip property name is configured and the part's custom property has
    ''' exactly the configured value. Both configured strings were trimmed in GetConfiguration, but
    ''' the part's value is not. For example, property X configured with value Y skips parts whose X
    ''' is Y.
    ''' </summary>
    Private Function SkipThisPart(ByVal oDocument As Object) As Boolean
        Dim sValue As String
        If _SkipParProp = "" Then
            Return False
        Else
            sValue = SEProperties.GetDocCustomProperty(oDocument, _SkipParProp)
            If sValue = _SkipParPropValue Then
                g_Logging.WriteLog(4, "skip: " & sValue)

                Return True
            Else
                Return False
            End If
        End If

    End Function

End Module
