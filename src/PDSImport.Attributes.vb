' Fills block attributes from loose text placed near them and reshapes the model space of a Teigha
' database. The attribute matcher gathers every model-space DBText and MText. For each blank
' attribute (or, on request, every attribute) of every block reference, it measures the attribute,
' picks the best-placed text, copies that text's string into the attribute and erases the text.
' Values from the title block reference are returned keyed by upper-case tag. Other routines write
' or create an invisible attribute on the title block, move entities off layers matching a
' sketch-layer pattern, and scale or shift all of model space. Each top-level routine opens its
' own transaction, commits only on its success path and disposes it in Finally, while the two
' collection helpers work inside a transaction supplied by the caller.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

Partial Public Class PDSImport
    ''' <summary>
    ''' Returns the title block's attribute values keyed by upper-case tag. It returns Nothing when
    ''' there are no block references or no texts, when the title block yields no attributes, or on
    ''' an error. As a side effect on the whole drawing, filled attributes receive the text's string
    ''' and each matched text entity is erased. MaxDistX limits horizontal reach (shrunk per text),
    ''' MaxDistY caps the vertical containment slack, and DoDraw forces a Draw of the attribute
    ''' before its extents are read.
    ''' </summary>
    Private Shared Function getBlockAttributesFromText(ByRef AcadDocDB As Database, ByVal TitleBlRefID As ObjectId, ByVal MaxDistX As Double, ByVal MaxDistY As Double, ByVal DoDraw As Boolean, ByVal overwriteAttributesContent As Boolean) As Collection
        Dim TAttributes As Collection = Nothing

        Dim TrAct As Transaction = Nothing
        Try
            ' All edits below happen in this single transaction and persist only through the
            ' Commit inside the If further down; otherwise the disposal in Finally discards them.
            TrAct = AcadDocDB.TransactionManager.StartTransaction()

            '1. Get all block-insertions
            Dim BlRefs As DBObjectCollection = getDBObjByType(TrAct, AcadDocDB, GetType(BlockReference))
            Dim DBTexts As DBObjectCollection = getDBObjByType(TrAct, AcadDocDB, GetType(DBText))
            Dim MTexts As DBObjectCollection = getDBObjByType(TrAct, AcadDocDB, GetType(MText))

            ' MTexts are merged into the DBText collection so that one loop scans both kinds; the
            ' Select Case on the runtime type name later tells them apart.
            If Not MTexts Is Nothing Then
                If MTexts.Count > 0 Then
                    For Each o As DBObject In MTexts
                        DBTexts.Add(o)
                    Next
                End If
            End If
            ' With no block references or no texts there is nothing to match, so the transaction
            ' is never committed and the result stays Nothing.
            If BlRefs.Count > 0 And DBTexts.Count > 0 Then
                For Each bl As BlockReference In BlRefs
                    If Not bl.AttributeCollection Is Nothing Then
                        If bl.AttributeCollection.Count > 0 Then
                            For Each AttrID As ObjectId In bl.AttributeCollection
                                ' Opened for write because the attribute's string is overwritten,
                                ' first with a placeholder and later possibly with the matched
                                ' text.
                                Dim AttTxt As AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AttrID, OpenMode.ForWrite)
                                ' The original content is kept so it can be restored when no text
                                ' matches.
                                Dim ContentStr As String = AttTxt.TextString

                                ' Only blank attributes are filled unless
                                ' overwriteAttributesContent is True, but every attribute still
                                ' reaches the title-block collection step further down.
                                If AttTxt.TextString.Trim.Length = 0 OrElse overwriteAttributesContent = True Then
                                    Dim attrMatch As Boolean = False

                                    'The only way to get the position of an attribute is to move it to a faraway place 
                                    'and draw it so that it does not disturb...
                                    AttTxt.TextString = "X"
                                    ' The one-character "X" placeholder set above, plus
                                    ' AdjustAlignment, gives even an empty attribute real geometry
                                    ' whose extents can be measured.
                                    AttTxt.AdjustAlignment(AttTxt.Database)
                                    If DoDraw = True Then
                                        AttTxt.Draw()
                                    End If
                                    Dim ext1 As Point3d
                                    Dim ext2 As Point3d
                                    ' ext1 is used as the lower-left and ext2 as the upper-right
                                    ' corner, and the corner comparisons below rely on that order.
                                    ' If the extents cannot be read, no match is attempted and the
                                    ' placeholder is reverted further down.
                                    If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(AttTxt, ext1, ext2) = True Then

                                        ' The attribute center is flattened to Z 0, like the text
                                        ' centers it is compared with.
                                        Dim AttCenter As New Point3d((ext1.X + ext2.X) / 2, (ext1.Y + ext2.Y) / 2, 0)

                                        ' Two candidate tracks are kept. The X track holds texts
                                        ' on the same line (centers level) or containing the
                                        ' attribute. The V track holds texts whose lower-left
                                        ' corner sits at the attribute's baseline height. Each
                                        ' track keeps the smallest distance found.
                                        Dim ClosestTxtObj_X As Entity = Nothing
                                        Dim dist_X_min As Double = Double.MaxValue
                                        Dim ClosestTxtObj_V As Entity = Nothing
                                        Dim dist_V_min As Double = Double.MaxValue

                                        For Each ent As Entity In DBTexts
                                            ' Per-text copies, because the horizontal reach is
                                            ' reshaped for each text.
                                            Dim MaxDistX_tmp As Double = MaxDistX
                                            Dim MaxDistY_tmp As Double = MaxDistY

                                            '#1 Get the length of the text to est if it contains something
                                            Dim tStringLen As Integer = -1
                                            Dim tRot As Double = 0
                                            Dim fact As Double = 1

                                            ' Types are matched by name. Any other entity type
                                            ' keeps length -1 and rotation 0, so the length bands
                                            ' below leave its reach unchanged.
                                            Dim eType As String = ent.GetType.Name
                                            Select Case eType
                                                Case GetType(DBText).Name
                                                    tStringLen = DirectCast(ent, DBText).TextString.Trim.Length
                                                    tRot = DirectCast(ent, DBText).Rotation
                                                    ' A narrow DBText (width factor below 0.5) gets a
                                                    ' 20% shorter reach.
                                                    If DirectCast(ent, DBText).WidthFactor < 0.5 Then
                                                        fact = 0.8
                                                    End If
                                                Case GetType(MText).Name
                                                    tStringLen = DirectCast(ent, MText).Contents.Trim.Length
                                                    tRot = DirectCast(ent, MText).Rotation
                                            End Select

                                            ' Shorter texts must sit closer: a length of 1–2 gets
                                            ' an eighth of MaxDistX, 3–9 a third, 10–19 a half,
                                            ' and 20 or more the full value. Example: MaxDistX 30
                                            ' and a 5-character DBText with width factor 0.4 give
                                            ' 30 / 3 * 0.8 = 8.
                                            If tStringLen > 0 AndAlso tStringLen < 3 Then
                                                MaxDistX_tmp = MaxDistX_tmp / 8
                                            ElseIf tStringLen >= 3 AndAlso tStringLen < 10 Then
                                                MaxDistX_tmp = MaxDistX_tmp / 3
                                            ElseIf tStringLen >= 10 AndAlso tStringLen < 20 Then
                                                MaxDistX_tmp = MaxDistX_tmp / 2
                                            End If
                                            MaxDistX_tmp = MaxDistX_tmp * fact

                                            '#2 Get the rotation of the test to decide if the words are read from right to left -> up to down rotaated 90° to the left
                                            Do Until tRot <= Math.PI
                                                ' Together with the next loop, this folds the
                                                ' rotation into 0..π in steps of π; for example,
                                                ' 3π/2 becomes π/2, while exactly π stays π. Only
                                                ' texts with a folded rotation of exactly 0 that are
                                                ' also not erased and not empty (per isTextEmpty)
                                                ' pass the test below.
                                                tRot = tRot - Math.PI
                                            Loop
                                            Do Until tRot >= 0
                                                tRot = tRot + Math.PI
                                            Loop

                                            '#3 If the Text has a valid content and is not rotated we can pass on
                                            If ent.IsErased = False AndAlso isTextEmpty(ent) = False AndAlso tRot = 0 Then

                                                '#4 Get the extension of the DBText to to tet its center
                                                Dim ext3 As Point3d
                                                Dim ext4 As Point3d
                                                ' Text extents, with ext3 used as the lower-left and
                                                ' ext4 as the upper-right corner.
                                                If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(ent, ext3, ext4) = True Then

                                                    Dim txtCenter As New Point3d((ext3.X + ext4.X) / 2, (ext3.Y + ext4.Y) / 2, 0)

                                                    '#4.5 Get tolerance for the distance from the line to the left min..max
                                                    Dim toleranceThreshold As Double = (ext4.Y - ext3.Y) * 0.15
                                                    ' The vertical slack for containment is 15% of the
                                                    ' text height, capped at MaxDistY. Example: a text 2
                                                    ' units high allows 0.3, so an attribute center 0.2
                                                    ' above the text's top edge still counts as inside.
                                                    If toleranceThreshold > MaxDistY Then
                                                        toleranceThreshold = MaxDistY
                                                    End If

                                                    ' An attribute center inside the text box is a
                                                    ' certain match: distance 0 beats every other
                                                    ' candidate and the scan over texts stops.
                                                    If AttCenter.X > ext3.X AndAlso AttCenter.Y > ext3.Y - toleranceThreshold AndAlso AttCenter.X < ext4.X AndAlso AttCenter.Y < ext4.Y + toleranceThreshold Then
                                                        ClosestTxtObj_X = ent
                                                        dist_X_min = 0
                                                        Exit For
                                                    Else

                                                        '5.2 Check alignment in X/Y-Direction
                                                        '5.2.1 Get the closes X-aligned DBText-Entity (if something is lower the DBText -> data is left)
                                                        If Math.Abs(ext1.Y - ext3.Y) < AttTxt.Height / 2 Then
                                                            ' Reached when the lower-left Y values differ by
                                                            ' less than half the attribute height (a height of
                                                            ' 2.5 accepts a 1.2 difference). The distance is
                                                            ' measured between the left edges, and the reach
                                                            ' limit still applies.
                                                            Dim absDist As Double = Math.Abs(ext1.X - ext3.X)
                                                            If absDist < dist_V_min Then
                                                                If absDist < MaxDistX_tmp Then
                                                                    dist_V_min = absDist
                                                                    ClosestTxtObj_V = ent
                                                                End If
                                                            End If
                                                        End If

                                                        '5.2.2 Get the closes Y-aligned DBText-Entity (if something is left the DBText -> data is right)
                                                        If Math.Abs(AttCenter.Y - txtCenter.Y) < AttTxt.Height / 2 Then
                                                            ' Reached when the centers differ in Y by less than
                                                            ' half the attribute height. The distance is
                                                            ' measured between the centers, and a text may
                                                            ' qualify for both tracks.
                                                            Dim absDist As Double = Math.Abs(AttCenter.X - txtCenter.X)
                                                            If absDist < dist_X_min Then
                                                                If absDist < MaxDistX_tmp Then
                                                                    dist_X_min = absDist
                                                                    ClosestTxtObj_X = ent
                                                                End If
                                                            End If
                                                        End If

                                                        'SPECIAL: if the attribute-tag is ANL, try to capture only the left object
                                                        If AttTxt.Tag.ToUpper = "ANL" AndAlso Math.Abs(AttCenter.Y - txtCenter.Y) < AttTxt.Height / 5 Then
                                                            Dim absDist As Double = Math.Abs(AttCenter.X - txtCenter.X)
                                                            If absDist < dist_X_min AndAlso absDist < 5 * MaxDistX_tmp AndAlso ext3.X < ext1.X Then
                                                                dist_X_min = absDist
                                                                ClosestTxtObj_X = ent
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next

                                        If Not ClosestTxtObj_X Is Nothing OrElse Not ClosestTxtObj_V Is Nothing Then
                                            Dim usedObj As Entity = Nothing

                                            ' The nearer track wins, and on a tie the V candidate
                                            ' is used. A missing candidate keeps Double.MaxValue,
                                            ' so the other track is taken.
                                            If dist_X_min < dist_V_min Then
                                                usedObj = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ClosestTxtObj_X.ObjectId, OpenMode.ForWrite)
                                            Else
                                                usedObj = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ClosestTxtObj_V.ObjectId, OpenMode.ForWrite)
                                            End If
                                            ' Compared by full type name; only DBText and MText
                                            ' can arrive here, since the candidates come from
                                            ' those collections.
                                            Select Case usedObj.GetType.ToString
                                                Case GetType(DBText).ToString
                                                    ' The working database is switched to the
                                                    ' attribute's database around AdjustAlignment, and
                                                    ' the previous one is put back afterwards.
                                                    Dim oldWD As Database = HostApplicationServices.WorkingDatabase
                                                    HostApplicationServices.WorkingDatabase = AttTxt.Database
                                                    ' DBText strings are trimmed, while MText contents
                                                    ' are copied as stored, including any format codes.
                                                    AttTxt.TextString = DirectCast(usedObj, DBText).TextString.Trim
                                                    AttTxt.AdjustAlignment(AttrID.Database)
                                                    attrMatch = True
                                                    HostApplicationServices.WorkingDatabase = oldWD
                                                Case GetType(MText).ToString
                                                    Dim oldWD As Database = HostApplicationServices.WorkingDatabase
                                                    HostApplicationServices.WorkingDatabase = AttTxt.Database
                                                    AttTxt.TextString = DirectCast(usedObj, MText).Contents
                                                    AttTxt.AdjustAlignment(AttrID.Database)
                                                    attrMatch = True
                                                    HostApplicationServices.WorkingDatabase = oldWD
                                            End Select

                                            ' The source text is erased once its string lives in
                                            ' the attribute, so the value is not shown twice.
                                            usedObj.Erase()
                                        End If
                                    End If
                                    ' Without a match the placeholder is undone, but a value
                                    ' already written is left alone.
                                    If attrMatch = False Then
                                        If AttTxt.TextString = "X" Then
                                            AttTxt.TextString = ContentStr
                                        End If
                                    End If
                                End If

                                ' Attributes are collected only from the reference whose handle
                                ' equals the title block's, after any fill, so the returned values
                                ' include text matched just now.
                                If bl.ObjectId.Handle.Value = TitleBlRefID.Handle.Value Then
                                    If TAttributes Is Nothing Then
                                        TAttributes = New Microsoft.VisualBasic.Collection
                                    End If
                                    ' Keys are upper-cased tags, and for duplicate tags the first
                                    ' attribute's value is kept.
                                    If TAttributes.Contains(AttTxt.Tag.ToUpper) = False Then
                                        TAttributes.Add(AttTxt.TextString, AttTxt.Tag.ToUpper)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
                TrAct.Commit()
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error changing elements from temporary ISketch-Layer to OMV-Layer", "TORTERIO.Beltanor.PDSExchange.PDSImport.changeEntLayer", ex)
            ' On any error the partial result is dropped and Nothing is returned; the uncommitted
            ' edits are discarded when the transaction is disposed.
            TAttributes = Nothing
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        getBlockAttributesFromText = TAttributes
    End Function
    ''' <summary>
    ''' Writes AttValue into the title block's attribute with tag AttTagString, or creates an
    ''' invisible attribute when that tag is absent. Returns True only after a successful commit;
    ''' exceptions are swallowed and give False.
    ''' </summary>
    Private Shared Function addBlockAttributes_invisible(ByRef AcadDocDB As Database, ByVal TitleBlRefID As ObjectId, ByVal AttTagString As String, ByVal AttValue As String) As Boolean
        Dim _res As Boolean = False

        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction()

            Dim BlRef As BlockReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, TitleBlRefID, OpenMode.ForWrite)
            ' Looks up the tag in the block reference's attribute collection, opened for write;
            ' Nothing means the tag is not present.
            Dim attref As AttributeReference = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, AttTagString, OpenMode.ForWrite)
            If Not attref Is Nothing Then
                attref.TextString = AttValue
            Else
                'If there is no attribute-reference we need to create a new one

                '1. Calculate the position-center
                Dim ext1 As Point3d
                Dim ext2 As Point3d
                ' The new attribute is placed at the center of the block reference's extents,
                ' flattened to Z 0.
                TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectExtents(BlRef, ext1, ext2)
                Dim newCenter As New Point3d((ext1.X + ext2.X) / 2, (ext1.Y + ext2.Y) / 2, 0)

                '2. Create AttRef above the block (invisible)
                Dim Tstyle As TextStyleTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextStyleDef(TrAct, AcadDocDB, "SKISOCP", OpenMode.ForRead)
                ' The text style falls back to STANDARD when SKISOCP is not found.
                If Tstyle Is Nothing Then
                    Tstyle = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextStyleDef(TrAct, AcadDocDB, "STANDARD", OpenMode.ForRead)
                End If
                attref = New AttributeReference(newCenter, AttValue, AttTagString, Tstyle.ObjectId)
                ' Hidden and one unit high, on the block reference's own layer, so it carries data
                ' without showing in the drawing.
                attref.Invisible = True
                attref.Height = 1
                attref.LayerId = BlRef.LayerId
                ' The attribute is appended to the reference and then registered with the
                ' transaction as new, so it is committed together with the reference.
                BlRef.AttributeCollection.AppendAttribute(attref)

                TrAct.AddNewlyCreatedDBObject(attref, True)
            End If
            TrAct.Commit()

            _res = True
        Catch ex As Exception
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

        addBlockAttributes_invisible = _res
    End Function
    ''' <summary>
    ''' Moves every model-space entity whose layer matches the Like pattern (any 14 characters, then
    ''' ISK0 and one more character) onto a layer named by the first 14 characters. That layer is
    ''' created with the old layer's color index. Returns True also when nothing matches, and False
    ''' only after a logged error.
    ''' </summary>
    Private Shared Function changeEntLayer(ByRef AcadDocDB As Database) As Boolean
        Dim _res As Boolean = True

        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction()

            '1. Get all entities on temporary ISketch-Layer
            Dim dbObjs As DBObjectCollection = getDBObjByLayer(TrAct, AcadDocDB, "??????????????ISK0?")

            '2. For all entities -> change layer to OMV-Layer
            If Not dbObjs Is Nothing Then
                If dbObjs.Count > 0 Then
                    For Each sketchObj As DBObject In dbObjs
                        Dim sketchEntity As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, sketchObj.ObjectId, OpenMode.ForWrite)
                        Dim sketchLayer As LayerTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, sketchEntity.LayerId, OpenMode.ForRead)
                        ' The old layer's color is set on the entity itself before its layer
                        ' changes, so the entity keeps its look on the new layer.
                        sketchEntity.Color = sketchLayer.Color
                        Dim blEntOMVLayerName As String = Left(sketchLayer.Name, 14)
                        ' Example: a 19-character sketch layer name ending in ISK0 plus one
                        ' character maps to its first 14 characters.
                        Dim blEntOMVLayer As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, blEntOMVLayerName, sketchLayer.Color.ColorIndex, -1, 0, "", True, True, 0)
                        sketchEntity.LayerId = blEntOMVLayer
                        'If the entitiy is a Block we need to change the entities on layer "??????????????ISK0?" to layer "??????????????" and the color to BYLAYER (0)
                        If sketchEntity.GetType.ToString = GetType(BlockReference).ToString Then
                            ' Only block references whose block name starts with BLOCK have their
                            ' definition reworked.
                            Dim myBlockRef As BlockReference = sketchEntity
                            If TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, myBlockRef, False).ToUpper.StartsWith("BLOCK") Then
                                '2.2.1 we get all the block-definitions entities
                                Dim myBlTableRecord As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, myBlockRef.BlockTableRecord, OpenMode.ForWrite)
                                ' The definition is shared, so every insertion of this block sees
                                ' these layer and color changes.
                                For Each sketchEntityOID As ObjectId In myBlTableRecord
                                    Dim blEnt As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, sketchEntityOID, OpenMode.ForWrite)
                                    ' Definition entities on a sketch layer, or on any layer not
                                    ' shaped like ?_???_???_*, move to the same 14-character layer
                                    ' with color index 0. In the ACI scheme, index 0 is ByBlock,
                                    ' so they show the color set on the reference above.
                                    If blEnt.Layer Like "??????????????ISK0?" OrElse Not blEnt.Layer Like "?_???_???_*" Then
                                        blEnt.Layer = Left(sketchLayer.Name, 14)
                                        blEnt.ColorIndex = 0
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' Commit happens only when entities were found; otherwise the transaction is
                    ' simply disposed.
                    TrAct.Commit()
                End If
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error changing elements from temporary ISketch-Layer to OMV-Layer", "TORTERIO.Beltanor.PDSExchange.PDSImport.changeEntLayer", ex)
            _res = False
        Finally
            If Not TrAct Is Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

        changeEntLayer = _res
    End Function
    ''' <summary>
    ''' Collects model-space objects whose runtime type equals ObjType exactly, so derived types are
    ''' left out. The objects are opened for read in the caller's transaction and are usable only
    ''' while it lives. On error the objects found so far are returned, so the result is never
    ''' Nothing.
    ''' </summary>
    Private Shared Function getDBObjByType(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal ObjType As System.Type) As DBObjectCollection
        Dim _TRes As DBObjectCollection = New DBObjectCollection
        Try
            Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
            For Each elemId As ObjectId In ms
                ' Invalid or erased ids are skipped before opening.
                If elemId.IsValid AndAlso Not elemId.IsErased Then
                    Dim elem As DBObject = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, elemId, OpenMode.ForRead)
                    If elem.GetType.Equals(ObjType) Then
                        _TRes.Add(elem)
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting elements from model-space (Objecttype: '" & ObjType.Name & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.getDBObjByType", ex)
        End Try

        getDBObjByType = _TRes
    End Function
    ''' <summary>
    ''' Collects model-space entities whose layer name matches the Like pattern, where each ? stands
    ''' for exactly one character. The match is case-insensitive because both sides are upper-cased.
    ''' On error the entities found so far are returned.
    ''' </summary>
    Private Shared Function getDBObjByLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal LayerLikeStr As String) As DBObjectCollection
        Dim _TRes As DBObjectCollection = New DBObjectCollection
        Try
            Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
            For Each elemId As ObjectId In ms
                If elemId.IsValid AndAlso Not elemId.IsErased Then
                    Dim elem As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, elemId, OpenMode.ForRead)
                    If elem.Layer.ToUpper Like LayerLikeStr.ToUpper Then
                        _TRes.Add(elem)
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting elements from model-space (Layer: '" & LayerLikeStr & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.getDBObjByLayer", ex)
        End Try

        getDBObjByLayer = _TRes
    End Function
    ''' <summary>
    ''' Scales every model-space entity about the origin by Factor. A Factor of 1 or a Nothing
    ''' database skips the work and returns True. Example: Factor 2 moves a point at (3,4) to (6,8).
    ''' </summary>
    Private Shared Function scaleDrawing(ByRef AcadDocDB As Database, ByVal Factor As Double) As Boolean
        Dim _res As Boolean = True

        If Not AcadDocDB Is Nothing AndAlso Factor <> 1 Then
            Dim TrAct As Transaction = Nothing
            Try
                TrAct = AcadDocDB.TransactionManager.StartTransaction()

                Dim scaleMat As Matrix3d = Matrix3d.Scaling(Factor, Point3d.Origin)
                Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                For Each elemId As ObjectId In ms
                    ' Each entity is opened for write and handed to transformEnt with the same
                    ' matrix.
                    Dim elem As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, elemId, OpenMode.ForWrite)
                    transformEnt(elem, scaleMat)
                Next

                TrAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error scaling drawing", "TORTERIO.Beltanor.PDSExchange.PDSImport.scaleDrawing", ex)
                ' False reports the logged error; disposing the transaction without a commit
                ' leaves every entity as it was.
                _res = False
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If

        scaleDrawing = _res
    End Function
    ''' <summary>
    ''' Shifts every model-space entity by MoveVec; a zero vector or a Nothing database returns True
    ''' without work. Example: MoveVec (10,-5,0) moves (3,4,0) to (13,-1,0).
    ''' </summary>
    Private Shared Function moveDrawing(ByRef AcadDocDB As Database, ByRef MoveVec As Vector3d) As Boolean
        Dim _res As Boolean = True

        If Not AcadDocDB Is Nothing AndAlso (MoveVec.X <> 0 Or MoveVec.Y <> 0 Or MoveVec.Z <> 0) Then
            Dim TrAct As Transaction = Nothing
            Try
                TrAct = AcadDocDB.TransactionManager.StartTransaction()

                Dim translMat As Matrix3d = Matrix3d.Displacement(MoveVec)
                Dim ms As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                For Each elemId As ObjectId In ms
                    Dim elem As Entity = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, elemId, OpenMode.ForWrite)
                    transformEnt(elem, translMat)
                Next

                TrAct.Commit()
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error scaling drawing", "TORTERIO.Beltanor.PDSExchange.PDSImport.moveDrawing", ex)
                ' False reports the logged error; without a commit no entity stays moved.
                _res = False
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If

        moveDrawing = _res
    End Function
End Class
