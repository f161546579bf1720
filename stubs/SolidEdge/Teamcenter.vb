' Stand-in for the Teamcenter connection of the CAD host (Application.SolidEdgeTCE) and for the
' Teamcenter server behind it, which can't be had here. A small working replacement: the server's
' items and the session are one plain XML file, the application's data-management file:
'   <DataManagement mode="Teamcenter" loggedIn="true" cache="cache">
'     <Type name="A2Part" display="Part"/>                      item types: name and display name
'     <Item id="100-001" revision="B" name="Bracket" type="A2Part" status="Released"
'           checkedOutBy="jdoe" file="bracket.par">             the model file, in the cache
'       <Drawing file="bracket.dft"/>                           a drawing of the item, in the cache
'     </Item>
'   </DataManagement>
' cache is relative to the file's folder (default: that folder). Offline (loggedIn="false") the
' cache still tells the item of each file, but the server's where-used can't be asked.
Imports System.Xml.Linq

Namespace SolidEdgeFramework_VALRETIA

    Public Class SolidEdgeTCE
        Private ReadOnly _App As Application

        Friend Sub New(app As Application)
            _App = app
        End Sub

        Private ReadOnly Property Data As XElement
            Get
                Return If(_App.DataManagementData(), New XElement("DataManagement"))
            End Get
        End Property

        ''' <summary>True when the session is logged in to the server, False offline.</summary>
        Public ReadOnly Property LoggedIn As Boolean
            Get
                Return CBool(If(Data.Attribute("loggedIn"), New XAttribute("x", False)))
            End Get
        End Property

        ''' <summary>The session's local cache folder ("" without a data-management file).</summary>
        Public ReadOnly Property CachePath As String
            Get
                Dim fileName As String = _App.DataManagementFileName()
                If fileName = "" Then Return ""
                Return SolidEdgeDocument.FileBeside(fileName, If(CStr(Data.Attribute("cache")), "."))
            End Get
        End Property

        ''' <summary>The item types, names and display names in the same order.</summary>
        Public Sub GetItemTypes(ByRef Names As String(), ByRef DisplayNames As String())
            Names = Data.Elements("Type").Select(Function(t) CStr(t.Attribute("name"))).ToArray()
            DisplayNames = Data.Elements("Type").Select(Function(t) CStr(t.Attribute("display"))).ToArray()
        End Sub

        ''' <summary>The item revision whose model file in the cache is FileName, Nothing for a file that
        ''' belongs to no item. The cache answers this on and offline.</summary>
        Public Function GetItem(FileName As String) As TCEItem
            Dim cache As String = CachePath
            Dim el As XElement = Data.Elements("Item").FirstOrDefault(Function(i) String.Equals(System.IO.Path.GetFullPath(System.IO.Path.Combine(cache, CStr(i.Attribute("file")))), System.IO.Path.GetFullPath(FileName), StringComparison.OrdinalIgnoreCase))
            Return If(el Is Nothing, Nothing, New TCEItem(el))
        End Function

        ''' <summary>The server's where-used: the drawing files (relative to the cache) of the item
        ''' revision. Needs the login.</summary>
        Public Function WhereUsedDrawings(ItemID As String, Revision As String) As String()
            If Not LoggedIn Then Throw New InvalidOperationException("Teamcenter is offline")
            Return Data.Elements("Item").Where(Function(i) CStr(i.Attribute("id")) = ItemID AndAlso CStr(i.Attribute("revision")) = Revision).Elements("Drawing").Select(Function(d) CStr(d.Attribute("file"))).ToArray()
        End Function
    End Class

    ''' <summary>An item revision of the server: id, revision, name, type, release status and the user
    ''' who has it checked out ("" when none).</summary>
    Public Class TCEItem
        Private ReadOnly _Item As XElement

        Friend Sub New(item As XElement)
            _Item = item
        End Sub

        Private Function Text(name As String) As String
            Return If(CStr(_Item.Attribute(name)), "")
        End Function

        Public ReadOnly Property ItemID As String
            Get
                Return Text("id")
            End Get
        End Property
        Public ReadOnly Property Revision As String
            Get
                Return Text("revision")
            End Get
        End Property
        Public ReadOnly Property Name As String
            Get
                Return Text("name")
            End Get
        End Property
        Public ReadOnly Property Type As String
            Get
                Return Text("type")
            End Get
        End Property
        Public ReadOnly Property Status As String
            Get
                Return Text("status")
            End Get
        End Property
        Public ReadOnly Property CheckedOutBy As String
            Get
                Return Text("checkedOutBy")
            End Get
        End Property
    End Class

End Namespace
