' Replacement of the maker's helper for named attributes on host objects: one attribute set (the
' list named AttributeListName) of an object that has AttributeSets, such as a drawing sheet of
' the CAD host's stand-in.
Imports SolidEdgeFramework_VALRETIA

Namespace VALRETIA.SolidEdge.Model

    Public Class SEAttributes

        ''' <summary>The attribute set the other members work on.</summary>
        Public Property AttributeListName As String = ""

        Private Function GetList(Obj As Object, Create As Boolean) As AttributeSet
            Dim sets As AttributeSets = Obj.AttributeSets
            Dim list As AttributeSet = sets.Item(AttributeListName)
            If list Is Nothing AndAlso Create Then list = sets.Add(AttributeListName)
            Return list
        End Function

        ''' <summary>The number of attributes in the set, 0 when the object has no such set.</summary>
        Public Function AttributesCount(Obj As Object) As Integer
            Dim list As AttributeSet = GetList(Obj, False)
            Return If(list Is Nothing, 0, list.Count)
        End Function

        ''' <summary>The attribute's text, "" when it is missing.</summary>
        Public Function GetAttributeByName(Obj As Object, Name As String) As String
            Dim list As AttributeSet = GetList(Obj, False)
            Dim attr As Attribute = If(list Is Nothing, Nothing, list.Item(Name))
            Return If(attr Is Nothing, "", attr.Value)
        End Function

        ''' <summary>Sets the attribute's text, creating the set and the attribute when missing.</summary>
        Public Sub SetAttributeByName(Obj As Object, Name As String, Value As String)
            Dim list As AttributeSet = GetList(Obj, True)
            Dim attr As Attribute = list.Item(Name)
            If attr Is Nothing Then attr = list.Add(Name)
            attr.Value = Value
        End Sub

        Public Sub DeleteAttributeByName(Obj As Object, Name As String)
            Dim list As AttributeSet = GetList(Obj, False)
            If list IsNot Nothing Then list.Remove(Name)
        End Sub

        ''' <summary>True when the set holds the attribute; Index is its position (1-based), else 0.</summary>
        Public Function IsAttributePresent(Obj As Object, Name As String, ByRef Index As Integer) As Boolean
            Index = 0
            Dim list As AttributeSet = GetList(Obj, False)
            If list Is Nothing Then Return False
            For i As Integer = 1 To list.Count
                If list.Item(i).Name = Name Then
                    Index = i
                    Return True
                End If
            Next
            Return False
        End Function

    End Class

End Namespace
