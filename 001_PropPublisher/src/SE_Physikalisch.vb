' Computes mass, volume and surface area of Solid Edge part and sheet-metal documents, then
' publishes them as document variables and, when split values are on, as value and unit
' properties. GetConfiguration has to run first, because it fills the three publish descriptors
' and the surface-variable switches that every later publishing step reads from the module fields.
' The two part entry points only wrap logging around SetPartDocPhysicalAttributes. That function
' decides whether to recalculate, gets values from GetModelPhysicalProps and writes them out.
' GetModelPhysicalProps takes user-defined values, stored model values or a fresh computation on
' the first design model. Separate helpers return assembly values and body surface area to their
' callers without publishing anything.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeGeometry_VALRETIA

Imports VALRETIA
Imports VALRETIA.SolidEdge.Model

Module SE_Physikalisch

    ' Physical publish variables
    Dim _MassPublish As New VarSplitElement
    Dim _VolumePublish As New VarSplitElement
    Dim _SurfacePublish As New VarSplitElement

    ''' <summary>
    ''' Options kept by GetConfiguration; its model and main sections supply every name and switch
    ''' used in this module.
    ''' </summary>
    Private _GConfig As MyProgramOptions

    ''' <summary>
    ''' Name of an extra area variable written in place of the standard surface variable when
    ''' _SurfaceVarEnabled is set; becomes ERROR when it clashes with Surface_Area.
    ''' </summary>
    Private _ToolSurfaceVarName As String
    ''' <summary>
    ''' True only when assemblies are enabled in the main config and SumSurfaceMode is above zero; a
    ''' surface tool variable is possible only then.
    ''' </summary>
    Private _AsmSurfaceSumEnabled As Boolean
    ''' <summary>
    ''' Chooses the tool-variable branch in SetPartDocPhysicalAttributes; set only by
    ''' GetConfiguration, and only while assembly surface summing is on.
    ''' </summary>
    Private _SurfaceVarEnabled As Boolean


    ''' <summary>
    ''' Fills each descriptor with its internal variable name, configured publish name, unit type,
    ''' and value and unit property names. Any later call replaces all of these fields, so the last
    ''' configuration passed in wins.
    ''' </summary>
    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        _GConfig = MyConfig
        With _GConfig.GlobalConfigModel
            ' Analyse Einstellungen
            _AsmSurfaceSumEnabled = (_GConfig.GlobalConfigMain.EnableAssembly And (.SumSurfaceMode > 0))

            ' Physikax. Variablen
            _MassPublish.VariableName = "Mass"
            _MassPublish.VariablePublishName = .MassPropertyName
            _MassPublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitMass

            _VolumePublish.VariableName = "Volume"
            _VolumePublish.VariablePublishName = .VolumePropertyName
            _VolumePublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitVolume

            _SurfacePublish.VariableName = "Surface_Area"
            _SurfacePublish.VariablePublishName = .SurfacePropertyName
            _SurfacePublish.UnitType = SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitArea

            ' Trimming makes a whitespace-only name count as empty, which keeps the tool variable
            ' disabled at the check below.
            _ToolSurfaceVarName = .SurfaceVariableName.Trim

            _SurfaceVarEnabled = False
            If _AsmSurfaceSumEnabled Then
                ' Surface_Area is already the internal name of the standard surface descriptor, so
                ' the tool variable may not reuse it; the user is warned, the name becomes ERROR
                ' and _SurfaceVarEnabled stays False, so the standard surface variable is used.
                If _ToolSurfaceVarName = "Surface_Area" Then
                    MsgBox("Error in config file: Value of SurfaceVariableName can NOT be """ & _ToolSurfaceVarName & """")
                    _ToolSurfaceVarName = "ERROR"
                Else
                    _SurfaceVarEnabled = (_ToolSurfaceVarName <> "")
                End If
            End If

            _MassPublish.PropValName = .MassPropertyNumberName
            _MassPublish.PropUOMName = .MassPropertyUnitName

            _VolumePublish.PropValName = .VolumePropertyNumberName
            _VolumePublish.PropUOMName = .VolumePropertyUnitName

            _SurfacePublish.PropValName = .SurfacePropertyNumberName
            _SurfacePublish.PropUOMName = .SurfacePropertyUnitName

            ' Config Logging
            If _GConfig.GlobalConfigMain.EnablePhysical Then
                g_Logging.WriteLog("CONF", 0, 0, "::PhysicalProps:: ON")
                g_Logging.WriteLog("CONF", 0, 0, "Mass   : " & _MassPublish.ToString)
                g_Logging.WriteLog("CONF", 0, 0, "Volume : " & _VolumePublish.ToString)
                ' With surface summing the log shows the tool variable name together with the
                ' publish, value-property and unit-property names of the surface descriptor.
                If _AsmSurfaceSumEnabled Then
                    g_Logging.WriteLog("CONF", 0, 0, "Surface: V(tool):<" & _ToolSurfaceVarName & "> VP:<" & _SurfacePublish.VariablePublishName & "> PN:<" & _SurfacePublish.PropValName & "> PU:<" & _SurfacePublish.PropUOMName & ">")
                Else
                    g_Logging.WriteLog("CONF", 0, 0, "Surface: " & _SurfacePublish.ToString)
                End If
            Else
                g_Logging.WriteLog("CONF", 0, 0, "::PhysicalProps:: OFF")
            End If
        End With
    End Sub

#Region "Part"
    ''' <summary>
    ''' Indents the log and tags it with PHYS, forwards the part as a generic document to
    ''' SetPartDocPhysicalAttributes and returns its result. If the cast yields Nothing, that result
    ''' is False.
    ''' </summary>
    Public Function SetPartPhysicalAttributes(ByVal oDoc As PartDocument, ByVal ForceRecalculation As Boolean) As Boolean
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        g_Logging.WriteLog(2, "Begin set physical properties (Part)")

        SetPartPhysicalAttributes = SetPartDocPhysicalAttributes(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), ForceRecalculation)

        g_Logging.WriteLog(2, "End set physical properties (Part)")
        g_Logging.UnindentLog()
    End Function

    ''' <summary>
    ''' Sheet-metal twin of the part overload, with the same delegation and return value; only the
    ''' log text differs.
    ''' </summary>
    Public Function SetPartPhysicalAttributes(ByVal oDoc As SheetMetalDocument, ByVal ForceRecalculation As Boolean) As Boolean
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        g_Logging.WriteLog(2, "Begin set physical properties (SheetMetal)")

        SetPartPhysicalAttributes = SetPartDocPhysicalAttributes(TryCast(oDoc, SolidEdgeFramework_VALRETIA.SolidEdgeDocument), ForceRecalculation)

        g_Logging.WriteLog(2, "End set physical properties (SheetMetal)")
        g_Logging.UnindentLog()
    End Function
