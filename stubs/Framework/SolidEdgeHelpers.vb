' Replacement of the maker's helpers for documents: file properties by set and name, custom
' properties, variables created and published. They work through the CAD host's document API.
Imports SolidEdgeFramework_VALRETIA

Namespace VALRETIA.SolidEdge.Basic

    Public Module SEProperties

        Public Enum eFileProperties
            igFilePropAuthor
            igFileAuthor
        End Enum

        Private Const CUSTOM_SET As String = "Custom"

        Private Sub PropertyOfID(ID As eFileProperties, ByRef SetName As String, ByRef Name As String)
            SetName = "SummaryInformation"
            Name = "Author"
        End Sub

        ''' <summary>The property's text ("" when missing), also returned in Value.</summary>
        Public Function GetDocPropertyByID(Doc As Object, ID As eFileProperties, ByRef Value As String) As String
            Dim setName As String = "", name As String = ""
            PropertyOfID(ID, setName, name)
            Value = CStr(If(GetDocPropertyByName(Doc, setName, name), ""))
            Return Value
        End Function

        Public Sub SetDocPropertyByID(Doc As Object, ID As eFileProperties, Value As Object)
            Dim setName As String = "", name As String = ""
            PropertyOfID(ID, setName, name)
            SetDocPropertyByName(Doc, setName, name, Value)
        End Sub

        ''' <summary>The value of a property in a set (set name in any case), Nothing when missing.</summary>
        Public Function GetDocPropertyByName(Doc As Object, Collection As String, Name As String) As String
            Dim prop As [Property] = CType(Doc, SolidEdgeDocument).Properties.Item(Collection).Item(Name)
            Return If(prop Is Nothing, Nothing, CStr(prop.Value))
        End Function

        ''' <summary>Sets a property of a set, adding it when missing.</summary>
        Public Sub SetDocPropertyByName(Doc As Object, Collection As String, Name As String, Value As Object)
            If String.IsNullOrEmpty(Name) Then Return
            Dim props As Properties = CType(Doc, SolidEdgeDocument).Properties.Item(Collection)
            Dim prop As [Property] = props.Item(Name)
            If prop Is Nothing Then
                props.Add(Name, Value)
            Else
                prop.Value = Value
            End If
        End Sub

        ''' <summary>A custom property as text, "" when missing.</summary>
        Public Function GetDocCustomProperty(Doc As Object, Name As String) As String
            Return CStr(If(GetDocPropertyByName(Doc, CUSTOM_SET, Name), ""))
        End Function

        Public Sub SetDocCustomProperty(Doc As Object, Name As String, Value As Object)
            SetDocPropertyByName(Doc, CUSTOM_SET, Name, Value)
        End Sub

        Public Sub DeleteDocCustomProperty(Doc As Object, Name As String)
            If String.IsNullOrEmpty(Name) Then Return
            Dim prop As [Property] = CType(Doc, SolidEdgeDocument).Properties.Item(CUSTOM_SET).Item(Name)
            If prop IsNot Nothing Then prop.Delete()
        End Sub

    End Module

End Namespace

Namespace VALRETIA.SolidEdge.Model

    Public Module SEVariables

        Public Function bTestVariableExists(Doc As Object, Name As String) As Boolean
            If String.IsNullOrEmpty(Name) Then Return False
            Return CType(Doc, SolidEdgeDocument).Variables.Translate(Name) IsNot Nothing
        End Function

        ''' <summary>The variable of that name, created (value 0) when missing and DoCreate is set;
        ''' a publish name and a comment are set when given. Nothing when it doesn't exist.</summary>
        Public Function CreateVariable(Doc As Object, Name As String, UnitType As Integer, PublishName As String, Comment As String, DoCreate As Boolean) As variable
            Dim vars As Variables = CType(Doc, SolidEdgeDocument).Variables
            Dim var As variable = TryCast(vars.Translate(Name), variable)
            If var Is Nothing Then
                If Not DoCreate Then Return Nothing
                var = vars.Add(Name, "0", UnitType)
            End If
            If Not String.IsNullOrEmpty(PublishName) Then var.ExposeName = PublishName
            If Not String.IsNullOrEmpty(Comment) Then var.SetComment(Comment)
            Return var
        End Function

    End Module

End Namespace
