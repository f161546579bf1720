''' <summary>
''' Turns numeric values of a host document into a pair of custom properties, one holding the
''' converted number and one the unit name. InitConfiguration must run first: it creates the
''' module-level unit tables and fills them through GetUnit from the main and model configuration.
''' SetSplitUnitProperties then has CalculateValueAndUnit produce the number and unit text. That
''' happens either by letting the host's UnitsOfMeasure format the value and splitting the text, or
''' by multiplying with a table factor and rounding. RemoveSplitProperties deletes the same property
''' pair. The tables are shared by every call until InitConfiguration runs again.
''' </summary>
Module SplitValueProperties
#Region "Variables"
    ''' <summary>
    ''' Set from the configuration's RoundNumbers in InitConfiguration. The conversion below rounds
    ''' with each element's own ValueRoundDecimals instead.
    ''' </summary>
    Friend DecimalPlaces As Integer
    ''' <summary>
    ''' The length table has two slots: index 0 holds the general length unit and index 1 the
    ''' thickness unit. Every other table has one slot, so any sub-index above 0 fails their Count
    ''' checks.
    ''' </summary>
    Private TLengthUnit(1) As ToolUnit
    Private TMassUnit(0) As ToolUnit
    Private TVolumeUnit(0) As ToolUnit
    Private TSurfaceUnit(0) As ToolUnit
    Private TVelocityUnit(0) As ToolUnit
    Private TTimeUnit(0) As ToolUnit
#End Region