#End Region

#Region "Assembly"
    ''' <summary>
    ''' Zeroes the three outputs and then fills them from the assembly's stored physical properties.
    ''' The return value is an error flag: True when the call reports bIsAsmProp set or
    ''' bPhysicalPropValid cleared, and False when the values can be used.
    ''' </summary>
    Public Function GetAssemblyPhysicalProps(ByVal oAsm As AssemblyDocument,
                                                  ByRef dMass As Double,
                                                  ByRef dVolume As Double,
                                                  ByRef dSurface As Double) As Boolean

        ' Get the inertia properties
        Dim CG As Array = Array.CreateInstance(GetType(Double), 3)
        Dim RadiusOfGyration As Array = Array.CreateInstance(GetType(Double), 3)
        Dim Inertia As Array = Array.CreateInstance(GetType(Double), 6)
        Dim PrincipalMoment As Array = Array.CreateInstance(GetType(Double), 3)
        Dim PrincipalDirection As Array = Array.CreateInstance(GetType(Double), 3)
        Dim CGPrecision As Array = Array.CreateInstance(GetType(Double), 3)

        Dim CGPoint As Array = Array.CreateInstance(GetType(Double), 3)
        Dim hCoordSys As Array = Array.CreateInstance(GetType(Double), 3)

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"

        dMass = 0.0
        dVolume = 0.0
        dSurface = 0.0
        Dim bErrorResult As Boolean = False
        Dim bPhysicalPropValid As Boolean = False
        Dim bIsAsmProp As Boolean

        ' Only mass, volume, surface and the two flags are used afterwards; the arrays merely
        ' receive the remaining inertia data.
        oAsm.PhysicalProperties.GetAssemblyPhysicalProperties(dMass, dVolume, dSurface, CG, RadiusOfGyration, Inertia, PrincipalMoment, PrincipalDirection, CGPrecision, CGPoint, hCoordSys, bIsAsmProp, bPhysicalPropValid)

        If (bIsAsmProp = True) Or (bPhysicalPropValid = False) Then
            bErrorResult = True
        End If
        ' The log reflects only the validity flag, so it can say OK while the function still
        ' returns True because bIsAsmProp is set.
        g_Logging.WriteLog(2, "Get Physical Props, Asm physical: " & IIf(bPhysicalPropValid, "OK", "nicht aktuell").ToString())

        g_Logging.UnindentLog()
        Return bErrorResult
    End Function

#End Region


#Region "Bodies"
    ''' <summary>
    ''' Sums the face areas of each closed shell of the body; a Nothing body gives 0. Under On Error
    ''' Resume Next a failing statement is skipped instead of thrown, so a face whose area cannot be
    ''' read adds nothing and the loop goes on.
    ''' </summary>
    Friend Function GetBodySurface(ByVal oBody As SolidEdgeGeometry_VALRETIA.Body, ByVal SourceFile As String) As Double
        Dim oFace As SolidEdgeGeometry_VALRETIA.Face = Nothing
        Dim oShell As SolidEdgeGeometry_VALRETIA.Shell = Nothing
        Dim dRet As Double
        On Error Resume Next
        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"
        If (oBody Is Nothing) Then
            GetBodySurface = 0.0
        Else
            dRet = 0.0
            For Each oShell In oBody.Shells
                ' Faces of open shells never reach the sum.
                If (oShell.IsClosed) Then
                    For Each oFace In oShell.Faces
                        dRet = dRet + oFace.Area
                    Next
                End If
            Next

            ' Releases the last face and shell references left by the loops; both are still
            ' Nothing when the body had no shells.
            ToolBase.ReleaseCOM(oFace)
            ToolBase.ReleaseCOM(oShell)
            GetBodySurface = dRet
        End If
        ' dRet starts at 0, so a Nothing body is logged with surface 0.
        g_Logging.WriteLog("PHYS", 2, "Get Body Physical Props(" & SourceFile & "), Body Surface: " & dRet)

        g_Logging.UnindentLog()
    End Function

