' Stand-in for the CAD host's variable table and units of measure: variables and dimensions of a
' document, stored in its XML file (values in SI units), formulas evaluated from the other
' variables, values formatted in the document's units.
Imports System.Xml.Linq
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SolidEdgeFramework_VALRETIA

    ''' <summary>&lt;Variables&gt;&lt;Variable name=".." value=".." unit="1" formula=".." comment=".." publish=".."/&gt;&lt;Dimension name=".." value=".." dimensionType=".."/&gt;&lt;/Variables&gt;</summary>
    Public Class Variables

        Private ReadOnly _Doc As SolidEdgeDocument

        Friend Sub New(doc As SolidEdgeDocument)
            _Doc = doc
        End Sub

        Private Shared ReadOnly PhysicalVariables As String()() = {New String() {"Mass", "3"}, New String() {"Volume", "56"}, New String() {"Surface_Area", "13"}}

        ''' <summary>The table; in a part or sheet-metal document with the system variables Mass, Volume
        ''' and Surface_Area, in an assembly with Mass and Volume, whose values are the document's
        ''' physical data.</summary>
        Private ReadOnly Property Table As XElement
            Get
                Dim el As XElement = _Doc.Section("Variables")
                Dim values As Double() = Nothing
                If TypeOf _Doc Is SolidEdgePart_VALRETIA.ModelDocument Then values = CType(_Doc, SolidEdgePart_VALRETIA.ModelDocument).PhysicalData()
                If TypeOf _Doc Is SolidEdgeAssembly_VALRETIA.AssemblyDocument Then values = CType(_Doc, SolidEdgeAssembly_VALRETIA.AssemblyDocument).PhysicalData()
                If values IsNot Nothing Then
                    For i As Integer = 0 To values.Length - 1
                        Dim v As XElement = el.Elements("Variable").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = PhysicalVariables(i)(0))
                        If v Is Nothing Then
                            v = New XElement("Variable", New XAttribute("name", PhysicalVariables(i)(0)), New XAttribute("unit", PhysicalVariables(i)(1)))
                            el.Add(v)
                        End If
                        v.SetAttributeValue("value", values(i).ToString("R", CultureInfo.InvariantCulture))
                    Next
                End If
                Return el
            End Get
        End Property

        Private Function Find(name As String) As XElement
            Return Table.Elements().FirstOrDefault(Function(e) CStr(e.Attribute("name")) = name)
        End Function

        ''' <summary>The variable or dimension of that name, or Nothing.</summary>
        Public Function Translate(Name As String) As Object
            Dim el As XElement = Find(Name)
            If el Is Nothing Then Return Nothing
            If el.Name = "Dimension" Then Return New SolidEdgeFrameworkSupport_VALRETIA.Dimension(el)
            Return New variable(Me, el)
        End Function

        ''' <summary>A new variable; a numeric formula is its value, any other is kept as formula.</summary>
        Public Function Add(Name As String, Formula As String, Optional UnitsType As Integer = UnitTypeConstants.igUnitDistance) As variable
            Dim v As New variable(Me, New XElement("Variable", New XAttribute("name", Name), New XAttribute("value", "0"), New XAttribute("unit", UnitsType)))
            Table.Add(v.Element)
            Dim number As Double
            If Double.TryParse(Formula, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then
                v.Value = number
            Else
                v.Formula = Formula
            End If
            Return v
        End Function

        ''' <summary>Writes the current value of each formula into the table, and the value of each
        ''' published variable or dimension into the custom property of its publish name.</summary>
        Friend Sub Refresh()
            Dim custom As New Properties(_Doc.Properties.SetElement("Custom"))
            For Each el As XElement In Table.Elements().ToList()
                Try
                    If CStr(el.Attribute("formula")) <> "" Then
                        el.SetAttributeValue("value", New variable(Me, el).Value.ToString("R", CultureInfo.InvariantCulture))
                    End If
                    If CStr(el.Attribute("publish")) <> "" Then
                        custom.SetValue(CStr(el.Attribute("publish")), Double.Parse(CStr(el.Attribute("value")), CultureInfo.InvariantCulture))
                    End If
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>Evaluates a formula of numbers, operators, brackets and variable names.</summary>
        Friend Function Evaluate(formula As String, depth As Integer) As Double
            If depth > 50 Then Throw New InvalidOperationException("Circular formula: " & formula)
            Dim expression As String = Regex.Replace(formula, "[\p{L}_][\p{L}\p{N}_]*",
                Function(m)
                    Dim el As XElement = Find(m.Value)
                    If el Is Nothing Then Throw New ArgumentException("Unknown variable in formula: " & m.Value)
                    Dim value As Double
                    If el.Name = "Variable" AndAlso CStr(el.Attribute("formula")) <> "" Then
                        value = Evaluate(CStr(el.Attribute("formula")), depth + 1)
                    Else
                        value = Double.Parse(CStr(el.Attribute("value")), CultureInfo.InvariantCulture)
                    End If
                    Return "(" & value.ToString("R", CultureInfo.InvariantCulture) & ")"
                End Function)
            Return Convert.ToDouble(New System.Data.DataTable().Compute(expression, ""), CultureInfo.InvariantCulture)
        End Function
    End Class

    Public Class variable
        Private ReadOnly _Owner As Variables
        Friend ReadOnly Element As XElement

        Friend Sub New(owner As Variables, el As XElement)
            _Owner = owner
            Element = el
        End Sub

        Public ReadOnly Property Type As ObjectType
            Get
                Return ObjectType.igVariable
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        ''' <summary>The value in SI units; with a formula, the formula's result.</summary>
        Public Property Value As Double
            Get
                If Formula <> "" Then Return _Owner.Evaluate(Formula, 0)
                Return Double.Parse(CStr(Element.Attribute("value")), CultureInfo.InvariantCulture)
            End Get
            Set(value As Double)
                Element.SetAttributeValue("formula", Nothing)
                Element.SetAttributeValue("value", value.ToString("R", CultureInfo.InvariantCulture))
            End Set
        End Property

        Public Property Formula As String
            Get
                Return If(CStr(Element.Attribute("formula")), "")
            End Get
            Set(value As String)
                Element.SetAttributeValue("formula", If(value = "", Nothing, value))
            End Set
        End Property

        Public Property UnitsType As Integer
            Get
                Return CInt(If(Element.Attribute("unit"), New XAttribute("unit", 1)))
            End Get
            Set(value As Integer)
                Element.SetAttributeValue("unit", value)
            End Set
        End Property

        ''' <summary>1 when the variable is published as a file property under ExposeName.</summary>
        Public Property Expose As Integer
            Get
                Return If(ExposeName = "", 0, 1)
            End Get
            Set(value As Integer)
                If value = 0 Then
                    Element.SetAttributeValue("publish", Nothing)
                ElseIf ExposeName = "" Then
                    Element.SetAttributeValue("publish", Name)
                End If
            End Set
        End Property

        Public Property ExposeName As String
            Get
                Return If(CStr(Element.Attribute("publish")), "")
            End Get
            Set(value As String)
                Element.SetAttributeValue("publish", If(value = "", Nothing, value))
            End Set
        End Property

        ''' <summary>The value as text; a formula that can't be evaluated throws.</summary>
        Public Sub GetValue(ByRef Value As String)
            Value = Me.Value.ToString(CultureInfo.InvariantCulture)
        End Sub

        Public Function GetComment() As String
            Return If(CStr(Element.Attribute("comment")), "")
        End Function

        Public Sub SetComment(Comment As String)
            Element.SetAttributeValue("comment", Comment)
        End Sub
    End Class

    ''' <summary>The document's units: &lt;Units distance="mm" mass="kg" area="mm^2" volume="mm^3" .. precision="2"/&gt;.</summary>
    Public Class UnitsOfMeasure
        Private ReadOnly _Doc As SolidEdgeDocument

        ' unit type -> (attribute, default unit); unit -> factor from SI
        Private Shared ReadOnly Kinds As New Dictionary(Of Integer, String()) From {
            {1, {"distance", "mm"}}, {2, {"angle", "deg"}}, {3, {"mass", "kg"}}, {4, {"time", "s"}},
            {13, {"area", "mm^2"}}, {37, {"velocity", "mm/s"}}, {56, {"volume", "mm^3"}}}
        Private Shared ReadOnly Factors As New Dictionary(Of String, Double) From {
            {"mm", 1000}, {"cm", 100}, {"m", 1}, {"in", 1 / 0.0254}, {"deg", 180 / Math.PI}, {"rad", 1},
            {"kg", 1}, {"g", 1000}, {"s", 1}, {"min", 1 / 60}, {"mm^2", 1000000.0}, {"cm^2", 10000}, {"m^2", 1},
            {"mm/s", 1000}, {"mm/min", 60000}, {"m/s", 1}, {"m/min", 60},
            {"mm^3", 1000000000.0}, {"cm^3", 1000000.0}, {"dm^3", 1000}, {"m^3", 1}}

        Friend Sub New(doc As SolidEdgeDocument)
            _Doc = doc
        End Sub

        ''' <summary>The value (SI) in the document's unit of that type, as "250.00 mm".</summary>
        Public Function FormatUnit(UnitType As Integer, Value As Double) As Object
            Dim units As XElement = _Doc.Section("Units", False)
            Dim precision As Integer = If(units Is Nothing OrElse units.Attribute("precision") Is Nothing, 2, CInt(units.Attribute("precision")))
            Dim kind As String() = Nothing
            If Not Kinds.TryGetValue(UnitType, kind) Then Return Value.ToString("F" & precision)
            Dim unit As String = If(units Is Nothing, Nothing, CStr(units.Attribute(kind(0))))
            If unit Is Nothing OrElse Not Factors.ContainsKey(unit) Then unit = kind(1)
            Return (Value * Factors(unit)).ToString("F" & precision) & " " & unit
        End Function
    End Class

End Namespace

Namespace SolidEdgeFrameworkSupport_VALRETIA

    ''' <summary>A dimension found by name in the variable table.</summary>
    Partial Public Class Dimension
        Friend ReadOnly Element As XElement

        Friend Sub New(el As XElement)
            Element = el
        End Sub

        Public ReadOnly Property Type As SolidEdgeFramework_VALRETIA.ObjectType
            Get
                Return SolidEdgeFramework_VALRETIA.ObjectType.igDimension
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        Public ReadOnly Property Value As Double
            Get
                Return Double.Parse(CStr(Element.Attribute("value")), CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property DimensionType As Integer
            Get
                Return CInt(If(Element.Attribute("dimensionType"), New XAttribute("x", 1)))
            End Get
        End Property

        Public Property Expose As Integer
            Get
                Return If(CStr(Element.Attribute("publish")) = "", 0, 1)
            End Get
            Set(value As Integer)
                Element.SetAttributeValue("publish", If(value = 0, Nothing, Name))
            End Set
        End Property
    End Class

End Namespace
