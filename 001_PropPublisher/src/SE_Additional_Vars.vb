' Publishes configured Solid Edge variables and dimensions of a document as custom properties with
' their values and units. GetConfiguration stores the program options in the module field and logs
' which configured variable entries are valid; SetUserProperties relies on that stored
' configuration, so GetConfiguration must be called first. For each configured entry,
' SetUserProperties looks the name up in the document, reads the dimension or variable value and
' hands it, with a unit choice, to SplitValueProperties.SetSplitUnitProperties. GetVariableUOM
' decides whether a variable's unit type is supported or Solid Edge units must be used instead.
Option Strict Off
Option Explicit On

Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgeFrameworkSupport_VALRETIA
Imports SolidEdgePart_VALRETIA
Imports SolidEdgeAssembly_VALRETIA
Imports SolidEdgeDraft_VALRETIA

Imports VALRETIA.FileSupport.ModDialogResults
Imports VALRETIA.FileSupport.ModFileSupport
Imports VALRETIA.VBA.FileSystemObject
Imports VALRETIA.SolidEdge.Basic
Imports VALRETIA.Measures
Imports VALRETIA.SolidEdge.BasicEx
Imports VALRETIA.SolidEdge.Model
Imports VALRETIA.Math
Imports VALRETIA.General
Imports VALRETIA.SolidEdge.Geometry
Imports System.Runtime.InteropServices
Imports VALRETIA.Diagnostics.LogFile
Imports VALRETIA.SolidEdge.SEConst
Imports VALRETIA.VBA.VBA_Support

