' Publishes sheet-metal values of a Solid Edge document as document variables and as split
' value/unit file properties. GetConfiguration must run first: it fills the module-level
' VarSplitElement descriptors and formula strings from the program options, and
' SetSheetMetalAttributes reads that shared state on every call. SetSheetMetalAttributes sorts out
' the document's bodies, reads thickness and bend radius from existing variables, measures the
' flat pattern through GetSheetMetalPropsFromFlat, writes variables and formulas, and then writes
' split properties when g_SplitValues is set. The flat measurement goes from
' GetSheetMetalPropsFromFlat to the GetSheetMetalProps overload for the document kind, which takes
' the bend table count, and then to GetFlatProps for cut size, outline length and longest fold
' edge.
Imports System.Runtime.InteropServices

Module SE_SheetMetal
    '--------------------------------------------------------------------------------------------------------------------------------
    Private _ThicknessPublish As New VarSplitElement
    Private _BendRadiusPublish As New VarSplitElement
    Private _FlatXPropertyPublish As New VarSplitElement
    Private _FlatYPropertyPublish As New VarSplitElement
    Private _BendsPublish As New VarSplitElement
    Private _MaxBendLengthPublish As New VarSplitElement
    Private _CutLengthPublish As New VarSplitElement
    Private _CutVelocityPublish As New VarSplitElement
    Private _CutTimePublish As New VarSplitElement
    ''' <summary>
    ''' Kept so SetSheetMetalAttributes can check EnableSheetMetalPublishFlatDimension again when it
    ''' writes the flat sizes.
    ''' </summary>
    Private _GConfig As MyProgramOptions
    ''' <summary>
    ''' Used as the title of every message box raised in this module.
    ''' </summary>
    Private _LocalToolName As String

    ''' <summary>
    ''' The formula strings are held apart from their elements because they are only written into a
    ''' variable whose formula is still empty.
    ''' </summary>
    Private _CutVelocityFormula As String
    Private _CutTimeFormula As String

    ''' <summary>
    ''' True only when both flat X and flat Y elements report PropertyEnabled. It decides whether
    ''' the flat is read at all and whether flat size properties are written or removed.
    ''' </summary>
    Private mbSplitFlatPropEnabled As Boolean
    '--------------------------------------------------------------------------------------------------------------------------------
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        ' Must be called before SetSheetMetalAttributes, and again whenever the options change,
        ' because every publish decision there reads the fields set here.
        Dim nRC As Integer

        _GConfig = MyConfig
        With _GConfig.GlobalConfigModel
            _LocalToolName = VALRETIATool.MyNls.GetNLString("VALRETIATool.ToolName", nRC)
            ' Prepare Flat Publish Properties
            _ThicknessPublish.VariableName = "MaterialThickness"
            ' Thickness and bend radius use fixed variable names, while the elements further down
            ' take their variable names from the configuration.
            _ThicknessPublish.VariablePublishName = .ThicknessPropertyName
            _ThicknessPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
            _ThicknessPublish.PropValName = .ThicknessPropertyNumberName
            _ThicknessPublish.PropUOMName = .ThicknessPropertyUnitName

            _BendRadiusPublish.VariableName = "BendRadius"
            _BendRadiusPublish.VariablePublishName = .BendRadiusPropertyName
            _BendRadiusPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
            _BendRadiusPublish.PropValName = .BendRadiusPropertyNumberName
            _BendRadiusPublish.PropUOMName = .BendRadiusPropertyUnitName

            If .EnableSheetMetalPublishFlatDimension Then
                ' The flat X/Y elements get only a variable name, a value property name and a unit
                ' type; no publish name or unit property name is set for them. When flat
                ' publishing is off they keep whatever state they already had.
                _FlatXPropertyPublish.VariableName = .FlatXPropertyName
                _FlatXPropertyPublish.PropValName = .FlatXPropertyNumberName
                _FlatXPropertyPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
                _FlatYPropertyPublish.VariableName = .FlatYPropertyName
                _FlatYPropertyPublish.PropValName = .FlatYPropertyNumberName
                _FlatYPropertyPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
            End If
            ' Worked out after the conditional block so that it reflects any flat names just
            ' assigned.
            mbSplitFlatPropEnabled = _FlatXPropertyPublish.PropertyEnabled And _FlatYPropertyPublish.PropertyEnabled

            '-------------------------------------
            ' Variables to publish and their properties

            _BendsPublish.VariableName = .BendsVariableName
            _BendsPublish.VariablePublishName = .BendsPropertyName
            ' The bend count is a scalar, so this element gets no unit property name.
            _BendsPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitScalar
            _BendsPublish.PropValName = .BendsPropertyNumberName

            _MaxBendLengthPublish.VariableName = .MaxBendLengthVariableName
            _MaxBendLengthPublish.VariablePublishName = .MaxBendLengthPropertyName
            _MaxBendLengthPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
            _MaxBendLengthPublish.PropValName = .MaxBendLengthPropertyNumberName
            _MaxBendLengthPublish.PropUOMName = .MaxBendLengthPropertyUnitName

            _CutLengthPublish.VariableName = .CutLengthVariableName
            _CutLengthPublish.VariablePublishName = .CutLengthPropertyName
            _CutLengthPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitDistance
            _CutLengthPublish.PropValName = .CutLengthPropertyNumberName
            _CutLengthPublish.PropUOMName = .CutLengthPropertyUnitName

            ' Stored for SetSheetMetalAttributes, which writes it into the cut velocity variable
            ' only when that variable has no formula yet.
            _CutVelocityFormula = .CutVelocityFormula
            _CutVelocityPublish.VariableName = .CutVelocityVariableName
            _CutVelocityPublish.VariablePublishName = .CutVelocityPropertyName
            _CutVelocityPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitVelocity
            _CutVelocityPublish.PropValName = .CutVelocityPropertyNumberName
            _CutVelocityPublish.PropUOMName = .CutVelocityPropertyUnitName

            _CutTimeFormula = .CutTimeFormula
            _CutTimePublish.VariableName = .CutTimeVariableName
            _CutTimePublish.VariablePublishName = .CutTimePropertyName
            _CutTimePublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitTime
            _CutTimePublish.PropValName = .CutTimePropertyNumberName
            _CutTimePublish.PropUOMName = .CutTimePropertyUnitName

            ' This block only logs. All elements above are configured whether sheet metal is
            ' enabled or not.
            If _GConfig.GlobalConfigMain.EnableSheetMetal Then
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "::Sheet Metal:: ON")
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Thickness Unit: " & .ThicknessUnit)
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Thickness      : " & _ThicknessPublish.ToString)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Bend Radius    : " & _BendRadiusPublish.ToString)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Flat max x dim : " & _FlatXPropertyPublish.ToString)
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Flat max y dim : " & _FlatYPropertyPublish.ToString)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Numb. of bends : " & _BendsPublish.ToString)
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Max bend length: " & _MaxBendLengthPublish.ToString)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Cut length     : " & _CutLengthPublish.ToString)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Cut velocity   : " & _CutVelocityPublish.ToString)
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Cut velocity formula : " & _CutVelocityFormula)

                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Cut time       : " & _CutTimePublish.ToString)
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "Cut time formula : " & _CutTimeFormula)

            Else
                g_Logging.WriteLog("CONF", LogManager.LogLevelConstants.Minimal, "::Sheet Metal:: OFF")
            End If
        End With
    End Sub
    '------------------------------------------------------------------------------
    Public Function SetSheetMetalAttributes(oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ForceRecalculation As Boolean) As Boolean
        ' Returns True when at least one enabled publish step touched the document, and False when
        ' nothing changed, the body layout is not handled, or no step ran. FlatExists tracks
        ' whether flat sizes are valid, and CalculateBending tracks whether thickness, radius,
        ' bend and formula values apply.
        Dim FlatExists As Boolean 'false

        Dim IsDocModified As Boolean
        Dim IsFlatModuleActive As Boolean
        Dim IsDesignModuleActive As Boolean

        Dim MBConstrCount As Integer
        Dim MBSheetMetalCount As Integer
        Dim MBFlatSheetMetalCount As Integer
        Dim MBPartCount As Integer

        Dim CutVelocityVarFound As Boolean

        Dim BendCount As Integer
        Dim CutLength As Double
        Dim dThickness As Double
        Dim dRadius As Double

        Dim dFlatXDim As Double
        Dim dFlatYDim As Double

        Dim dMaxBendLength As Double

        Dim oVar As SolidEdgeFramework_VALRETIA.variable
        Dim oUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure = Nothing

        Dim CutLengthVarFound As Boolean
        Dim CalculateBending As Boolean

        Dim oDim As SolidEdgeFrameworkSupport_VALRETIA.Dimension

        Dim NlsId As Integer
        Dim FoundSplitFileProperties As Boolean = False

        oVar = Nothing
        oDim = Nothing
        CutLengthVarFound = False
        CutVelocityVarFound = False

        ' Every return path below is paired with an UnindentLog, so the log indentation stays
        ' balanced however the method ends.
        g_Logging.IndentLog()

        g_Logging.LoggingModule = "PSM "
        ' Without a geometry change or ForceRecalculation the whole body is skipped and the method
        ' logs and returns False.
        IsDocModified = Tool_Commons.IsDocumentGeoChanged(oDoc)

        If (ForceRecalculation Or IsDocModified) Then
            'If true then read the current properties from the solid edge document
            '--------------------------------------------------------------------
            Multibody.IsMultiBody(oDoc, MBPartCount, MBSheetMetalCount, MBConstrCount, MBFlatSheetMetalCount, IsDesignModuleActive)
            ' The flat module counts as active once at least one flat sheet-metal body exists.
            IsFlatModuleActive = (MBFlatSheetMetalCount > 0)

            ' With the design module active, exactly one sheet-metal body is required. More than
            ' one raises a modal message and returns False, and none just logs and returns False.
            If IsDesignModuleActive Then

                ' Example: counts of 1 sheet-metal body take this branch; a count of 2 takes the
                ' ElseIf with the message box.
                If MBSheetMetalCount = 1 Then
                    g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Detailed, "Begin SheetMetal properties: " & oDoc.Name)
                    FlatExists = True

                    CalculateBending = True
                ElseIf MBSheetMetalCount > 0 Then
                    g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Minimal, "More than one Sheet Model, no flat calculation: " & oDoc.Name)
                    MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgPSMMultiBody", NlsId) + vbCrLf + oDoc.Name, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal, _LocalToolName)
                    FlatExists = False
                    g_Logging.UnindentLog()
                    Return False
                Else
                    g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Minimal, "Design Model not active, no flat calculation: " & oDoc.Name)
                    g_Logging.UnindentLog()
                    Return False
                End If
            ElseIf IsFlatModuleActive Then
                ' In the flat module, sheet-metal bodies enable the bend values, while plain part
                ' bodies only allow flat sizes and cut length. If neither count is positive,
                ' FlatExists is still set and CalculateBending stays False.
                If MBSheetMetalCount > 0 Then
                    g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Detailed, "Begin SheetMetal properties: " & oDoc.Name)
                    CalculateBending = True
                ElseIf MBPartCount > 0 Then
                    g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Detailed, "Begin Flattened properties: " & oDoc.Name)
                    CalculateBending = False
                End If
                FlatExists = True
            Else
                g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Detailed, "Design Model not active, no flat calculation: " & oDoc.Name)
                g_Logging.UnindentLog()
                Return False
            End If

            ' The flat is read only if bends, cut length, max bend length or the flat size is
            ' wanted. If none is enabled, FlatExists stays True and the flat sizes stay 0.
            If FlatExists Then
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Detailed, "Begin SheetMetal properties: " & oDoc.Name)

                ' The flat is read only if bends, cut length, max bend length or the flat size is
                ' wanted. If none is enabled, FlatExists stays True and the flat sizes stay 0.
                If _BendsPublish.VariableEnabled Or _BendsPublish.PropertyEnabled Or
                    _CutLengthPublish.VariableEnabled Or _CutLengthPublish.PropertyEnabled Or
                    _MaxBendLengthPublish.VariableEnabled Or _MaxBendLengthPublish.PropertyEnabled Or
                    mbSplitFlatPropEnabled Then
                    ' FlatExists is replaced by the measurement result, so a failed read clears
                    ' every later step gated on it.
                    FlatExists = GetSheetMetalPropsFromFlat(oDoc, dFlatXDim, dFlatYDim, BendCount, CutLength, dMaxBendLength)
                End If
            End If

            g_Logging.WriteLog(LogManager.LogLevelConstants.Low, "FlatExists:      " + FlatExists.ToString)
            If FlatExists Then
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Flat Dim X/Y:    " + dFlatXDim.ToString + "/" + dFlatYDim.ToString)
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Bend Count:      " + BendCount.ToString)
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Cut Length:      " + CutLength.ToString)
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Max Bend Length: " + dMaxBendLength.ToString)
            Else
                g_Logging.WriteLog(LogManager.LogLevelConstants.Minimal, "No Values for Bend Count, Cut Length, Max Bend Length")
            End If

            ' Thickness and bend radius are only read when bend values apply; otherwise both stay
            ' 0.
            If CalculateBending Then
                g_Logging.IndentLog()
                g_Logging.WriteLog(LogManager.LogLevelConstants.High, "Use existing variables ")
                Try
                    ' These lookups pass an empty description and False, unlike the publishing
                    ' calls further down, which pass a description and True.
                    oVar = Tool_Commons.ToolCreateVariable(oDoc, _ThicknessPublish, "", False)
                    If Not oVar Is Nothing Then
                        ' If no variable comes back, dThickness keeps its default of 0, and that 0
                        ' is what gets published as a property later.
                        dThickness = oVar.Value
                    End If
                    ' Each variable object is released before oVar is reused, so no COM reference
                    ' outlives its step.
                    ReleaseCOM(oVar)

                    ' FoundSplitFileProperties is raised here only when the thickness property is
                    ' enabled and the variable really exists in the document.
                    If _ThicknessPublish.PropertyEnabled And
                        VALRETIA.SolidEdge.Model.SEVariables.bTestVariableExists(oDoc, "MaterialThickness") Then
                        FoundSplitFileProperties = True
                        g_Logging.WriteLog(LogManager.LogLevelConstants.High, String.Format("Variable: {0}: {1}={2}  ", oDoc.Name, _ThicknessPublish.VariableName, dThickness.ToString))
                    End If

                    oVar = Tool_Commons.ToolCreateVariable(oDoc, _BendRadiusPublish, "", False)
                    If Not oVar Is Nothing Then
                        dRadius = oVar.Value
                    End If
                    ReleaseCOM(oVar)

                    ' The radius is counted as found under the same rule, but gated on
                    ' VariableEnabled of its element.
                    If _BendRadiusPublish.VariableEnabled And
                        VALRETIA.SolidEdge.Model.SEVariables.bTestVariableExists(oDoc, "BendRadius") Then
                        FoundSplitFileProperties = True
                        g_Logging.WriteLog(LogManager.LogLevelConstants.High, String.Format("Variable: {0}: {1}={2}  ", oDoc.Name, _BendRadiusPublish.VariableName, dRadius.ToString))
                    End If
                Catch ex As Exception
                    ' Nicht vorhanden
                End Try
                g_Logging.UnindentLog()

                g_Logging.WriteLog(LogManager.LogLevelConstants.Low, "existing Variables ")
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Thickness:     " + dThickness.ToString)
                g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Bend Radius:   " + dRadius.ToString)
                '-------------------------------------------------------------------------------------------------------------------------------------
            End If
            '-------------------------------------------------------------------------------------------------------------------------------------
            g_Logging.IndentLog()
            g_Logging.WriteLog(LogManager.LogLevelConstants.Low, "Save calculated variables ")
            ' The bend count variable is only written when bend values apply, so a flattened plain
            ' part body never gets one.
            If _BendsPublish.VariableEnabled And CalculateBending Then
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.High, "Variable: " & oDoc.Name & " Bends: " & BendCount.ToString)

                FoundSplitFileProperties = True
                oVar = Tool_Commons.ToolCreateVariable(oDoc, _BendsPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                If Not oVar Is Nothing Then
                    ' The value is assigned only when it differs from the stored one, so an
                    ' unchanged count is not written again.
                    If oVar.Value <> BendCount Then
                        oVar.Value = BendCount
                    End If
                End If
                ReleaseCOM(oVar)
            End If

            ' Same pattern as the bend count, using the longest fold edge measured in
            ' GetFlatProps.
            If _MaxBendLengthPublish.VariableEnabled And CalculateBending Then
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.High, "Variable: " & oDoc.Name & " Max bend length: " & dMaxBendLength.ToString)

                FoundSplitFileProperties = True
                oVar = Tool_Commons.ToolCreateVariable(oDoc, _MaxBendLengthPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                If Not oVar Is Nothing Then
                    If oVar.Value <> dMaxBendLength Then
                        oVar.Value = dMaxBendLength
                    End If
                End If
                ReleaseCOM(oVar)
            End If

            ' Cut length depends on FlatExists rather than CalculateBending, so flattened plain
            ' part bodies also get it.
            If _CutLengthPublish.VariableEnabled And FlatExists Then
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.High, "Variable: " & oDoc.Name & " Cut length: " & CutLength.ToString)

                FoundSplitFileProperties = True
                oVar = Tool_Commons.ToolCreateVariable(oDoc, _CutLengthPublish, "VALRETIA AdvPropPublisher, published this variable", True)

                If Not oVar Is Nothing Then
                    ' CutLengthVarFound records that the variable object exists, which the cut
                    ' time formula below needs as an input.
                    CutLengthVarFound = True
                    If oVar.Value <> CutLength Then
                        oVar.Value = CutLength
                    End If
                End If
                ReleaseCOM(oVar)
            End If
            '-------------------------------------------------------------------------------------------------------------------------------------
            If CalculateBending Then
                g_Logging.WriteLog(LogManager.LogLevelConstants.Low, "Get variables with formula ")

                ' The cut velocity variable is created if needed and given the configured formula
                ' only while its formula is empty, so a formula already in the document is kept.
                If _CutVelocityPublish.VariableEnabled Then
                    g_Logging.WriteLog(LogManager.LogLevelConstants.High, "Variable: " & oDoc.Name & " Cut Velocity Formula: " & _CutVelocityFormula)

                    FoundSplitFileProperties = True
                    oVar = Tool_Commons.ToolCreateVariable(oDoc, _CutVelocityPublish, "VALRETIA AdvPropPublisher, published this variable", True)
                    If Not oVar Is Nothing Then
                        Try
                            Dim txtValue As String = "" ' Leerer Vertreter
                            ' Set before the formula is touched, so it stays True even when the
                            ' formula fails and falls back to 1.0 in the Catch.
                            CutVelocityVarFound = True

                            If oVar.Formula = "" Then
                                oVar.Formula = _CutVelocityFormula
                                ' The value is read right after the formula is assigned, so a
                                ' failure in either step lands in the Catch.
                                oVar.GetValue(txtValue)
                            End If
                        Catch ex As Exception
                            MsgBox("Fehler in der Formel für " & oVar.Name & " : " & _CutVelocityFormula)
                            oVar.Formula = "1.0"
                        End Try
                    End If
                    ReleaseCOM(oVar)
                    oVar = Nothing
                End If

                ' Cut time is only written when both the velocity and the cut length variables
                ' were obtained, because its formula is built from those values.
                If _CutTimePublish.VariableEnabled And CutVelocityVarFound And CutLengthVarFound Then
                    FoundSplitFileProperties = True
                    g_Logging.WriteLog(LogManager.LogLevelConstants.High, "Variable: " & oDoc.Name & " Cut Time Formula: " & _CutTimeFormula)

                    oVar = Tool_Commons.ToolCreateVariable(oDoc, _CutTimePublish, "VALRETIA AdvPropPublisher, published this variable", True)
                    If Not oVar Is Nothing Then
                        Try
                            If oVar.Formula = "" Then
                                oVar.Formula = _CutTimeFormula
                            End If
                        Catch ex As Exception
                            MsgBox("Fehler in der Formel für " & oVar.Name & " : " & _CutTimeFormula)
                        End Try
                    End If
                    ReleaseCOM(oVar)
                End If
            End If
            g_Logging.UnindentLog()
            '-------------------------------------------------------------------------------------------------------------------------------------
            If g_SplitValues Then
                g_Logging.IndentLog()
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Low, "Save Splits to properties")
                ' One UnitsOfMeasure object serves every split call below and is released at the
                ' end of this block.
                oUOM = oDoc.UnitsOfMeasure
                '-------------------------------------------------------------------------------------
                ' MaterialThickness Value->Property
                If _ThicknessPublish.PropertyEnabled And CalculateBending Then
                    FoundSplitFileProperties = True
                    SplitValueProperties.SetSplitUnitProperties(_ThicknessPublish, dThickness, oDoc, oUOM, g_UseSolidEdgeUnits, 1)
                End If
                ' Bend Radius
                If _BendRadiusPublish.PropertyEnabled And CalculateBending Then
                    ' Unlike the neighbouring blocks, this one leaves FoundSplitFileProperties
                    ' unchanged.
                    SplitValueProperties.SetSplitUnitProperties(_BendRadiusPublish, dRadius, oDoc, oUOM, g_UseSolidEdgeUnits, 1)
                End If
                ' Flat Dimension
                If mbSplitFlatPropEnabled Then
                    FoundSplitFileProperties = True

                    ' When flat size publishing is off or the flat could not be measured, the flat
                    ' X/Y properties are removed so no earlier values remain.
                    If _GConfig.GlobalConfigModel.EnableSheetMetalPublishFlatDimension And FlatExists Then
                        SplitValueProperties.SetSplitUnitProperties(_FlatXPropertyPublish, dFlatXDim, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                        SplitValueProperties.SetSplitUnitProperties(_FlatYPropertyPublish, dFlatYDim, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                    Else
                        SplitValueProperties.RemoveSplitProperties(_FlatXPropertyPublish, oDoc)
                        SplitValueProperties.RemoveSplitProperties(_FlatYPropertyPublish, oDoc)
                    End If
                End If
                '-----------------------------------------------------------------------------------------------------------
                ' NumberOfBends Value->Property
                If _BendsPublish.PropertyEnabled And CalculateBending Then
                    FoundSplitFileProperties = True
                    ' The integer bend count is widened to Double for the shared split routine.
                    SplitValueProperties.SetSplitUnitProperties(_BendsPublish, BendCount, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                End If
                '-----------------------------------------------------------------------------------------------------------------------------
                If _MaxBendLengthPublish.PropertyEnabled And CalculateBending Then
                    FoundSplitFileProperties = True
                    SplitValueProperties.SetSplitUnitProperties(_MaxBendLengthPublish, dMaxBendLength, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                End If
                '-----------------------------------------------------------------------------------------------------------------------------
                If _CutLengthPublish.PropertyEnabled And FlatExists Then
                    FoundSplitFileProperties = True
                    SplitValueProperties.SetSplitUnitProperties(_CutLengthPublish, CutLength, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                End If
                '-----------------------------------------------------------------------------------
                ' Cut Velocity->Property
                If _CutVelocityPublish.PropertyEnabled And CutVelocityVarFound And CalculateBending Then
                    FoundSplitFileProperties = True
                    Try
                        ' If Translate yields nothing, TryCast gives Nothing, reading Value
                        ' throws, and the Catch removes the split properties instead.
                        oVar = TryCast(CType(oDoc.Variables, SolidEdgeFramework_VALRETIA.Variables).Translate(_CutVelocityPublish.VariableRealName), SolidEdgeFramework_VALRETIA.variable)
                        g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Cut Velocity: " & oVar.Value.ToString)
                        SplitValueProperties.SetSplitUnitProperties(_CutVelocityPublish, oVar.Value, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                        ReleaseCOM(oVar)
                        oVar = Nothing
                    Catch ex As Exception
                        'Splitvalues formula conversion error.
                        SplitValueProperties.RemoveSplitProperties(_CutVelocityPublish, oDoc)
                    End Try
                End If
                '-------------------------------------------------------------------------------------

                ' Cut Time->Property
                If _CutTimePublish.PropertyEnabled And CutLengthVarFound And CutVelocityVarFound And CalculateBending Then
                    FoundSplitFileProperties = True
                    Try
                        ' This oVar is not released inside the block; the ReleaseCOM after the
                        ' split phase releases whatever oVar last held.
                        oVar = TryCast(CType(oDoc.Variables, SolidEdgeFramework_VALRETIA.Variables).Translate(_CutTimePublish.VariableRealName), SolidEdgeFramework_VALRETIA.variable)
                        g_Logging.WriteLog(LogManager.LogLevelConstants.Detailed, "Cut Time: " & oVar.Value.ToString)
                        SplitValueProperties.SetSplitUnitProperties(_CutTimePublish, oVar.Value, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                    Catch ex As Exception
                        'Splitvalues formula conversion error.
                        SplitValueProperties.RemoveSplitProperties(_CutTimePublish, oDoc)
                    End Try
                End If
                '-----------------------------------------------------------------------------------------------------------------------------
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Low, "End Save Splits to properties")
                g_Logging.UnindentLog()
                '-----------------------------------------------------------------------------------------------------------------------------
                ReleaseCOM(oUOM)
            End If

            ' oDim is never assigned in this method, so its release works on Nothing.
            ReleaseCOM(oVar)
            ReleaseCOM(oDim)
            g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Detailed, "End SheetMetal properties")
            g_Logging.UnindentLog()
            Return FoundSplitFileProperties
        Else
            g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Low, "SheetMetal no changes: " & oDoc.Name)
            g_Logging.UnindentLog()
        End If

        ' Reached only through the unchanged-document branch.
        Return False
     End Function

    '------------------------------------------------------------------------------
    Private Function GetSheetMetalPropsFromFlat(oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double,
                                                ByRef MaxBendLength As Double) As Boolean
        ' All outputs are zeroed first, so every False return leaves CutX, CutY, bend count, cut
        ' length and max bend length at 0.
        Dim flatModel As SolidEdgePart_VALRETIA.FlatPatternModel
        CutX = 0
        CutY = 0
        MaxBendLength = 0
        CutLength = 0
        BendCount = 0

        If oDoc Is Nothing Then
            Return False
        End If
        ' Without a flat pattern model nothing can be measured, so the method returns False before
        ' looking at the document type.
        flatModel = Multibody.GetSheetMeltalFlatModel(oDoc)

        If flatModel Is Nothing Then
            Return False
        End If

        ' Part and synchronous part documents take the PartDocument overload; sheet-metal
        ' documents take the SheetMetalDocument overload. Any other type returns False.
        If oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
            Dim oPartDoc As SolidEdgePart_VALRETIA.PartDocument = TryCast(oDoc, SolidEdgePart_VALRETIA.PartDocument)
            Return GetSheetMetalProps(oPartDoc, flatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)
        ElseIf oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Dim oSheetMetalDoc As SolidEdgePart_VALRETIA.SheetMetalDocument = TryCast(oDoc, SolidEdgePart_VALRETIA.SheetMetalDocument)
            Return GetSheetMetalProps(oSheetMetalDoc, flatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)
        End If

        Return False
    End Function
    '------------------------------------------------------------------------------
    Private Function GetSheetMetalProps(ByRef oDoc As SolidEdgePart_VALRETIA.PartDocument, FlatModel As SolidEdgePart_VALRETIA.FlatPatternModel, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double,
                                        ByRef MaxBendLength As Double) As Boolean

        ' The bend table count is taken first and then handed to GetFlatProps as the upper value
        ' it checks against the fold edges.
        Dim oBendTable As SolidEdgePart_VALRETIA.BendTable = Nothing
        Dim FlatExist As Boolean = False

        If oDoc Is Nothing Then
            Return False
        End If

        If oDoc.Models.Count = 0 Then
            g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Detailed, "No Model found")
            Return False
        End If

        ' Any failure reading the bend table returns False, and the Finally still releases the
        ' table on that path.
        Try
            oBendTable = oDoc.BendTable
            BendCount = oBendTable.BendCount
        Catch ex As Exception
            g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Minimal, "No Bend Table found, bend count from flat pattern might be to high")
            Return False
        Finally
            ReleaseCOM(oBendTable)
        End Try

        ' The flat model is checked again here, and a missing one gives False.
        If FlatModel Is Nothing Then
            g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Detailed, "No Flat Pattern Model found")
        Else
            Return GetFlatProps(FlatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)
        End If
        Return False
    End Function

    '------------------------------------------------------------------------------
    Private Function GetSheetMetalProps(ByRef oDoc As SolidEdgePart_VALRETIA.SheetMetalDocument, FlatModel As SolidEdgePart_VALRETIA.FlatPatternModel, ByRef CutX As Double, ByRef CutY As Double, ByRef BendCount As Integer, ByRef CutLength As Double,
                                        ByRef MaxBendLength As Double) As Boolean

        ' Same steps as the PartDocument overload, for sheet-metal documents.
        Dim oBendTable As SolidEdgePart_VALRETIA.BendTable = Nothing
        Dim FlatExist As Boolean = False

        If oDoc.Models.Count = 0 Then
            g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Detailed, "No Model found")
            Return False
        End If

        ' A missing bend table ends the measurement with False; the flat sizes stay at the zeros
        ' set by the caller.
        Try
            oBendTable = oDoc.BendTable
            BendCount = oBendTable.BendCount
        Catch ex As Exception
            g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Minimal, "No Bend Table found, bend count from flat pattern might be to high")
            Return False
        Finally
            ReleaseCOM(oBendTable)
        End Try

        If FlatModel Is Nothing Then
            g_Logging.WriteLog("PAR ", LogManager.LogLevelConstants.Detailed, "No Flat Pattern Model found")
        Else
            Return GetFlatProps(FlatModel, CutX, CutY, BendCount, CutLength, MaxBendLength)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Measures the flat pattern and returns True only when faces and outline edges were found and
    ''' every step ran. nBendCount is ByRef and may be lowered here, and the lower value flows back
    ''' to the caller's BendCount.
    ''' </summary>
    Private Function GetFlatProps(
        oModel As SolidEdgePart_VALRETIA.FlatPatternModel,
        ByRef CutX As Double, ByRef CutY As Double,
        ByRef nBendCount As Integer,
        ByRef CutLength As Double, ByRef MaxBendLength As Double) As Boolean

        Dim BodyFlat As SolidEdgeGeometry_VALRETIA.Body

        ' The lists are declared outside the Try so the release loops after it can reach every COM
        ' object gathered before a failure.
        Dim PlanarFaces_Z As List(Of SolidEdgeGeometry_VALRETIA.Face) = Nothing
        Dim FoldEdges As List(Of SolidEdgeGeometry_VALRETIA.Edge) = Nothing
        Dim OutlineEdges As List(Of SolidEdgeGeometry_VALRETIA.Edge) = Nothing
        Dim NlsId As Integer
        Dim FlatMeasured As Boolean = False

        MaxBendLength = 0
        CutLength = 0

        ' Any exception in this block is swallowed. Values set before the failure are kept, and
        ' the method returns False, as it does when the flat has no faces or outline.
        Try
            ' The model is updated before the cut size is read, so the size follows the current
            ' geometry.
            oModel.Update()
            ' CutX and CutY are filled here, so the early exits below still leave them set.
            oModel.GetCutSize(CutX, CutY)
            BodyFlat = TryCast(oModel.Body, SolidEdgeGeometry_VALRETIA.Body)

            PlanarFaces_Z = GetPlanarFacesWithZNormal(BodyFlat)
            If PlanarFaces_Z.Count = 0 Then
                Exit Try
            End If

            ' GetFoldAndOutlineEdges fills both lists from the faces found above; an empty outline
            ' ends the measurement.
            GetFoldAndOutlineEdges(PlanarFaces_Z, FoldEdges, OutlineEdges)
            If OutlineEdges.Count = 0 Then
                Exit Try
            End If

            ' The code counts two fold edges per bend. Example: 7 fold edges give 7 / 2 = 3.5
            ' against a table count of 4, so the message shows 7 \ 2 = 3 and nBendCount becomes 3.
            ' With a table count of 3, 3.5 is not less and 3 is kept.
            If (FoldEdges.Count / 2) < nBendCount Then
                g_Logging.WriteLog("PSM ", LogManager.LogLevelConstants.Minimal, String.Format("Bend count from flat pattern {0} is less than from bend table {1}", FoldEdges.Count / 2, nBendCount))
                MsgBox(VALRETIATool.MyNls.GetNLString("Messages.MsgPSMWrongBendCount", NlsId, (FoldEdges.Count \ 2).ToString(), nBendCount.ToString()), MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal, _LocalToolName)

                nBendCount = FoldEdges.Count \ 2
            End If

            ' The longest fold edge gives the max bend length, and the summed outline edges give
            ' the cut length.
            MaxBendLength = GetMaximalLength(FoldEdges)
            CutLength = GetTotalLength(OutlineEdges)
            FlatMeasured = True
        Catch ex As Exception
        End Try

        ' Every face and edge object is released whether the measurement finished, exited early or
        ' threw.
        If PlanarFaces_Z IsNot Nothing Then
            For Each gFace As SolidEdgeGeometry_VALRETIA.Face In PlanarFaces_Z
                ReleaseCOM(gFace)
                gFace = Nothing
            Next
        End If
        If OutlineEdges IsNot Nothing Then
            For Each gOutline As SolidEdgeGeometry_VALRETIA.Edge In OutlineEdges
                ReleaseCOM(gOutline)
                gOutline = Nothing
            Next
        End If
        If FoldEdges IsNot Nothing Then
            For Each gBend As SolidEdgeGeometry_VALRETIA.Edge In FoldEdges
                ReleaseCOM(gBend)
                gBend = Nothing
            Next
        End If

        ' False whenever the Try was left before its last step, even if CutX and CutY were already
        ' filled.
        Return FlatMeasured
    End Function
End Module
'Namespace PropPublisher
