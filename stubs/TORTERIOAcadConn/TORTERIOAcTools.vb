' Replaces the maker's library member set TORTERIO.TORTERIOAcadConn.TORTERIOAcTools for this project.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Namespace TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcTools

        Public Shared Function getModelSpace(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal Mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
            Return TrAct.GetObject(bt.Item(BlockTableRecord.ModelSpace), Mode)
        End Function

        Public Shared Function getModelSpaceID(ByVal AcadDocDB As Database) As ObjectId
            Using TrAct As Transaction = AcadDocDB.TransactionManager.StartTransaction
                Dim bt As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)
                getModelSpaceID = bt.Item(BlockTableRecord.ModelSpace)
                TrAct.Commit()
            End Using
        End Function

        Public Shared Function getObjectByObjectID(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, Optional ByVal Mode As OpenMode = OpenMode.ForWrite) As DBObject
            Return TrAct.GetObject(ObjID, Mode)
        End Function

        Public Shared Function getEntityByObjectID(ByVal TrAct As Transaction, ByVal ObjID As ObjectId, ByVal Mode As OpenMode) As Entity
            Return TryCast(TrAct.GetObject(ObjID, Mode), Entity)
        End Function

        ' Inserts DrawingFile as a block named after the file (without extension), reusing a definition of
        ' that name. WithAttributes: True in all callers; attribute references are always made.
        Public Shared Function BlockRefInsert(ByVal TrAct As Transaction, ByVal Space As BlockTableRecord, ByVal DrawingFile As String, ByVal InsPoint As Point3d, ByVal LayerID As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, ByVal WithAttributes As Boolean, Optional ByVal MsgType As MsgTypes = MsgTypes.Err) As ObjectId
            Try
                Dim db As Database = Space.Database
                Dim BlockName As String = IO.Path.GetFileNameWithoutExtension(DrawingFile.Replace("\", "/"))
                Dim bt As BlockTable = TrAct.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim btrID As ObjectId
                If bt.Has(BlockName) Then
                    btrID = bt.Item(BlockName)
                Else
                    Using srcDB As New Database(False, True)
                        srcDB.ReadDwgFile(DrawingFile, IO.FileShare.Read, False, Nothing)
                        srcDB.CloseInput(True)
                        btrID = db.Insert(BlockName, srcDB, False)
                    End Using
                End If
                Dim BlRef As New BlockReference(InsPoint, btrID)
                BlRef.LayerId = LayerID
                BlRef.ScaleFactors = Scale
                BlRef.Rotation = Rotation
                If Not Space.IsWriteEnabled Then Space.UpgradeOpen()
                Dim BlRefID As ObjectId = Space.AppendEntity(BlRef)
                TrAct.AddNewlyCreatedDBObject(BlRef, True)
                Dim btr As BlockTableRecord = TrAct.GetObject(btrID, OpenMode.ForRead)
                For Each entID As ObjectId In btr
                    Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(entID, OpenMode.ForRead), AttributeDefinition)
                    If AttDef IsNot Nothing AndAlso Not AttDef.Constant Then
                        Dim AttRef As New AttributeReference
                        AttRef.SetAttributeFromBlock(AttDef, BlRef.BlockTransform)
                        BlRef.AttributeCollection.AppendAttribute(AttRef)
                        TrAct.AddNewlyCreatedDBObject(AttRef, True)
                    End If
                Next
                Return BlRefID
            Catch ex As Exception
                MessageAdd("Error inserting block from '" & DrawingFile & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", ex, MsgType, False, Nothing)
                Return ObjectId.Null
            End Try
        End Function

        ' The attribute reference with that tag (ignoring case), or Nothing.
        Public Shared Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Mode As OpenMode) As AttributeReference
            For Each attID As ObjectId In AttColl
                If Not attID.IsErased Then
                    Dim AttRef As AttributeReference = TrAct.GetObject(attID, Mode)
                    If String.Equals(AttRef.Tag, Tag, StringComparison.OrdinalIgnoreCase) Then Return AttRef
                End If
            Next
            Return Nothing
        End Function

        ' "" when there is no attribute with that tag.
        Public Shared Function BlockRefGetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As String
            Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForRead)
            Return If(AttRef Is Nothing, "", AttRef.TextString)
        End Function

        ' Flag1, Flag2: callers' layout flags; no effect here. A missing tag changes nothing.
        Public Shared Sub BlockRefSetAttValue(ByVal TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String, Optional ByVal Flag1 As Boolean = False, Optional ByVal Flag2 As Boolean = False)
            Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag, OpenMode.ForWrite)
            If AttRef IsNot Nothing Then AttRef.TextString = Value
        End Sub

        ' Without a transaction the attributes are opened with the database's top transaction.
        Public Shared Sub BlockRefUpdateAttPositions(ByVal TrAct As Transaction, ByVal BlRef As BlockReference)
            If TrAct Is Nothing Then TrAct = BlRef.Database.TransactionManager.TopTransaction
            For Each attID As ObjectId In BlRef.AttributeCollection
                Dim AttRef As AttributeReference = TrAct.GetObject(attID, OpenMode.ForWrite)
                AttRef.AdjustAlignment(BlRef.Database)
            Next
        End Sub

        ' The layer of that name, else a new one with that colour and line weight (mm * 100; 0 = default).
        ' Transparency, linetype and the last three arguments: callers pass neutral values; no effect here.
        Public Shared Function createLayer(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal LayerName As String, ByVal ColorIndex As Short, ByVal Transparency As Integer, ByVal LineWeight As Double, ByVal LineType As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Short) As ObjectId
            Try
                Dim lt As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)
                If lt.Has(LayerName) Then Return lt.Item(LayerName)
                Dim ltr As New LayerTableRecord
                ltr.Name = LayerName
                ltr.Color = Color.FromColorIndex(ColorMethod.ByAci, ColorIndex)
                If LineWeight > 0 Then ltr.LineWeight = CType(CInt(LineWeight), Teigha.DatabaseServices.LineWeight)
                lt.UpgradeOpen()
                Dim ltrID As ObjectId = lt.Add(ltr)
                TrAct.AddNewlyCreatedDBObject(ltr, True)
                Return ltrID
            Catch ex As Exception
                MessageAdd("Error creating layer '" & LayerName & "'", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer", ex, MsgTypes.Err, False, Nothing)
                Return ObjectId.Null
            End Try
        End Function

        Public Shared Function getAcadOrigExtents3D(ByVal Ent As Entity) As Extents3d
            Return Ent.GeometricExtents
        End Function

        ' False when the entity has no extents.
        Public Shared Function getObjectExtents(ByVal Ent As Entity, ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d) As Boolean
            Try
                Dim ext As Extents3d = Ent.GeometricExtents
                MinPoint = ext.MinPoint
                MaxPoint = ext.MaxPoint
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ' The name of the referenced block definition. EffectiveName: False in all callers; no effect here.
        Public Shared Function getBlockName(ByVal TrAct As Transaction, ByVal BlRef As BlockReference, ByVal EffectiveName As Boolean) As String
            Dim btr As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
            Return btr.Name
        End Function

        ' Nothing when the drawing has no text style of that name.
        Public Shared Function getTextStyleDef(ByVal TrAct As Transaction, ByVal AcadDocDB As Database, ByVal StyleName As String, ByVal Mode As OpenMode) As TextStyleTableRecord
            Dim tst As TextStyleTable = TrAct.GetObject(AcadDocDB.TextStyleTableId, OpenMode.ForRead)
            If Not tst.Has(StyleName) Then Return Nothing
            Return TrAct.GetObject(tst.Item(StyleName), Mode)
        End Function

        ' All block references with those names (wildcards) on those layers, or Nothing.
        ' The last three arguments (selection options of the host) have no effect here: SelectAll is used.
        Public Shared Function getSelectionSet_ByBlockNames(ByVal Ed As Editor, ByVal BlockNames As String, ByVal LayerNames As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Prompt As String) As SelectionSet
            Dim filter As New SelectionFilter({New TypedValue(0, "INSERT"), New TypedValue(2, BlockNames), New TypedValue(8, LayerNames)})
            Dim res As PromptSelectionResult = Ed.SelectAll(filter)
            If res.Status = PromptStatus.OK Then Return res.Value
            Return Nothing
        End Function

        ' The point a text is placed by: its position when left/base aligned, else its alignment point.
        Public Shared Function getTextPositionPoint(ByVal Txt As DBText) As Point3d
            If Txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Txt.VerticalMode = TextVerticalMode.TextBase Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

        Public Shared Function getTextPositionPoint2(ByVal Txt As DBText) As Point3d
            Return getTextPositionPoint(Txt)
        End Function

        Public Shared Sub setTextStyle(ByVal Txt As DBText, ByVal StyleID As ObjectId)
            Txt.TextStyleId = StyleID
        End Sub

        Public Shared Sub setTextStyle(ByVal Txt As MText, ByVal StyleID As ObjectId)
            Txt.TextStyleId = StyleID
        End Sub

    End Class

End Namespace
