''' <summary>
''' Inspects Solid Edge part and sheet metal documents to count their bodies, tell whether they hold
''' more than one body, and pick a flat pattern. All three shared functions branch the same way on
''' document type. They read the Models collection, and where needed Constructions and
''' FlatPatternModels, from either a PartDocument or a SheetMetalDocument, and give up with False or
''' Nothing for any other type. They keep no state between calls, so they can be called in any
''' order.
''' </summary>
Class Multibody

    ''' <summary>
    ''' Ist das Dokument mulibody
    ''' </summary>
    ''' <param name="Doc"></param>
    ''' <param name="PartModelCount"></param>
    ''' <param name="SheetMetalModelCount"></param>
    ''' <param name="ConstrModelCount"></param>
    ''' <param name="FlatPatternModelCount"></param>
    ''' <param name="IsDesignModelActive"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsMultiBody(Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument,
                                       ByRef PartModelCount As Integer,
                                       ByRef SheetMetalModelCount As Integer,
                                       ByRef ConstrModelCount As Integer,
                                       ByRef FlatPatternModelCount As Integer,
                                       ByRef IsDesignModelActive As Boolean) As Boolean
        Dim Models As SolidEdgePart_VALRETIA.Models = Nothing
        Dim Constructions As SolidEdgePart_VALRETIA.Constructions = Nothing
        Dim FlatPatterns As SolidEdgePart_VALRETIA.FlatPatternModels = Nothing

        ' All outputs are reset first, so a caller reading them after the early False for an
        ' unsupported type sees zeros and False rather than earlier values.
        PartModelCount = 0
        SheetMetalModelCount = 0
        ConstrModelCount = 0
        FlatPatternModelCount = 0
        IsDesignModelActive = False

        ' Any exception while reading the collections is swallowed. The affected collections stay
        ' Nothing, and a Nothing Models collection ends in the final Return False.
        Try


            If Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
                Models = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
                Constructions = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Constructions
                FlatPatterns = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).FlatPatternModels
            ElseIf Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
                Models = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
                Constructions = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Constructions
                FlatPatterns = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).FlatPatternModels
            Else
                Return False
            End If

        Catch ex As Exception

        End Try


        ' Constructions are only counted here; they never affect the return value.
        If Constructions IsNot Nothing Then
            ConstrModelCount = Constructions.Count
        End If

        If Models IsNot Nothing Then
            If Models.Count > 0 Then
                For Each myModel As SolidEdgePart_VALRETIA.Model In Models
                    ' A model whose properties throw is skipped by the empty Catch and counted as
                    ' neither kind.
                    Try
                        ' IsDesignModelActive becomes True if any model reports itself active; it
                        ' later caps the reported flat pattern count.
                        If myModel.IsModelActive Then IsDesignModelActive = True

                        ' Body Type check

                        If myModel.BodyType = SolidEdgePart_VALRETIA.AddBodyTypeConstants.igNormalBody Then
                            PartModelCount += 1
                        ElseIf myModel.BodyType = SolidEdgePart_VALRETIA.AddBodyTypeConstants.igSheetMetalBody Then
                            SheetMetalModelCount += 1
                        Else
                            ' A body type other than normal or sheet metal ends the whole check
                            ' with False, leaving the counts where the loop stopped. The Return
                            ' works from inside the Try because only exceptions are caught.
                            Return False
                        End If

                    Catch
                    End Try

                Next

                ' Flat patterns are counted only when at least one model exists. With a design
                ' model active the count is reported as 1 whatever the collection holds, so three
                ' flat patterns give 1 when active and 3 otherwise.
                If FlatPatterns IsNot Nothing Then
                    If FlatPatterns.Count > 0 Then
                        If Not IsDesignModelActive Then
                            FlatPatternModelCount = FlatPatterns.Count
                        Else
                            FlatPatternModelCount = 1
                        End If

                    End If
                End If


                ' More than one body of either kind counts as multibody: 2 normal bodies give
                ' True, 1 normal plus 1 sheet metal gives True, and a single body of either kind
                ' gives False.
                Return ((PartModelCount + SheetMetalModelCount) > 1)

            Else
                Return False
            End If


        Else
            Return False
        End If



    End Function

    ''' <summary>
    ''' Finde Design Model
    ''' </summary>
    ''' <param name="Doc">Dokument</param>
    ''' <returns>Design Model oder nothing</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetDesignModels(ByVal Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As SolidEdgePart_VALRETIA.Models

        Dim DesignModels As New List(Of SolidEdgePart_VALRETIA.Model)

        ' Returns the document's whole Models collection, not a filtered list, and Nothing for any
        ' type other than part or sheet metal.
        If Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
            Return CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
        ElseIf Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            Return CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Findet Sheetmetal Flat Pattern Model
    ''' </summary>
    ''' <param name="Doc">Quelldokument</param>
    ''' <returns>gefundenes Flat Pattern Model</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSheetMeltalFlatModel(ByVal Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As SolidEdgePart_VALRETIA.FlatPatternModel
        Dim ThisFlatPattern As SolidEdgePart_VALRETIA.FlatPatternModel = Nothing
        Dim FlatPatternModels As SolidEdgePart_VALRETIA.FlatPatternModels = Nothing
        Dim SheetModels As SolidEdgePart_VALRETIA.Models = Nothing
        Dim MaxFeatureCount As Integer

        If Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igPartDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncPartDocument Then
            SheetModels = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
            FlatPatternModels = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).FlatPatternModels
        ElseIf Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSheetMetalDocument Or Doc.Type = SolidEdgeFramework_VALRETIA.DocumentTypeConstants.igSyncSheetMetalDocument Then
            SheetModels = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
            FlatPatternModels = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).FlatPatternModels
        Else
            Return Nothing
        End If

        ' BestIndex stays 0 until a flat pattern with at least one feature is found, so a document
        ' whose flat patterns all have zero features yields Nothing.
        MaxFeatureCount = 0
        Dim BestIndex As Integer = 0

        If SheetModels IsNot Nothing AndAlso SheetModels.Count > 0 And FlatPatternModels IsNot Nothing AndAlso FlatPatternModels.Count > 0 Then

            ' Find the best Flat model
            For PatternIndex As Integer = 1 To FlatPatternModels.Count
                ' A flat pattern whose features can't be read is skipped and cannot become the
                ' winner.
                Try
                    If FlatPatternModels.Item(PatternIndex).Features.Count > MaxFeatureCount Then
                        ThisFlatPattern = FlatPatternModels.Item(PatternIndex)
                        MaxFeatureCount = ThisFlatPattern.Features.Count
                        BestIndex = PatternIndex
                    End If

                Catch ex As Exception

                End Try
            Next

            If BestIndex > 0 Then
                ' The model at BestIndex is paired with the flat pattern at the same index only to
                ' name its body in the log. ThisFlatPattern already holds the winner from the
                ' loop, so it is returned whichever log line is written.
                If SheetModels.Count >= BestIndex Then
                    ThisFlatPattern = FlatPatternModels.Item(BestIndex)
                    g_Logging.WriteLog(4, "Found Flat model from  : " & SheetModels.Item(BestIndex).BodyName)
                Else
                    g_Logging.WriteLog(4, "No Flat model found")
                End If

            End If
        End If

        Return ThisFlatPattern
    End Function

End Class