#Region "Init"
    Public Sub InitConfiguration(ByVal MyConfig As MyProgramOptions)
        ' New ToolUnit objects on every call reset each Name and Factor. A unit missing from the
        ' configuration therefore ends with Factor 0 rather than a value kept from an earlier
        ' call.
        TLengthUnit(0) = New ToolUnit
        TLengthUnit(1) = New ToolUnit
        TMassUnit(0) = New ToolUnit
        TVolumeUnit(0) = New ToolUnit
        TSurfaceUnit(0) = New ToolUnit
        TVelocityUnit(0) = New ToolUnit
        TTimeUnit(0) = New ToolUnit

        DecimalPlaces = -1

        With MyConfig.GlobalConfigMain
            DecimalPlaces = .RoundNumbers

            GetUnit(seUnitType.igMass, .MassUnit)
            GetUnit(seUnitType.igVolume, .VolumeUnit)
            GetUnit(seUnitType.igSurface, .SurfaceUnit)
            GetUnit(seUnitType.igDistance, .LengthUnit)
            ' The thickness unit comes from GlobalConfigModel, not GlobalConfigMain, and goes into
            ' slot 1 of the length table.
            GetUnit(seUnitType.igDistance, MyConfig.GlobalConfigModel.ThicknessUnit, 1)
            GetUnit(seUnitType.igVelocity, .VelocityUnit)
            GetUnit(seUnitType.igTime, .TimeUnit)
        End With

    End Sub

    ''' <summary>
    ''' UnitType picks the table and UnitSubIndex the slot. The configured name is stored unchanged,
    ''' and its enum value is found by matching enum descriptions. Factor is chosen so that a value
    ''' in the factor-1 unit (m, kg, m³, m², m/s, s) times Factor gives the configured unit. A
    ''' sub-index outside the table only shows a message box.
    ''' </summary>
    Public Sub GetUnit(ByVal UnitType As Integer, ByVal sConfigUnit As String, Optional ByVal UnitSubIndex As Short = 0)
        ' These locals only hand their enum type to GetByEnumDescription; their values are not
        ' read.
        Dim LengthUnit As ToolOptionsValues.LengthUnits
        Dim MassUnit As ToolOptionsValues.MassUnits
        Dim VolumeUnit As ToolOptionsValues.VolumeUnits
        Dim SurfaceUnit As ToolOptionsValues.SurfaceUnits
        Dim VelocityUnit As ToolOptionsValues.VelocityUnits
        Dim TimeUnit As ToolOptionsValues.TimeUnits

        g_Logging.WriteLog("CONF", 0, 0, "Unit Type: " & UnitType & " = " & sConfigUnit & "(" & UnitSubIndex & ")")

        Select Case UnitType
            Case seUnitType.igDistance
                ' Count of an array is its element count, so for TLengthUnit the indexes 0 and 1
                ' pass.
                If UnitSubIndex < TLengthUnit.Count Then
                    With TLengthUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(LengthUnit, sConfigUnit)
                        ' A unit name matching no case keeps the previous Factor, which is 0 right
                        ' after InitConfiguration, so such values convert to 0. Example: 0.25 m
                        ' with mm gives 0.25 × 1000 = 250.
                        Select Case .EnumValue
                            Case ToolOptionsValues.LengthUnits.mm
                                .Factor = 1000
                            Case ToolOptionsValues.LengthUnits.cm
                                .Factor = 100
                            Case ToolOptionsValues.LengthUnits.m
                                .Factor = 1
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            Case seUnitType.igMass
                If UnitSubIndex < TMassUnit.Count Then
                    With TMassUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(MassUnit, sConfigUnit)
                        Select Case .EnumValue
                            ' Example: 2.5 kg with g gives 2.5 × 1000 = 2500.
                            Case ToolOptionsValues.MassUnits.kg
                                .Factor = 1
                            Case ToolOptionsValues.MassUnits.g
                                .Factor = 1000
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            Case seUnitType.igVolume
                If UnitSubIndex < TVolumeUnit.Count Then
                    With TVolumeUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(VolumeUnit, sConfigUnit)
                        Select Case .EnumValue
                            ' Example: 0.002 m³ with dm3 gives 0.002 × 1000 = 2.
                            Case ToolOptionsValues.VolumeUnits.mm3
                                .Factor = 1000000000
                            Case ToolOptionsValues.VolumeUnits.cm3
                                .Factor = 1000000
                            Case ToolOptionsValues.VolumeUnits.dm3
                                .Factor = 1000
                            Case ToolOptionsValues.VolumeUnits.m3
                                .Factor = 1
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            Case seUnitType.igSurface
                If UnitSubIndex < TSurfaceUnit.Count Then
                    With TSurfaceUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(SurfaceUnit, sConfigUnit)
                        Select Case .EnumValue
                            ' Surface factors are the squares of the length factors: 1 m² is
                            ' 10,000 cm² or 1,000,000 mm².
                            Case ToolOptionsValues.SurfaceUnits.mm2
                                .Factor = 1000000
                            Case ToolOptionsValues.SurfaceUnits.cm2
                                .Factor = 10000
                            Case ToolOptionsValues.SurfaceUnits.m2
                                .Factor = 1
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            Case seUnitType.igVelocity
                If UnitSubIndex < TVelocityUnit.Count Then
                    With TVelocityUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(VelocityUnit, sConfigUnit)
                        Select Case .EnumValue
                            ' Per-minute units multiply by 60 on top of the length factor.
                            ' Example: 0.5 m/s gives 30 m/min, and mm/min uses 1000 × 60 = 60000.
                            Case ToolOptionsValues.VelocityUnits.mm_s
                                .Factor = 1000
                            Case ToolOptionsValues.VelocityUnits.mm_min
                                .Factor = 60000
                            Case ToolOptionsValues.VelocityUnits.m_s
                                .Factor = 1
                            Case ToolOptionsValues.VelocityUnits.m_min
                                .Factor = 60
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            Case seUnitType.igTime
                If UnitSubIndex < TTimeUnit.Count Then
                    With TTimeUnit(UnitSubIndex)
                        .Name = sConfigUnit
                        .EnumValue = ExtensionsEnum.GetByEnumDescription(TimeUnit, sConfigUnit)
                        Select Case .EnumValue
                            Case ToolOptionsValues.TimeUnits.s
                                .Factor = 1
                            Case ToolOptionsValues.TimeUnits.min
                                ' 1 / 60 is floating-point division in VB, so 120 s gives 120 ×
                                ' (1/60) = 2 min.
                                .Factor = (1 / 60)
                        End Select
                    End With
                Else
                    MsgBox("kein Unit type " & UnitType & " mit Index " & UnitSubIndex)
                End If

            ' Types without a table, igUnsupported among them, only produce this message.
            Case Else
                MsgBox("Fehler: Einheit nicht unterstützt")
        End Select
    End Sub
#End Region