Module SE_Additional_Vars

    'Global vars
    Private GConfig As MyProgramOptions
    Public Const CONF_USER_NAME As String = "UserVarOption"

    Public Sub GetConfiguration(ByVal MyConfig As MyProgramOptions)
        'Get config from SE_Additional.Main()
        GConfig = MyConfig

        Dim UserVarElem As VarSplitElement
        Dim ExtConfig As ToolGlobalPropertiesExtended = GConfig.GlobalConfigExtended

        ' When publishing is off only one line is logged, but the configured list stays in
        ' GConfig, and SetUserProperties checks only its count, not this flag.
        If GConfig.GlobalConfigMain.EnableVariables Then
            g_Logging.WriteLog("CONF", 0, 0, "::Variable Publishing:: ON")
            g_Logging.WriteLog("CONF", 0, 0, "Publish " & ExtConfig.UserVariableSplit.Count & " variables")

            For Each UserVarElem In ExtConfig.UserVariableSplit
                ' Invalid entries are logged with their error message but stay in the list.
                If UserVarElem.Valid Then
                    g_Logging.WriteLog("CONF", 0, 0, UserVarElem.ToString())
                Else
                    g_Logging.WriteLog("CONF", 0, 0, "Error in: " & UserVarElem.ToString() & ", " & UserVarElem.ErrorMessage)
                End If
            Next
        Else
            g_Logging.WriteLog("CONF", 0, 0, "::Variable Publishing:: OFF")
        End If

        ' Clears only the local reference; the configuration stays reachable through GConfig.
        ExtConfig = Nothing
    End Sub

    '##############################################################################################################################################################################
    'SetUserProperties
    '##############################################################################################################################################################################
    Public Sub SetUserProperties(ByRef oDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)

        Dim dValue As Double
        Dim i As Integer
        Dim oDimen As Dimension
        Dim oVar As variable
        Dim UserVarElem As VarSplitElement = Nothing
        Dim SEVars As Variables = Nothing
        Dim oUOM As UnitsOfMeasure = Nothing
        Dim VarOrDim As Object = Nothing

        ' Returning here before IndentLog keeps the indent and unindent calls paired.
        If GConfig.GlobalConfigExtended.UserVariableSplit.Count = 0 Then Exit Sub

        g_Logging.IndentLog()

        g_Logging.WriteLog("UVAR", 2, "Begin SetUserVariables")

        For i = 0 To GConfig.GlobalConfigExtended.UserVariableSplit.Count - 1
            ' The Variables collection, and below it the units object, is fetched on first use and
            ' reused for the rest of the loop.
            If SEVars Is Nothing Then SEVars = TryCast(oDoc.Variables, Variables)

            UserVarElem = GConfig.GlobalConfigExtended.UserVariableSplit(i)
            If bTestVariableExists(oDoc, UserVarElem.VariableRealName) = True Then
                g_Logging.WriteLog("UVAR", 4, "SetUserVariable: " & UserVarElem.VariableRealName)
                VarOrDim = SEVars.Translate(UserVarElem.VariableRealName)

                If oUOM Is Nothing Then oUOM = oDoc.UnitsOfMeasure
                ' If Translate returns Nothing, no property is written or deleted for this entry.
                If VarOrDim Is Nothing Then
                ElseIf ToolBase.GetSEObjectCOMType(VarOrDim) = ObjectType.igDimension Then
                    oDimen = TryCast(VarOrDim, Dimension)
                    dValue = oDimen.Value

                    oDimen.Expose = 0
                    ' These three dimension type codes are treated as angles, as the log line
                    ' says, so the value is published in angle units with Solid Edge units forced
                    ' on.
                    If oDimen.DimensionType = 3 _
                        Or oDimen.DimensionType = 11 _
                        Or oDimen.DimensionType = 7 Then
                        g_Logging.WriteLog("UVAR", 4, "Angular dimension, use SE units " & UserVarElem.VariableRealName)
                        ' Works on a copy so that forcing the angle unit affects only this call and
                        ' not the shared configured element used for later documents.
                        Dim elem As VarSplitElement = GConfig.GlobalConfigExtended.UserVariableSplit(i).ShallowCopy()
                        elem.UnitType = UnitTypeConstants.igUnitAngle
                        Call SplitValueProperties.SetSplitUnitProperties(elem, dValue, oDoc, oUOM, True, 0)
                    Else
                        ' Non-angular dimensions use the shared configured element directly,
                        ' together with the global unit setting.
                        Call SplitValueProperties.SetSplitUnitProperties(GConfig.GlobalConfigExtended.UserVariableSplit(i), dValue, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                    End If

                    ToolBase.ReleaseCOM(oDimen)
                Else 'if its not a dimension, then its a variable
                    ' A copy is taken because GetVariableUOM overwrites UnitType with the
                    ' variable's own unit type.
                    Dim elem As VarSplitElement = GConfig.GlobalConfigExtended.UserVariableSplit(i).ShallowCopy()

                    oVar = TryCast(VarOrDim, variable)
                    oVar.Expose = 0
                    dValue = oVar.Value

                    ' Example: a mass variable returns True and uses the global unit setting,
                    ' while an angle variable returns False and falls back to Solid Edge units.
                    If GetVariableUOM(elem, oVar) Then
                        Call SplitValueProperties.SetSplitUnitProperties(elem, dValue, oDoc, oUOM, g_UseSolidEdgeUnits, 0)
                    Else
                        g_Logging.WriteLog("UVAR", 4, "Variable with unsupported unit, use SE Units: " & UserVarElem.VariableRealName)
                        Call SplitValueProperties.SetSplitUnitProperties(elem, dValue, oDoc, oUOM, True, 0) 'use solid edge units
                    End If
                    ToolBase.ReleaseCOM(oVar)
                End If
            Else
                g_Logging.WriteLog("UVAR", 4, "SetUserVariable: Not found " & UserVarElem.VariableRealName)
                ' A name missing from the document removes both its value and unit custom
                ' properties, so none are left for a variable the document lacks.
                Call DeleteDocCustomProperty(oDoc, UserVarElem.PropValRealName)
                Call DeleteDocCustomProperty(oDoc, UserVarElem.PropUOMName)
            End If
            UserVarElem = Nothing
        Next

        ToolBase.ReleaseCOM(SEVars)
        ' VarOrDim holds only the last translated object; earlier ones were released through their
        ' typed references inside the loop.
        ToolBase.ReleaseCOM(VarOrDim)
        ToolBase.ReleaseCOM(oUOM)


        g_Logging.WriteLog("UVAR", 2, "End SetUserVariables")

        g_Logging.UnindentLog()
    End Sub

    Private Function GetVariableUOM(ByVal varElement As VarSplitElement, ByVal Var As variable) As Boolean
        ' Sets UnitType on the passed element in every case, and returns True only for distance,
        ' scalar, mass, volume, area, time and velocity.
        Select Case Var.UnitsType
            Case UnitTypeConstants.igUnitDistance, UnitTypeConstants.igUnitScalar, UnitTypeConstants.igUnitMass, UnitTypeConstants.igUnitVolume,
                 UnitTypeConstants.igUnitArea, UnitTypeConstants.igUnitTime, UnitTypeConstants.igUnitVelocity
                varElement.UnitType = Var.UnitsType
                Return True
            Case Else
                varElement.UnitType = Var.UnitsType
                Return False
        End Select
    End Function
End Module
