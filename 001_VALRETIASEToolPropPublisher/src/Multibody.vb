' Reads a Solid Edge part or sheet-metal document through its Models, Constructions and
' FlatPatternModels collections, which are chosen by testing Doc.Type against the ordinary and
' synchronous part and sheet-metal constants; other document types yield False or Nothing.
' IsMultiBody counts design, construction and flat pattern bodies and reports whether there is
' more than one design body. GetSheetMeltalFlatModel picks the flat pattern model with the most
' features. The methods share no state.
Imports SolidEdgeFramework_VALRETIA
Imports SolidEdgePart_VALRETIA

Friend Class Multibody

    ' vraci true pokud jde o multibode dokument
    '  vystup udava pocet partvych, sheet a construction bodies
    Friend Shared Function IsMultiBody(Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument, ByRef PartModelCount As Integer,
                                       ByRef SheetMetalModelCount As Integer, ByRef ConstrModelCount As Integer,
                                       ByRef FlatPatternModelCount As Integer, ByRef IsDesignModelActive As Boolean) As Boolean

        Dim Models As SolidEdgePart_VALRETIA.Models = Nothing
        Dim ConstrModels As SolidEdgePart_VALRETIA.Constructions = Nothing
        Dim FlatModels As SolidEdgePart_VALRETIA.FlatPatternModels = Nothing

        ' Counts and the active flag are cleared first, so an early return leaves zeros or partial
        ' counts instead of the caller's old values.
        PartModelCount = 0
        SheetMetalModelCount = 0
        ConstrModelCount = 0
        FlatPatternModelCount = 0
        IsDesignModelActive = False
        ' An exception here is swallowed, and any collection not yet read stays Nothing; without
        ' Models the result is False.
        Try
            If Doc.Type = DocumentTypeConstants.igPartDocument Or
                    Doc.Type = DocumentTypeConstants.igSyncPartDocument Then
                Models = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
                ConstrModels = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Constructions
                FlatModels = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).FlatPatternModels
            ElseIf Doc.Type = DocumentTypeConstants.igSheetMetalDocument Or
                    Doc.Type = DocumentTypeConstants.igSyncSheetMetalDocument Then
                Models = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
                ConstrModels = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Constructions
                FlatModels = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).FlatPatternModels
            Else
                Return False
            End If
        Catch ex As Exception

        End Try
        ' Construction bodies are counted even when the document has no design models.
        If Not ConstrModels Is Nothing Then
            ConstrModelCount = ConstrModels.Count
        End If
        Dim Model As Model
        'otevreny Disabled design
        If Not Models Is Nothing AndAlso Models.Count > 0 Then
            For Each Model In Models
                ' A model that throws while being read is skipped and not counted.
                Try
                    ' One active model is enough to mark a design model as active, which later
                    ' limits the flat pattern count to 1.
                    If Model.IsModelActive Then
                        IsDesignModelActive = True
                    End If
                    If Model.BodyType = AddBodyTypeConstants.igBodyTypeSolid Then
                        PartModelCount = PartModelCount + 1
                    ElseIf Model.BodyType = AddBodyTypeConstants.igBodyTypeSheetMetal Then
                        SheetMetalModelCount = SheetMetalModelCount + 1
                    Else
                        ' A body that is neither solid nor sheet metal ends the scan at once with
                        ' False, keeping only the counts gathered so far.
                        Return False
                    End If
                Catch SynchroError As System.Exception
                End Try
            Next
            ' Flat patterns are counted only when design models exist: all of them when no design
            ' model is active, otherwise exactly 1.
            If Not FlatModels Is Nothing AndAlso FlatModels.Count > 0 Then
                If IsDesignModelActive = False Then
                    FlatPatternModelCount = FlatModels.Count
                Else
                    FlatPatternModelCount = 1
                End If
            End If
            ' Two or more design bodies make a multibody document; for example, 1 solid plus 1
            ' sheet-metal body gives 2 > 1, so True, while a single solid body gives False.
            Return PartModelCount + SheetMetalModelCount > 1
        Else
            Return False
        End If
    End Function

    Friend Shared Function GetDesignModels(Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As SolidEdgePart_VALRETIA.Models
        Dim Models As New List(Of SolidEdgePart_VALRETIA.Model)
        If Doc.Type = DocumentTypeConstants.igPartDocument Or
            Doc.Type = DocumentTypeConstants.igSyncPartDocument Then
           Return CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
        ElseIf Doc.Type = DocumentTypeConstants.igSheetMetalDocument Or
                Doc.Type = DocumentTypeConstants.igSyncSheetMetalDocument Then
           Return CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
        End If
        Return Nothing
    End Function

    ' oblibuje flatModel, ktery nachazi v mista, kde je nejvetsi pocet featur, naopak momentalne nehledi, jesli je v Flatu vice tel
    Friend Shared Function GetSheetMeltalFlatModel(Doc As SolidEdgeFramework_VALRETIA.SolidEdgeDocument) As SolidEdgePart_VALRETIA.FlatPatternModel
        Dim FlatModel As SolidEdgePart_VALRETIA.FlatPatternModel = Nothing
        Dim Models As SolidEdgePart_VALRETIA.Models = Nothing
        Dim FlatModels As SolidEdgePart_VALRETIA.FlatPatternModels = Nothing
        Dim b_Model As Boolean = False
        If Doc.Type = DocumentTypeConstants.igPartDocument Or
            Doc.Type = DocumentTypeConstants.igSyncPartDocument Then
            Models = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).Models
            FlatModels = CType(Doc, SolidEdgePart_VALRETIA.PartDocument).FlatPatternModels
        ElseIf Doc.Type = DocumentTypeConstants.igSheetMetalDocument Or
                Doc.Type = DocumentTypeConstants.igSyncSheetMetalDocument Then
            Models = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).Models
            FlatModels = CType(Doc, SolidEdgePart_VALRETIA.SheetMetalDocument).FlatPatternModels
        Else
            Return Nothing
        End If
        ' MaxFeatureIndex stays 0 when no flat model has any feature, and then Nothing is returned
        ' without logging.
        Dim MaxFeatureCount As Integer = 0
        Dim MaxFeatureIndex As Integer = 0
        ' Both collections must be non-empty, so a document with flat patterns but no design
        ' models gives Nothing.
        If Not Models Is Nothing AndAlso Models.Count > 0 And Not FlatModels Is Nothing AndAlso FlatModels.Count > 0 Then
            Dim i As Integer
            ' The collection is indexed from 1, and the strict > keeps the first of several flat
            ' models with equal feature counts; for example, counts 3, 5, 5 select index 2.
            For i = 1 To FlatModels.Count
                ' A flat model whose Features cannot be read is skipped.
                Try
                    If FlatModels.Item(i).Features.Count > MaxFeatureCount Then
                        FlatModel = FlatModels.Item(i)
                        MaxFeatureCount = FlatModel.Features.Count
                        MaxFeatureIndex = i
                    End If
                Catch ex As Exception
                End Try
            Next i
            If MaxFeatureIndex > 0 Then
                If Not FlatModels.Count < MaxFeatureIndex Then
                    FlatModel = FlatModels.Item(MaxFeatureIndex)
                    ' The chosen flat model is logged by its index; Models may hold fewer
                    ' bodies than there are flat models.
                    g_Logging.WriteLog(4, "Found Flat model: " & MaxFeatureIndex.ToString())
                Else
                    g_Logging.WriteLog(4, "No Flat model found")
                End If
            End If
        End If
        Return FlatModel
    End Function

End Class