#Region "Special value and unit"
    ' Mit seUnitDefault [58] gewünscht
    Public Sub SetSplitUnitProperties(ByVal SplitElement As VarSplitElement, ByVal dValue As Double,
                                      ByVal oDoc As Object, ByVal oUOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure,
                                      ByVal bUseSEUnits As Boolean, Optional ByVal UnitSubIndex As Integer = 0)
        Dim sUnit As String = ""
        Dim ConvertedValue As Double

        ' A missing element or empty property name leaves before any logging, so the later
        ' IndentLog/UnindentLog pair stays balanced.
        If SplitElement Is Nothing Then
            Exit Sub
        End If

        If SplitElement.PropValRealName = "" Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "SPLT"

        g_Logging.WriteLog("SPLT", 4, String.Format("Set Prop.: {0} , unit type: {1}, value: {2}, round: {3}",
                                                    SplitElement.ToString(), SplitElement.UnitType, dValue, SplitElement.ValueRoundDecimals))

        ' sUnit is filled by reference. If no factor or no UnitsOfMeasure is available, the value
        ' comes back as 0 and the unit stays "". Both properties are still written below.
        ConvertedValue = CalculateValueAndUnit(dValue, SplitElement, bUseSEUnits, oUOM, UnitSubIndex, sUnit)

        VALRETIA.SolidEdge.Basic.SEProperties.SetDocCustomProperty(oDoc, SplitElement.PropValRealName, ConvertedValue)
        VALRETIA.SolidEdge.Basic.SEProperties.SetDocCustomProperty(oDoc, SplitElement.PropUOMName, sUnit)
        g_Logging.WriteLog("SPLT", 4, String.Format("Set Prop.: {0}, Unit: {1}>, value: {2:0.#######} {3}",
                                                    SplitElement.PropValRealName, SplitElement.PropUOMRealName, ConvertedValue, sUnit))

        g_Logging.UnindentLog()
    End Sub

    ''' <summary>
    ''' Uses the same guards and the same two property names that SetSplitUnitProperties writes.
    ''' </summary>
    Public Sub RemoveSplitProperties(ByVal SplitElement As VarSplitElement, ByVal oDoc As Object)
        If SplitElement Is Nothing Then
            Exit Sub
        End If
        If SplitElement.PropValRealName = "" Then
            Exit Sub
        End If

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "SPLT"
        g_Logging.WriteLog("SPLT", 4, String.Format("Remove prop.: {0} ", SplitElement.ToString))
        VALRETIA.SolidEdge.Basic.SEProperties.DeleteDocCustomProperty(oDoc, SplitElement.PropValRealName)
        VALRETIA.SolidEdge.Basic.SEProperties.DeleteDocCustomProperty(oDoc, SplitElement.PropUOMName)
        g_Logging.UnindentLog()
    End Sub

    ' neu: Mit seUnitDefault [58] gewünscht
    Private Function CalculateValueAndUnit(ByVal dValue As Double, ByVal SplitElement As VarSplitElement,
                                           ByVal UseSEUnits As Boolean, ByVal UOM As SolidEdgeFramework_VALRETIA.UnitsOfMeasure,
                                           ByVal UnitSubIndex As Integer, ByRef UnitString As String) As Double
        Dim ValueString As String
        Dim ConvertedValue As Double
        Dim ValueFactor As Double

        ' In this branch the host formats the value for the element's UnitType, and the text is
        ' split into number and unit. Example: "250.5 mm" gives 250.5 and "mm". ValueRoundDecimals
        ' is not applied here; the precision is whatever the host's format yields.
        If UseSEUnits Then
            If UOM IsNot Nothing Then
                ValueString = UOM.FormatUnit(SplitElement.UnitType, dValue).ToString
                GetValueAndUnit(ValueString, ConvertedValue, UnitString)
                CalculateValueAndUnit = ConvertedValue
            Else
                CalculateValueAndUnit = 0
            End If
        Else
            ' Table branch: the value is multiplied by the configured factor, then CalcRound
            ' applies the element's decimals. Example: 0.01234 m with mm gives 12.34 before
            ' rounding. Without a factor, only a log line is written and the result stays 0.
            If Not GetFactorAndUnit(SplitElement.UnitType, UnitSubIndex, ValueFactor, UnitString) Then
                g_Logging.WriteLog("SPLT", 4, "No unit defined with index: " & UnitSubIndex & ", unit type: " & SplitElement.UnitType)
            Else
                ConvertedValue = dValue * ValueFactor
                CalculateValueAndUnit = CalcRound(ConvertedValue, SplitElement.ValueRoundDecimals)
            End If
        End If
    End Function

    Private Function GetFactorAndUnit(ByVal UnitType As Integer, ByVal UnitSubIndex As Integer,
                                      ByRef ValueFactor As Double, ByRef Unit As String) As Boolean
        ' igUnsupported passes the value through with factor 1 and an empty unit, whatever the
        ' sub-index. Any unlisted type returns False and leaves both ByRef outputs untouched.
        Select Case UnitType
            Case seUnitType.igUnsupported
                ValueFactor = 1
                Unit = ""
                GetFactorAndUnit = True

            Case seUnitType.igDistance
                If UnitSubIndex < TLengthUnit.Count Then
                    ValueFactor = TLengthUnit(UnitSubIndex).Factor
                    Unit = TLengthUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case seUnitType.igMass
                If UnitSubIndex < TMassUnit.Count Then
                    ValueFactor = TMassUnit(UnitSubIndex).Factor
                    Unit = TMassUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case seUnitType.igVolume
                If UnitSubIndex < TVolumeUnit.Count Then
                    ValueFactor = TVolumeUnit(UnitSubIndex).Factor
                    Unit = TVolumeUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case seUnitType.igSurface
                If UnitSubIndex < TSurfaceUnit.Count Then
                    ValueFactor = TSurfaceUnit(UnitSubIndex).Factor
                    Unit = TSurfaceUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case seUnitType.igVelocity
                If UnitSubIndex < TVelocityUnit.Count Then
                    ValueFactor = TVelocityUnit(UnitSubIndex).Factor
                    Unit = TVelocityUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case seUnitType.igTime
                If UnitSubIndex < TTimeUnit.Count Then
                    ValueFactor = TTimeUnit(UnitSubIndex).Factor
                    Unit = TTimeUnit(UnitSubIndex).Name
                    GetFactorAndUnit = True
                Else
                    GetFactorAndUnit = False
                End If

            Case Else
                GetFactorAndUnit = False
        End Select

    End Function

    ''' <summary>
    ''' Splits at the first space. InStr is 1-based, so Left(pos - 1) is the number and Mid(pos + 1)
    ''' is everything after it, further spaces included. Example: "250 mm" has pos 4, giving "250"
    ''' and "mm". Text without a space is parsed whole with an empty unit. A failed TryParse sets
    ''' Value to 0, using the current culture's number format.
    ''' </summary>
    Private Sub GetValueAndUnit(ByVal UOMString As String, ByRef Value As Double, ByRef Unit As String)
        Dim pos As Integer

        g_Logging.IndentLog()
        g_Logging.LoggingModule = "SPLT"
        Unit = ""
        pos = InStr(1, UOMString, " ")
        If pos > 0 Then
            Dim valuestring As String = Left(UOMString, pos - 1)
            Unit = Mid(UOMString, pos + 1)
            Double.TryParse(valuestring, Value)
        Else
            Double.TryParse(UOMString, Value)
        End If
        g_Logging.WriteLog("SPLT", 4, "Get Value and Unit: " & UOMString & "==> Value: " & Value.ToString & " " & Unit)
        g_Logging.UnindentLog()
    End Sub
#End Region

End Module

''' <summary>
''' Unit sub-index of a split value: None takes the general unit of its type.
''' </summary>
Friend Enum SplitBase
    None = 0
End Enum

''' <summary>
''' Unit types of the host's variables that the split properties convert.
''' </summary>
Friend Enum seUnitType
    igDistance = 1
    igMass = 3
    igTime = 4
    igSurface = 13
    igVelocity = 37
    igVolume = 56
    ''' <summary>
    ''' The only type GetFactorAndUnit accepts without a unit table.
    ''' </summary>
    igUnsupported = 58
End Enum

''' <summary>
''' One configured unit: its name as written in the configuration, the enum value matched from that
''' name, and the factor from the factor-1 unit of its type.
''' </summary>
Friend Class ToolUnit
    Public Property Name As String
    Public Property EnumValue As Integer
    Public Property Factor As Double

    Public Overrides Function ToString() As String
        ' _Name is the hidden backing field of the Name auto-property.
        Return String.Format("Name: {0}, Enum: {1}, Factor: {2}", _Name, EnumValue, Factor)
    End Function
End Class
