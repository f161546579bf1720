' Holds the tool's user-editable preferences as one settings object. System.ComponentModel
' attributes give the class and each property a caption, a grid category and help text, so a
' property grid can show and edit them. Most members are auto-implemented String or Boolean
' properties whose initializers supply the defaults for a new instance. The string values name
' document variables, published properties and custom properties for physical, sheet metal,
' assembly and draft values. Three properties keep private backing fields and validate in their
' setters: a value they do not accept is replaced with a fixed fallback rather than raising an
' error, so such a value is never stored through those setters.
Imports System.ComponentModel

''' <summary>
''' The class-level attributes caption and group the whole object when a designer or property grid
''' shows it; the member-level Category names then split the settings into physical, sheet metal,
''' assembly and draft sections.
''' </summary>
<DisplayName("Preferences Model")> _
<Category("VALRETIAToolGlobalPreferences")> _
<DefaultProperty("DataSourceForGeneralData")> _
Public Class ToolGlobalPropertiesModel

    ' variable name Properties
    <Description("Name of published property of Mass variable, if empty: no property is published."), Category("PhysicalOptions")> _
    Public Property MassPropertyName() As String = "Mass"

    ''' <summary>
    ''' Mass, volume and surface each use the same trio of names: one published property for the
    ''' variable, plus separate custom properties for the bare number and for the unit of measure.
    ''' The number and unit defaults are the quantity name with a Number or Unit suffix.
    ''' </summary>
    <Description("Name of custom property for number value of Mass, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property MassPropertyNumberName() As String = "MassNumber"

    <Description("Name of custom property for UOM value of Mass, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property MassPropertyUnitName() As String = "MassUnit"

    <Description("Name of published property of Volume variable, if empty: no property is published."), Category("PhysicalOptions")> _
    Public Property VolumePropertyName() As String = "Volume"

    <Description("Name of custom property for number value of Volume, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property VolumePropertyNumberName() As String = "VolumeNumber"

    <Description("Name of custom property for UOM value of Volume, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property VolumePropertyUnitName() As String = "VolumeUnit"

    ''' <summary>
    ''' Unlike mass and volume, surface also has a variable name, because the sub-assembly surface
    ''' sum chosen through SumSurfaceMode is kept in a variable rather than only in properties.
    ''' </summary>
    <Description("Name of variable for Surface, use only if Assembly Sum of Surface is desired! Use '!xyz' to delete variable xyz (only ASM)."), Category("PhysicalOptions")> _
    Public Property SurfaceVariableName() As String = "Surface"

    <Description("Name of published property of Surface variable, if empty: no property is published."), Category("PhysicalOptions")> _
    Public Property SurfacePropertyName() As String = "Surface"

    <Description("Name of custom property for number value of Surface, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property SurfacePropertyNumberName() As String = "SurfaceNumber"

    <Description("Name of custom property for UOM value of Surface, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("PhysicalOptions")> _
    Public Property SurfacePropertyUnitName() As String = "SurfaceUnit"

    ''' <summary>
    ''' Sheet metal extras follow a variable, published property, number and unit pattern, except
    ''' that bends has no unit property name.
    ''' </summary>
    <Description("Name of variable for Number of SheetMetal bends. If empty: no variable is created, use '!xyz' to delete variable xyz. "), Category("SheetMetalExtraOptions")> _
    Public Property BendsVariableName() As String = "Bends"

    <Description("Name of published property of BendsVariableName variable, if empty: no property is published"), Category("SheetMetalExtraOptions")> _
    Public Property BendsPropertyName() As String = "Bends"

    <Description("Name of custom property for number value of SheetMetal bends, if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property BendsPropertyNumberName() As String = "BendsNumber"

    <Description("Name of variable for maximal bend length of SheetMetal (requires flat part). If empty: no variable is created, use '!xyz' to delete variable xyz. "), Category("SheetMetalExtraOptions")> _
    Public Property MaxBendLengthVariableName() As String = "MaxBendLength"

    <Description("Name of published property of MaxBendLengthVariableName variable, if empty: no property is published"), Category("SheetMetalExtraOptions")> _
    Public Property MaxBendLengthPropertyName() As String = "MaxBendLength"

    <Description("Name of custom property for number value for maximal bend length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property MaxBendLengthPropertyNumberName() As String = "MaxBendLengthNumber"

    <Description("Name of custom property for UOM value  for maximal bend length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property MaxBendLengthPropertyUnitName() As String = "MaxBendLengthUnit"

    <Description("Name of variable for total cut length of SheetMetal (requires flat part) . If empty: no variable is created, use '!xyz' to delete variable xyz "), Category("SheetMetalExtraOptions")> _
    Public Property CutLengthVariableName() As String = "CutLength"

    <Description("Name of published property of CutLengthVariableName variable, if empty: no property is published"), Category("SheetMetalExtraOptions")> _
    Public Property CutLengthPropertyName() As String = "CutLength"

    <Description("Name of custom property of number value for  total cut length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutLengthPropertyNumberName() As String = "CutLengthNumber"

    <Description("Name of custom property of UOM value for total cut length of SheetMetal (requires flat part), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutLengthPropertyUnitName() As String = "CutLengthUnit"

    ''' <summary>
    ''' Cut velocity and cut time are not measured values; each is computed from the text in
    ''' CutVelocityFormula or CutTimeFormula, so each of these variable names pairs with one formula
    ''' property.
    ''' </summary>
    <Description("Name of variable cut velocity for SheetMetal (see CutVelocityFormula) . If empty: no variable is created, use '!xyz' if variable xyz will be deleted. "), Category("SheetMetalExtraOptions")> _
    Public Property CutVelocityVariableName() As String = "CutVelocity"

    <Description("Name of published property of CutVelocityVariableName variable, if empty: no property is published"), Category("SheetMetalExtraOptions")> _
    Public Property CutVelocityPropertyName() As String = "CutVelocity"

    ''' <summary>
    ''' The formula is kept as plain text and is neither parsed nor checked by this class; its
    ''' default refers to a variable by a German name, so it assumes the document carries a variable
    ''' of exactly that name.
    ''' </summary>
    <Description("Formula to be used to get the cut velocity from other variables (Ex. Materialstärke * 5.8)"), Category("SheetMetalExtraOptions")> _
    Public Property CutVelocityFormula() As String = "Materialstärke * 5.8"

    <Description("Name of custom property of number value for cut velocity of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutVelocityPropertyNumberName() As String = "CutVelocityNumber"

    <Description("Name of custom property of UOM value for cut velocity of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutVelocityPropertyUnitName() As String = "CutVelocityUnit"

    <Description("Name of variable cut time for SheetMetal (see CutTimeFormula). If empty: no variable is created, use '!xyz' if variable xyz will be deleted. "), Category("SheetMetalExtraOptions")> _
    Public Property CutTimeVariableName() As String = "CutTime"

    <Description("Name of published property of CutTimeVariableName variable, if empty: no property is published"), Category("SheetMetalExtraOptions")> _
    Public Property CutTimePropertyName() As String = "CutTime"

    ''' <summary>
    ''' The default formula refers to CutLength and CutVelocity, which are also the defaults of
    ''' CutLengthVariableName and CutVelocityVariableName. Nothing here keeps the two in step, so
    ''' renaming either variable requires editing this text as well. For example, a cut length of
    ''' 580 and a velocity of 29 give a cut time of 20.
    ''' </summary>
    <Description("Formula to be used to get the cut time from other variables (Ex. CutLength / CutVelocity"), Category("SheetMetalExtraOptions")> _
    Public Property CutTimeFormula() As String = "CutLength / CutVelocity"

    <Description("Name of custom property of number value for cut time of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutTimePropertyNumberName() As String = "CutTimeNumber"

    <Description("Name of custom property of UOM value for cut time of SheetMetal (requires defined variable name), if empty: no property is created, use = '!xyz' to delete property 'xyz'"), Category("SheetMetalExtraOptions")> _
    Public Property CutTimePropertyUnitName() As String = "CutTimeUnit"

    ''' <summary>
    ''' This property is not auto-implemented, so every assignment from outside the class goes
    ''' through the unit check in the setter instead of storing the text as given.
    ''' </summary>
    <Description("Unit for Sheet Metal thickness and bend radius properties, possible values: mm, cm or m "), Category("SheetMetalOptions")> _
    Public Property ThicknessUnit() As String

        Get
            Return _ThicknessUnit
        End Get
        Set(ByVal value As String)
            Dim lu As ToolOptionsValues.LengthUnits
            ' The value is kept only when HasEnumDescription, called on a local of the LengthUnits
            ' enum type, accepts it; the local is never assigned and is used only to make this
            ' call.
            If lu.HasEnumDescription(value) Then
                _ThicknessUnit = value
            Else
                ' A rejected value is not reported: the setting silently becomes mm, so a mistyped
                ' unit resets to millimetres instead of raising an error.
                _ThicknessUnit = "mm"
            End If
        End Set
    End Property
    ''' <summary>
    ''' The field starts at mm, so the getter returns mm until a value is set; code inside the class
    ''' that writes this field directly skips the unit check.
    ''' </summary>
    Private _ThicknessUnit As String = "mm"

    ''' <summary>
    ''' This is off by default, so the flat dimension variables are published only after a user
    ''' turns the option on.
    ''' </summary>
    <Description("If True then publish variables Abwicklung_x_Schnittgröße und Abwicklung_y_Schnittgröße"), Category("SheetMetalOptions")> _
    Public Property EnableSheetMetalPublishFlatDimension() As Boolean = False

    ''' <summary>
    ''' Thickness and bend radius each use the same published, number and unit name trio, and the
    ''' unit they are expressed in is the one chosen in ThicknessUnit.
    ''' </summary>
    <Description("Name of published property of material thickness variable, if empty: no property is published"), Category("SheetMetalOptions")> _
    Public Property ThicknessPropertyName() As String = "Thickness"

    <Description("Name of published property of bend radius variable, if empty: no property is published."), Category("SheetMetalOptions")> _
    Public Property BendRadiusPropertyName() As String = "BendRadius"

    <Description("Name of custom property for number value of material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property ThicknessPropertyNumberName() As String = "ThicknessNumber"
    <Description("Name of custom property for UOM value of material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property ThicknessPropertyUnitName() As String = "ThicknessUnit"

    <Description("Name of custom property for number value of Material thickness, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property BendRadiusPropertyNumberName() As String = "BendRadiusNumber"
    <Description("Name of custom property for UOM value of bend radius, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property BendRadiusPropertyUnitName() As String = "BendRadiusUnit"

    ''' <summary>
    ''' Flat x and flat y have published and number property names but no unit property names,
    ''' unlike thickness and bend radius.
    ''' </summary>
    <Description("Name of published property of Flat x length variable, if empty: no property is published."), Category("SheetMetalOptions")> _
    Public Property FlatXPropertyName() As String = "FlatX"

    <Description("Name of published property of Flat y length variable, if empty: no property is published."), Category("SheetMetalOptions")> _
    Public Property FlatYPropertyName() As String = "FlatY"

    <Description("Name of custom property for number value of Flat x length, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property FlatXPropertyNumberName() As String = "FlatXNumber"

    <Description("Name of custom property for number value of Flat y length, if empty: no property is created, use = '!xyz' to delete property 'xyz'."), Category("SheetMetalOptions")> _
    Public Property FlatYPropertyNumberName() As String = "FLatYNumber"

    ''' <summary>
    ''' Among the assembly switches, only the mass sum is on by default; the volume sum and the
    ''' recalculation dialog start off.
    ''' </summary>
    <Description("If True, show a dialog to ask for assembly recalculation."), Category("AssemblyOptions")> _
    Public Property RecalculationDialog() As Boolean = False

    <Description("If True, set property for assembly sum of mass."), Category("AssemblyOptions")> _
    Public Property SumMassMode() As Boolean = True

    <Description("If True, set property for assembly sum of volume."), Category("AssemblyOptions")> _
    Public Property SumVolumeMode() As Boolean = False

    ''' <summary>
    ''' The property is backed by a private field so the setter can reject numbers that are not enum
    ''' members; an enum-typed property otherwise accepts any value of the underlying integer type
    ''' through a cast.
    ''' </summary>
    <Description("Set property for sum of surface of parts and/or sheet metals." + ControlChars.CrLf + _
                       "Possible values: NoSurfaceSum, SurfaceSumPSM, SurfaceSumPAR or SurfaceSumAll." + ControlChars.CrLf + _
                       "Sum of sub assemblies is saved in variable, see 'PhysicalOptions / SurfaceVariableName' (must be defined)."), Category("AssemblyOptions")> _
    Public Property SumSurfaceMode() As ToolOptionsValues.AsmSumSurfaceMode

        Get
            Return _SumSurfaceMode
        End Get

        Set(ByVal value As ToolOptionsValues.AsmSumSurfaceMode)
            ' Enum.IsDefined compares the exact numeric value with the declared members. For
            ' example, CType(99, AsmSumSurfaceMode) fails the check unless some member has the
            ' value 99, and the setting then falls back to NoSurfaceSum.
            If ([Enum].IsDefined(GetType(ToolOptionsValues.AsmSumSurfaceMode), value)) Then
                _SumSurfaceMode = value
            Else
                _SumSurfaceMode = ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum
            End If
        End Set
    End Property
    ''' <summary>
    ''' The initial value and the setter's fallback are the same member, so an invalid assignment
    ''' turns surface summing off, just as on a new object.
    ''' </summary>
    Private _SumSurfaceMode As ToolOptionsValues.AsmSumSurfaceMode = ToolOptionsValues.AsmSumSurfaceMode.NoSurfaceSum

    <Description("Error mode for sum calculations: possible values NoErrors OnlyFirstError or AllErrors."), Category("AssemblyOptions")> _
    Public Property SumErrorMode() As ToolOptionsValues.AsmSumErrorMode

        Get
            Return _SumErrorMode
        End Get
        Set(ByVal value As ToolOptionsValues.AsmSumErrorMode)
            ' This uses the same IsDefined guard as SumSurfaceMode.
            If ([Enum].IsDefined(GetType(ToolOptionsValues.AsmSumErrorMode), value)) Then
                _SumErrorMode = value
            Else
                ' The fallback here is OnlyFirstError rather than NoErrors, and it matches the
                ' field's initial value below.
                _SumErrorMode = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError
            End If
        End Set
    End Property
    Private _SumErrorMode As ToolOptionsValues.AsmSumErrorMode = ToolOptionsValues.AsmSumErrorMode.OnlyFirstError

    ''' <summary>
    ''' The two skip settings work as a pair: a part or sheet metal element is skipped when its
    ''' property named here has the value held in SkipRecalculateParPropValue. Leaving either one at
    ''' a value no element carries means nothing is skipped by this rule.
    ''' </summary>
    <Description("Skip PAR or PSM elements with this property (value see 'SkipRecalculateParPropValue')."), Category("AssemblyOptions")> _
    Public Property SkipRecalculateParProp() As String = "Teamcenter-Elementtyp"

    <Description("Skip PAR or PSM elements with this property value (property name see 'SkipRecalculateParProp')."), Category("AssemblyOptions")> _
    Public Property SkipRecalculateParPropValue() As String = "Standard"

    ''' <summary>
    ''' The main scale is kept both as a variable under this name and, through the two properties
    ''' that follow, as a number and as text such as 1:5.
    ''' </summary>
    <Description("Name of variable for main scale (scale of first drawing view)."), Category("DraftOptions")> _
    Public Property DraftMainScaleVariableName() As String = "MainScale"

    <Description("Name of custom property for main scale number."), Category("DraftOptions")> _
    Public Property DraftMainScalePropertyNumName() As String = " "

    <Description("Name of custom property for main scale text (e.g. 1:5)."), Category("DraftOptions")> _
    Public Property DraftMainScalePropertyName() As String = "MainScale"

    ''' <summary>
    ''' Sheet size and sheet count describe the whole drawing rather than a single view.
    ''' </summary>
    <Description("Name of custom property for sheet size name (A1, A4, Legal ...)."), Category("DraftOptions")> _
    Public Property DraftSheetSizePropertyName() As String = "SheetSize"

    <Description("Name of custom property for the number of drawing sheets."), Category("DraftOptions")> _
    Public Property DraftSheetCountPropertyName() As String = "SheetCount"

    ''' <summary>
    ''' As the description's example shows, the list gives the main scale first and the other view
    ''' scales in parentheses separated by semicolons; views at 1:5, 1:1 and 5:1 give '1:5 (1:1 ;
    ''' 5:1)'.
    ''' </summary>
    <Description("Name of custom property for scale list, e.g. '1:5 (1:1 ; 5:1)'"), Category("DraftOptions")> _
    Public Property DraftScaleListPropertyName() As String = "ScaleList"

End Class
