''' <summary>
''' Holds the enumerations that option values are picked from: unit choices whose members each carry
''' a Description attribute with the unit's written symbol, plus two modes for assembly sums.
''' </summary>
Public Class ToolOptionsValues

    Public Enum LengthUnits
        <ComponentModel.Description("mm")> mm
        <ComponentModel.Description("cm")> cm
        <ComponentModel.Description("m")> m
    End Enum

    Public Enum SurfaceUnits
        ''' <summary>
        ''' Names cannot hold a caret or slash, so members use a trailing digit or underscore while
        ''' the Description keeps the written form, such as mm^2 or mm/s.
        ''' </summary>
        <ComponentModel.Description("mm^2")> mm2
        <ComponentModel.Description("cm^2")> cm2
        <ComponentModel.Description("m^2")> m2
    End Enum

    Public Enum VolumeUnits
        <ComponentModel.Description("mm^3")> mm3
        <ComponentModel.Description("cm^3")> cm3
        <ComponentModel.Description("dm^3")> dm3
        <ComponentModel.Description("m^3")> m3
    End Enum

    Public Enum MassUnits
        <ComponentModel.Description("kg")> kg
        <ComponentModel.Description("g")> g
    End Enum

    Public Enum TimeUnits
        <ComponentModel.Description("s")> s
        <ComponentModel.Description("min")> min
    End Enum

    Public Enum VelocityUnits
        <ComponentModel.Description("mm/s")> mm_s
        <ComponentModel.Description("mm/min")> mm_min
        <ComponentModel.Description("m/s")> m_s
        <ComponentModel.Description("m/min")> m_min
    End Enum

    Public Enum AsmSumSurfaceMode
        ''' <summary>
        ''' Members get default values 0 to 3 in declared order, so reordering changes their
        ''' numbers.
        ''' </summary>
        NoSurfaceSum
        SurfaceSumPSM
        SurfaceSumPAR
        SurfaceSumAll
    End Enum

    Public Enum AsmSumErrorMode
        ''' <summary>
        ''' Explicit values make this -1, 0 or 1 instead of the default 0, 1, 2.
        ''' </summary>
        NoErrors = -1
        OnlyFirstError = 0
        AllErrors = 1
    End Enum

End Class
