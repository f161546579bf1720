' Extension methods map enum values to and from their DescriptionAttribute text, falling back to
' the member name when no description exists. The reverse lookups scan every value of the
' argument's enum type through GetEnumDescription.
Imports System.ComponentModel

Module ExtensionsEnum
    <System.Runtime.CompilerServices.Extension> _
    Friend Function GetEnumDescription(ByVal EnumConstant As [Enum]) As String

        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())

        Dim aattr() As DescriptionAttribute = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        Return If(aattr.Length > 0, aattr(0).Description, EnumConstant.ToString())

    End Function

    ''' <summary>
    ''' Get Enumerator Value by Description
    ''' </summary>
    ''' <param name="Descr">CString</param>
    ''' <returns>Integer Value</returns>
    <System.Runtime.CompilerServices.Extension> _
    Friend Function GetByEnumDescription(ByVal EnumConstant As [Enum], ByVal Descr As String) As Int32
        ' Only the argument's type is used. The first matching value is returned, or 0 when
        ' nothing matches, which cannot be told apart from a member whose value is 0.
        Dim EnumValues As Object = System.[Enum].GetValues(EnumConstant.GetType())
        For i As Integer = 0 To EnumValues.length - 1
            If GetEnumDescription(EnumValues(i)) = Descr Then
                Return CInt(EnumValues(i))
            End If
        Next
        Return 0
    End Function
    <System.Runtime.CompilerServices.Extension> _
    Friend Function HasEnumDescription(ByVal EnumConstant As [Enum], ByVal Descr As String) As Boolean
        ' Same scan, reporting only whether a match exists, so callers can separate "not found"
        ' from a 0 result.
        Dim EnumValues As Object = System.[Enum].GetValues(EnumConstant.GetType())
        For i As Integer = 0 To EnumValues.length - 1
            If GetEnumDescription(EnumValues(i)) = Descr Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