#End Region

#Region "Comon physical"
    ''' <summary>
    ''' Reads the physical-properties status from part, synchronous part, sheet-metal or synchronous
    ''' sheet-metal documents; a Nothing document or any other type returns 0.
    ''' </summary>
    Private Function PartPhysicalStatus(ByVal oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As PhysicalPropertiesStatusConstants
        If (oDoc Is Nothing) Then
            Return 0
        ElseIf ((oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument)) Then
            Return DirectCast(oDoc, PartDocument).PhysicalPropertiesStatus
        ElseIf ((oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument)) Then
            Return DirectCast(oDoc, SheetMetalDocument).PhysicalPropertiesStatus
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the document's density parameter and sets Accuracy. Accuracy is also an input: only
    ''' when it lies outside (0, 1] is the document's accuracy parameter read. If it is already in
    ''' range, objAccuracy stays 0.0 and Accuracy ends as 0.99.
    ''' </summary>
    Private Function PartDensity(oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByRef Accuracy As Double) As Double
        Dim objAccuracy As Object
        Dim objDensity As Object

        If (oDoc Is Nothing) Then
            Accuracy = 0
            Return 0
        End If

        ' Preset so that a GetGlobalParameter call whose exception is swallowed still leaves
        ' numbers for CDbl below: density 0, and an accuracy that becomes 0.99.
        objAccuracy = 0.0#
        objDensity = 0.0#

        If ((oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument) Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument)) Then
            If Accuracy <= 0.0 Or Accuracy > 1.0 Then
                Try
                    DirectCast(oDoc, SolidEdgePart_VALRETIA.PartDocument).GetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igPartAccuracy, objAccuracy)
                Catch ex As Exception
                End Try
            End If
            Try
                DirectCast(oDoc, SolidEdgePart_VALRETIA.PartDocument).GetGlobalParameter(SolidEdgePart_VALRETIA.PartGlobalConstants.igPartDensity, objDensity)
            Catch ex As Exception
            End Try
        ElseIf ((oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument) Or (oDoc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument)) Then
            If Accuracy <= 0.0 Or Accuracy > 1.0 Then
                Try
                    DirectCast(oDoc, SolidEdgePart_VALRETIA.SheetMetalDocument).GetGlobalParameter(SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.igSheetMetalAccuracy, objAccuracy)
                Catch ex As Exception
                End Try
            End If
            Try
                DirectCast(oDoc, SolidEdgePart_VALRETIA.SheetMetalDocument).GetGlobalParameter(SolidEdgePart_VALRETIA.SheetMetalGlobalConstants.igSheetMetalDensity, objDensity)
            Catch ex As Exception
            End Try
        Else
            Accuracy = 0.0
            Return 0
        End If

        ' Example: a reported accuracy of 0.9 is kept, while 0 or 1.5 become 0.99.
        If (CDbl(objAccuracy) <= 0.0 Or CDbl(objAccuracy) > 1.0) Then
            Accuracy = 0.99
        Else
            Accuracy = CDbl(objAccuracy)
        End If

        Return CDbl(objDensity)
    End Function

    ''' <summary>
    ''' Publishes mass, volume and surface of a part or sheet-metal document. Returns False for
    ''' Nothing, for a skipped unchanged document, or when the calculation fails; even after a
    ''' failure the variables and properties are still written with the zeroed values.
    ''' </summary>
    Private Function SetPartDocPhysicalAttributes(oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByVal ForceRecalculation As Boolean) As Boolean
        Dim bRetValue As Boolean
        Dim bNeedsUpdate As Boolean
        Dim bDoUpdate As Boolean

        Dim dMass As Double
        Dim dVolume As Double
        Dim dSurface As Double
        Dim dTmpAcc As Double
        Dim dTmpDensity As Double

        If (oDoc Is Nothing) Then
            Return False
        End If
        bRetValue = False
        bDoUpdate = True

        Dim oSEUnits As UnitsOfMeasure
        Dim oVar As Variable

        ' For a document that is neither forced nor active, this geometry-change check alone
        ' decides whether anything happens.
        bNeedsUpdate = IsDocumentGeoChanged(oDoc)

        ' Without forcing, the active document is always recalculated and other documents only
        ' when their geometry changed. An unchanged document leaves through Exit Function,
        ' returning False before any variable or property is written.
        If (ForceRecalculation = False) Then
            If IsCurrentDocument(oDoc) Then
                g_Logging.WriteLog("PHYS", 2, "Update phys.props. (active Doc)")
            Else
                If bNeedsUpdate Then
                    g_Logging.WriteLog("PHYS", 2, "Update phys.props. ")
                Else
                    g_Logging.WriteLog("PHYS", 2, "Phys.props. not changed")
                    Exit Function
                End If
            End If
        Else
            ' bDoUpdate is True on every path, so GetModelPhysicalProps may always recompute when
            ' a density is set.
            bDoUpdate = True
        End If
        ' A failure is only logged; publishing continues with the zeroed values, which the
        ' descriptions below then mark as not valid.
        If Not GetModelPhysicalProps(oDoc, dMass, dVolume, dSurface, dTmpAcc, dTmpDensity, bDoUpdate) Then
            g_Logging.WriteLog("PHYS", 1, "phys.props. calculation fail in " & oDoc.FullName)
        Else
            bRetValue = True
        End If

        g_Logging.WriteLog(2, "phys.props. Mass: " & dMass.ToString)
        g_Logging.WriteLog(2, "phys.props. Volume: " & dVolume.ToString)
        g_Logging.WriteLog(2, "phys.props. Surface: " & dSurface.ToString)

        g_Logging.WriteLog("PHYS", 3, "Save phys. to Variables")
        If (_MassPublish.VariableEnabled Or _MassPublish.VariablePublishEnabled) Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Mass: " & dMass.ToString)
        End If
        ' ToolCreateVariable is called no matter which flags are set; the enabled checks above
        ' only gate the log lines. The description claims a valid value only when mass is above
        ' zero, so a failed calculation (mass 0) gets the not-valid text.
        oVar = ToolCreateVariable(oDoc, _MassPublish, IIf(dMass > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString(), False)
        ToolBase.ReleaseCOM(oVar)

        If (_VolumePublish.VariableEnabled) Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Volume: " & dVolume.ToString)
        End If
        ' Same pattern as mass: the volume variable is always handed to ToolCreateVariable, with
        ' the valid text only for a positive volume.
        oVar = ToolCreateVariable(oDoc, _VolumePublish, IIf(dVolume > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString(), False)
        ToolBase.ReleaseCOM(oVar)

        If _SurfaceVarEnabled Then
            g_Logging.WriteLog("PHYS", 4, "phys.props. to Tool Variable: " & oDoc.Name & " Surface: " & dSurface.ToString)
            ' The tool variable gets its own name and area unit but borrows the surface publish
            ' name. Its value is assigned only when it differs, so an unchanged surface causes no
            ' write.
            oVar = SEVariables.CreateVariable(oDoc, _ToolSurfaceVarName, SolidEdgeFramework_VALRETIA.UnitTypeConstants.igUnitArea, _SurfacePublish.VariablePublishName, IIf(dSurface > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString(), False)
            If oVar IsNot Nothing Then
                If oVar.Value <> dSurface Then
                    oVar.Value = dSurface
                End If
            End If

            ToolBase.ReleaseCOM(oVar)
        Else
            If _SurfacePublish.VariableEnabled Then
                g_Logging.WriteLog("PHYS", 4, "phys.props. Variable: " & oDoc.Name & " Surface: " & dSurface.ToString)
            End If
            ' Standard path: the surface descriptor is handled exactly like mass and volume.
            oVar = ToolCreateVariable(oDoc, _SurfacePublish, IIf(dSurface > 0, "VALRETIA AdvPropPublisher, published this variable", "VALRETIA AdvPropPublisher, value not valid").ToString(), False)
            ToolBase.ReleaseCOM(oVar)

        End If

        ' Split properties are written only when the global split switch is on, converted with the
        ' document's units of measure. Each quantity is written only if its descriptor has
        ' PropertyEnabled set.
        If g_SplitValues = True Then
            oSEUnits = oDoc.UnitsOfMeasure

            g_Logging.WriteLog("PHYS", 3, "Save splits to properties")
            ' Save Split
            If (_MassPublish.PropertyEnabled) Then
                Call SplitValueProperties.SetSplitUnitProperties(_MassPublish, dMass, oDoc, oSEUnits, g_UseSolidEdgeUnits, 0)
            End If

            If (_VolumePublish.PropertyEnabled) Then
                Call SplitValueProperties.SetSplitUnitProperties(_VolumePublish, dVolume, oDoc, oSEUnits, g_UseSolidEdgeUnits, 0)
            End If

            If (_SurfacePublish.PropertyEnabled) Then
                Call SplitValueProperties.SetSplitUnitProperties(_SurfacePublish, dSurface, oDoc, oSEUnits, g_UseSolidEdgeUnits, 0)
            End If
            g_Logging.WriteLog("PHYS", 3, "End Save splits to properties")
        End If

        Return bRetValue
    End Function

    ''' <summary>
    ''' Zeroes all outputs and returns True only for user-defined values or for up-to-date or
    ''' successfully recomputed model values. Densities leave this function divided by 1000. Any
    ''' exception is swallowed; the result is then False unless a branch had already set True, and
    ''' the outputs keep whatever was assigned before the failure.
    ''' </summary>
    Private Function GetModelPhysicalProps(oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument,
                                                      ByRef dMass As Double,
                                                      ByRef dVolume As Double,
                                                      ByRef dSurface As Double,
                                                      ByRef dAccuracy As Double,
                                                      ByRef dDensity As Double,
                                                      ByRef bDoUpdate As Boolean) As Boolean

        Dim dAccuracyTmp As Double
        Dim dCalcAccuracy As Double

        ' Get the inertia properties
        Dim CG As Array = Array.CreateInstance(GetType(Double), 3)
        Dim RadiusOfGyration As Array = Array.CreateInstance(GetType(Double), 3)
        Dim dTmpDensity As Double
        Dim dDensityTmp As Double
        Dim Inertia As Array = Array.CreateInstance(GetType(Double), 6)
        Dim PrincipalMoment As Array = Array.CreateInstance(GetType(Double), 3)
        Dim PrincipalDirection As Array = Array.CreateInstance(GetType(Double), 9)
        Dim CGPoint As Array = Array.CreateInstance(GetType(Double), 3)

        Dim PhysState As PhysicalPropertiesStatusConstants

        Dim bRetValue As Boolean

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "PHYS"

        dDensity = 0.0
        dMass = 0.0
        dVolume = 0.0
        dSurface = 0.0

        bRetValue = False
        Try
            PhysState = PartPhysicalStatus(oDocument)
            ' Computed status has an empty branch and falls through to the model query, like every
            ' status other than user-defined.
            If (PhysState = PhysicalPropertiesStatusConstants.seComputed) Then
            ElseIf (PhysState = PhysicalPropertiesStatusConstants.seUserDefined) Then
                Call GetUserPhysicalProp(oDocument, dMass, dVolume, dSurface)
                ' Example: mass 7.85 and volume 0.001 give 7850 / 1000 = 7.85. A zero volume does
                ' not throw here, because Double division yields infinity or NaN.
                dDensity = dMass / dVolume / 1000
                ' Unindents before the early return to keep the log indentation balanced with the
                ' IndentLog above.
                g_Logging.UnindentLog()
                Return True
            End If

            Dim bIsMultiBody As Boolean
            Dim SheetMetalModelCount As Integer
            Dim PartModelCount As Integer
            Dim FlatPatternModelCount As Integer
            Dim ConstrModelCount As Integer
            Dim IsDesignModelActive As Boolean

            ' dAccuracyTmp is 0 on entry, so PartDensity always reads the document accuracy,
            ' falling back to 0.99.
            dTmpDensity = PartDensity(oDocument, dAccuracyTmp)
            dDensity = dTmpDensity

            ' Ab welcher Elementanzahl ist es Multibody?
            ' Sind überhaupt bodies vorhanden?
            bIsMultiBody = Multibody.IsMultiBody(oDocument, PartModelCount, SheetMetalModelCount, ConstrModelCount, FlatPatternModelCount, IsDesignModelActive)

            ' Without any part or sheet-metal model, no model is queried and the result stays False
            ' with zero values.
            If (PartModelCount > 0) Or (SheetMetalModelCount > 0) Then
                Dim oModels As SolidEdgePart_VALRETIA.Models

                ' Only Item(1), the first design model of this collection, is queried, even when
                ' the counts report several models.
                oModels = Multibody.GetDesignModels(oDocument)

                Dim bIsUpdated As Integer

                ' Working copies are needed because the call writes density and accuracy back
                ' through ByRef; the originals stay in dTmpDensity and dAccuracyTmp for a
                ' recompute.
                dDensityTmp = dTmpDensity
                dCalcAccuracy = dAccuracyTmp
                oModels.Item(1).GetPhysicalProperties(bIsUpdated, dDensityTmp, dCalcAccuracy, dVolume, dSurface, dMass, CG, RadiusOfGyration, Inertia, PrincipalMoment, PrincipalDirection, CGPoint, dCalcAccuracy)
                dAccuracy = dCalcAccuracy

                g_Logging.WriteLog("PHYS", 3, "Get Physical Props, Model physic.: " & IIf(bIsUpdated = 1, "OK", "nicht aktuell").ToString())
                ' A status of 1 means the stored values are current and are accepted without
                ' recomputing.
                If (bIsUpdated = 1) Then
                    dDensity = dDensityTmp / 1000
                    bRetValue = True
                Else
                    ' wenn nicht reicht die daten aus?
                    dDensity = dDensityTmp / 1000
                    ' Recompute only when allowed and a density is set. For example, 7850 / 1000
                    ' = 7.85 and 0.9 qualify, while a density of 0 leaves mass, volume and
                    ' surface at zero.
                    If ((bDoUpdate Or bIsUpdated = 2) And (dDensity > 0)) Then
                        ' Restores the original density and accuracy, because the
                        ' GetPhysicalProperties call may have overwritten the working copies.
                        dCalcAccuracy = dAccuracyTmp
                        dDensityTmp = dTmpDensity
                        oModels.Item(1).ComputePhysicalProperties(dDensityTmp, dCalcAccuracy, dVolume, dSurface, dMass, CG, RadiusOfGyration, Inertia, PrincipalMoment, PrincipalDirection, CGPoint, dCalcAccuracy, bIsUpdated)
                        ' Any recompute status other than 1 discards everything, density included,
                        ' and reports failure.
                        If bIsUpdated <> 1 Then
                            dMass = 0.0 : dVolume = 0.0 : dSurface = 0.0 : dDensity = 0.0
                            bRetValue = False
                        Else
                            dAccuracy = dCalcAccuracy
                            dDensity = dDensityTmp / 1000
                            bRetValue = True
                            g_Logging.WriteLog("PHYS", 3, "Get Physical Props, aktualisiert mit : " & dDensity.ToString & " kg/dm3")
                        End If
                    Else
                        ' Unlike a failed recompute, this branch keeps the density derived above
                        ' while zeroing mass, volume and surface.
                        dMass = 0.0 : dVolume = 0.0 : dSurface = 0.0
                        bRetValue = False
                    End If
                End If
                ' Release is skipped if an exception occurs inside this block after oModels is
                ' obtained.
                ToolBase.ReleaseCOM(oModels)
            End If
        Catch ex As Exception
        End Try

        g_Logging.UnindentLog()
        Return bRetValue
    End Function

    ''' <summary>
    ''' Reads user-entered physical properties for part or sheet-metal documents into the zeroed
    ''' outputs; Nothing or any other document type leaves all three at 0. The inertia arrays are
    ''' filled but not returned.
    ''' </summary>
    Private Sub GetUserPhysicalProp(oDocument As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByRef dMass As Double, ByRef dVolume As Double, ByRef dSurface As Double)

        ' Physical Properties for Part
        Dim CG(0 To 2) As Double
        Dim RadiusOfGyration(0 To 2) As Double
        Dim Inertia(0 To 5) As Double
        Dim PrincipalMoment(0 To 2) As Double
        Dim PrincipalDirection(0 To 8) As Double
        Dim CGPoint(0 To 2) As Double

        dMass = 0.0
        dVolume = 0.0
        dSurface = 0.0

        If oDocument Is Nothing Then Exit Sub

        If oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
            With CType(oDocument, SolidEdgePart_VALRETIA.PartDocument)
                ' The call takes volume, surface, mass in that order, not the mass, volume,
                ' surface order of this method's parameters.
                .GetUserPhysicalProperties(dVolume, dSurface, dMass, CG, RadiusOfGyration, Inertia, PrincipalMoment, PrincipalDirection, CGPoint)

            End With
        ElseIf oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or oDocument.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            With CType(oDocument, SolidEdgePart_VALRETIA.SheetMetalDocument)
                ' Same argument order as the part call.
                .GetUserPhysicalProperties(dVolume, dSurface, dMass, CG, RadiusOfGyration, Inertia, PrincipalMoment, PrincipalDirection, CGPoint)

            End With
        End If

    End Sub
#End Region

End Module
