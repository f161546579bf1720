''' <summary>
''' Describes one part, sheet metal or assembly file kept in the file system, either unmanaged or
''' under built-in data management. When an open Solid Edge document is passed, it reads status,
''' checkout state, document number and revision from that document. The constructor reads localized
''' status and element names from shared BaseModelInfo fields, so those must be set before any
''' instance is built. FindDraftDocuments later searches for drawing files that use the model,
''' choosing the unmanaged or built-in search by IsUnmanged, and appends each hit to DependentFiles.
''' </summary>
Friend Class FileSystemModelInfo
    Inherits BaseModelInfo


    Public Sub New(OccDocInfo As SolidEdge.Model.OccurrenceDocumentInfo, ByVal Unmanged As Boolean, SEDoc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument)
        MyBase.New(OccDocInfo)


        IsUnmanged = Unmanged
        MyBase.ModelFile = New BaseFileInfo(OccDocInfo.FullFileName)
        MyBase.ModelFile.DatasetName = MyBase.ModelFile.Name


        ' Without an open document the status stays unknown. The status enum value is used as an
        ' index into the localized name list, so that list must follow the enum's order.
        Dim DocStatus = SolidEdgeFramework_VALRETIA.DocumentStatus.seDocumentUnknown
        If SEDoc IsNot Nothing Then
            DocStatus = SEDoc.Status
        End If
        MyBase.ModelFile.Status = L10NStatusNames(DocStatus)
        ElementTypeDisplayName = MyBase.L10NDefaultElementName
        MyBase.ModelFile.IsCheckedOut = (DocStatus = SolidEdgeFramework_VALRETIA.DocumentStatus.seDocumentCheckedOut)

        If SEDoc IsNot Nothing Then
            Try
                ' A checkout is attributed to the last user who saved the file. If that is someone
                ' else, IsCheckedOut is reset, so it means checked out by the current user only,
                ' and IsCheckedOutOther covers the other case.
                If MyBase.ModelFile.IsCheckedOut Then
                    MyBase.ModelFile.CheckedOutByUser = CType(SEDoc.SummaryInfo, SolidEdgeFramework_VALRETIA.SummaryInfo).LastSavedBy
                    MyBase.ModelFile.IsCheckedOutOther = Not IsCurrentUser(MyBase.ModelFile.CheckedOutByUser)
                    If MyBase.ModelFile.IsCheckedOutOther Then
                        MyBase.ModelFile.IsCheckedOut = False
                    End If
                End If


                MyBase.ItemID = CType(SEDoc.SummaryInfo, SolidEdgeFramework_VALRETIA.SummaryInfo).DocumentNumber
                MyBase.RevID = CType(SEDoc.SummaryInfo, SolidEdgeFramework_VALRETIA.SummaryInfo).RevisionNumber

                ' A name that is already set is kept; only a blank name falls back to the file
                ' name.
                If String.IsNullOrWhiteSpace(MyBase.ItemName) Then
                    MyBase.ItemName = MyBase.ModelFile.FileName
                End If
            Catch ex As Exception
                ' A summary that cannot be read is shown as for a document that is not open.
                MyBase.ItemID = "?"
                MyBase.RevID = "?"
                MyBase.ItemName = MyBase.ModelFile.FileName
            End Try

        Else
            MyBase.ItemID = "?"
            MyBase.RevID = "?"
            MyBase.ItemName = MyBase.ModelFile.FileName
        End If

    End Sub

    Public Property IsUnmanged As Boolean

    Friend Overrides Sub FindDraftDocuments(SEAppl As SolidEdgeFramework_VALRETIA.Application)
        If IsUnmanged Then
            FindUnmangedDraftFiles(SEAppl)
        Else
            FindBiDMDraftFiles(SEAppl)
        End If

    End Sub

    Private Sub FindUnmangedDraftFiles(SEAppl As SolidEdgeFramework_VALRETIA.Application)
        Dim AllDrftFiles = SE_NotManged.FindWhereUsedDFT(SEAppl, MyBase.ModelFile.FullFileName)

        ' Each call appends to DependentFiles. HasDraft becomes True once any drawing is found and
        ' is left as it was when none is found.
        For Each DftFile In AllDrftFiles
            Dim BFI As New BaseFileInfo(DftFile)
            BFI.DatasetName = BFI.Name
            MyBase.DependentFiles.Add(BFI)
            Me.HasDraft = True
        Next


    End Sub

    Private Sub FindBiDMDraftFiles(SEAppl As SolidEdgeFramework_VALRETIA.Application)
        Dim AllDrftFiles = SE_BiDM.FindWhereUsedDFT(SEAppl, MyBase.ModelFile.FullFileName)

        For Each DftFile In AllDrftFiles
            Dim BFI As New BaseFileInfo(DftFile)
            BFI.DatasetName = BFI.Name
            MyBase.DependentFiles.Add(BFI)
            Me.HasDraft = True
        Next
    End Sub

    Friend Shared Function IsCurrentUser(LastSavingUser As String) As Boolean
        Dim CurrentUser As String = Security.Principal.WindowsIdentity.GetCurrent().Name
        If CurrentUser.Contains("\") Then
            CurrentUser = CurrentUser.Substring(CurrentUser.LastIndexOf("\") + 1)
        End If

        Return CurrentUser = LastSavingUser

    End Function

End Class
