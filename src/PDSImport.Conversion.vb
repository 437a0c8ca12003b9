' Prepares a drawing produced from PDS output by running configured command scripts, resetting
' block definitions to layer 0 and colour ByBlock, and inserting an optional template drawing. It
' also converts model-space entities by config-table rows, inserts border and title blocks from
' symbol files, and copies nearby text into block attributes. Most methods open their own
' transaction, commit only when their work succeeded, and dispose it in Finally, which rolls back
' anything uncommitted. getBlockRefs and insertBorderBlock instead work inside a transaction the
' caller owns and never commit or dispose it. Failures are logged through MessageAdd and returned
' as False, Nothing or ObjectId.Null rather than rethrown.
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Teigha.Runtime

Partial Public Class PDSImport
    'border as specified in PDS-Output (not the AdminData Border)
    Private Const SymbLayer_Border As String = "X_BRA_GRA_ALG"   'fixed name from PDS Documentation
    ''' <summary>
    ''' Layer that insertTitleBlock creates and puts the title-block reference on, just as
    ''' SymbLayer_Border is used by insertBorderBlock.
    ''' </summary>
    Private Const SymbLayer_Title As String = "X_SKO_ALG____"   'fixed name from PDS Documentation


    'get the Blockreferences that are matched with WildCard* into a list
    Private Shared Function getBlockRefs(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal BlockNameLikeStr As String) As ObjectIdCollection

        ' Starts empty, so a model space without matching references gives an empty collection,
        ' not Nothing.
        getBlockRefs = New ObjectIdCollection

        ' Runs in the caller's transaction, which must still be open; nothing is committed here.
        Dim AcadModSpace As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)

        For Each obId As ObjectId In AcadModSpace
            ' The DXF name check limits the loop to block references before any object is opened,
            ' and invalid or erased ids are skipped.
            If obId.IsValid AndAlso Not obId.IsErased AndAlso obId.ObjectClass.DxfName = "INSERT" Then
                Dim BlRef As BlockReference = TrAct.GetObject(obId, OpenMode.ForRead)
                ' Both sides are upper-cased, so the VB Like match ignores case; e.g. pattern
                ' "border*" matches a block named "BORDER_A1". Like also treats ?, # and [...] as
                ' pattern characters.
                If BlRef.Name.ToUpper Like BlockNameLikeStr.ToUpper Then
                    getBlockRefs.Add(obId)
                End If
            End If
        Next

    End Function


    'run scripts from the config table T_Scripts
    Private Shared Function doScripts(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef ScrTable As DataTable, beforeGeomConversion As Boolean, ImportType As String) As Boolean

        Dim OK As Boolean = True
        Try

            ' The script text comes from the table, chosen by the phase flag and the import type;
            ' an empty string means nothing is sent and the result stays True.
            Dim strScripts As String = getCfgScripts(ScrTable, beforeGeomConversion, ImportType)

            If strScripts.Length > 0 Then
                ' A trailing newline is appended so the last script line is terminated like the
                ' others when the text reaches the command line.
                If Not strScripts.EndsWith(vbNewLine) Then strScripts += vbNewLine

                AcSendCommandSync(strScripts)

            End If

        Catch ex As System.Exception
            ' Any exception is logged with the drawing's file name and turns the result into
            ' False.
            MessageAdd("Error running scripts in drawing '" & AcadDoc.Database.Filename & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", ex, MsgTypes.All, False, Nothing)
            OK = False
        End Try
        Return OK

    End Function


    'convert ToteigeteProperties in Blockdefinitions to byBlock
    Private Shared Function convertBlockDefs(ByRef AcadDocDB As Database) As Boolean
        Dim OK As Boolean = True

        Dim trAct As Transaction = Nothing

        Try
            trAct = AcadDocDB.TransactionManager.StartTransaction

            Dim bkTab As BlockTable = getObjectByObjectID(trAct, AcadDocDB.BlockTableId, OpenMode.ForRead)

            Dim BlkTableRec As BlockTableRecord


            ' Walks every block table record but skips layouts (model and paper space), xrefs,
            ' overlays and proxies, so only ordinary block definitions are changed.
            For Each btrID As ObjectId In bkTab
                If btrID.IsValid AndAlso Not btrID.IsErased Then
                    BlkTableRec = getObjectByObjectID(trAct, btrID, OpenMode.ForRead)

                    If Not (BlkTableRec.IsLayout OrElse BlkTableRec.IsFromExternalReference OrElse BlkTableRec.IsAProxy OrElse BlkTableRec.IsFromOverlayReference) Then

                        For Each bterID As ObjectId In BlkTableRec
                            ' Every entity of the definition is opened for write; layer 0 and
                            ' colour index 0 (ByBlock) let each inserted reference decide the
                            ' layer and colour its contents show.
                            Dim ent As Entity = getObjectByObjectID(trAct, bterID, OpenMode.ForWrite)
                            ' Values are assigned only when they differ, so entities already on
                            ' layer 0 are not given a needless change.
                            If ent.Layer <> "0" Then ent.Layer = "0"
                            If ent.ColorIndex <> 0 Then ent.ColorIndex = 0
                        Next

                        ' The BlockBegin and BlockEnd markers are moved to layer 0 too; their
                        ' colour is left unchanged.
                        Dim btb As BlockBegin = getObjectByObjectID(trAct, BlkTableRec.BlockBeginId, OpenMode.ForWrite)
                        If btb.Layer <> "0" Then btb.Layer = "0"

                        Dim bte As BlockEnd = getObjectByObjectID(trAct, BlkTableRec.BlockEndId, OpenMode.ForWrite)
                        If bte.Layer <> "0" Then bte.Layer = "0"

                    End If
                End If
            Next


            ' One commit covers all definitions; an exception anywhere skips it, and the Dispose
            ' in Finally then rolls every change back.
            trAct.Commit()
        Catch ex As System.Exception
            MessageAdd("Error converting BlockDefinitions in '" & AcadDocDB.Filename & "' (properties to 'byblock')", "TORTERIO.Beltanor.PDSExchange.PDSImport.ConvertGeom", ex, MsgTypes.All, False, Nothing)
            OK = False

        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

        Return OK

    End Function


    'insert a template-dwg into modelspace and move it from 0/0/0
    Private Shared Function importTemplateDwg(ByRef AcadDocDB As Database, TemplateDwgName As String) As Boolean

        Dim OK As Boolean = True

        ' A Nothing, empty or whitespace-only name means no template, and the method returns True
        ' without touching the drawing.
        If TemplateDwgName IsNot Nothing AndAlso TemplateDwgName.Trim.Length > 0 Then
            Dim trAct As Transaction = Nothing

            Try

                ' The file must exist and end in .DWG (case-insensitive); otherwise an error is
                ' logged and False returned before any transaction starts.
                If My.Computer.FileSystem.FileExists(TemplateDwgName) AndAlso TemplateDwgName.ToUpper.EndsWith(".DWG") Then

                    trAct = AcadDocDB.TransactionManager.StartTransaction

                    Dim AcadModSpace As BlockTableRecord = getModelSpace(trAct, AcadDocDB, OpenMode.ForWrite)

                    ' createLayer is called for layer 0 first, and the id it returns is the layer
                    ' the template reference is inserted on.
                    Dim tmpLayerID As ObjectId = createLayer(trAct, AcadDocDB, "0", 7S, -1, 0.0, "", True, True, 0S)
                    Dim TemplateDwgID As ObjectId = BlockRefInsert(trAct, AcadModSpace, TemplateDwgName, Point3d.Origin, tmpLayerID, New Scale3d(1, 1, 1), 0.0, True, MsgTypes.All)
                    ' An invalid id from BlockRefInsert counts as failure; the transaction is then
                    ' not committed, so Finally discards the layer change as well.
                    If TemplateDwgID.IsValid Then
                        ' The new reference is erased at once before the commit, so it does not
                        ' stay in model space, while anything else the insert added to the
                        ' database is kept.
                        getObjectByObjectID(trAct, TemplateDwgID, OpenMode.ForWrite).Erase()
                        trAct.Commit()
                    Else

                        MessageAdd("Error importing template-file '" & TemplateDwgName & "'" & vbNewLine & _
                                    "File does not exist or is not an AutoCAD-Drawing", "TORTERIO.Beltanor.PDSExchange.PDSImport.importTemplateDwg", Nothing, MsgTypes.All, False, Nothing)
                        OK = False
                    End If
                Else

                    MessageAdd("Error getting template-file '" & TemplateDwgName & "'" & vbNewLine & _
                                    "File does not exist or is not an AutoCAD-Drawing", "TORTERIO.Beltanor.PDSExchange.PDSImport.importTemplateDwg", Nothing, MsgTypes.All, False, Nothing)
                    OK = False

                End If
            Catch ex As System.Exception
                ' Any exception gives False; since nothing was committed, disposing in Finally
                ' rolls back the partial insert.
                MessageAdd("Unknown error importing template-file '" & TemplateDwgName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.importTemplateDwg", Nothing, MsgTypes.All, False, Nothing)
                OK = False
            Finally
                If trAct IsNot Nothing Then
                    trAct.Dispose()
                    trAct = Nothing
                End If
            End Try

        Else
            'no template-dwg specified

        End If

        ' True is also returned when no template was named.
        Return OK
    End Function


    'convert entities to center-line
    Private Shared Function convertGeom(ByRef AcadDocDB As Database, ByRef CfgTable As DataTable, DwgScale As Double, DoDraw As Boolean, eraseDimension As Boolean) As Boolean


        Dim OK As Boolean = True

        Dim trAct As Transaction = Nothing

        Try
            trAct = AcadDocDB.TransactionManager.StartTransaction

            ' Model space is only read; entities that must change are reopened for write one at a
            ' time by id.
            Dim AcadModSpace As BlockTableRecord = getModelSpace(trAct, AcadDocDB, OpenMode.ForRead)

            ' i counts every valid, non-erased model-space entry; ErrorCount counts those with no
            ' config row or whose conversion returned False.
            Dim i As Integer = 0
            Dim ErrorCount As Integer = 0
            Dim ConvertedLineErrEnt As New Collection

            For Each AcadModSpaceBTRid As ObjectId In AcadModSpace

                If AcadModSpaceBTRid.IsValid AndAlso Not AcadModSpaceBTRid.IsErased Then
                    Dim ent As Entity = getObjectByObjectID(trAct, AcadModSpaceBTRid, OpenMode.ForRead)

                    ' The type name is matched case-insensitively against *DIMENSION*, so any
                    ' dimension class, e.g. RotatedDimension, is erased when eraseDimension is
                    ' True; when it is False, dimensions go through the config lookup like any
                    ' other entity.
                    If ent.GetType.Name.ToUpper Like "*DIMENSION*" AndAlso eraseDimension Then
                        getObjectByObjectID(trAct, AcadModSpaceBTRid, OpenMode.ForWrite).Erase()
                    Else
                        ' searchRecForEnt picks the config row for this entity; Nothing means it
                        ' cannot be converted, so it is counted and logged, and the loop goes on.
                        Dim CfgRec As DataRow = searchRecForEnt(CfgTable, ent)
                        If CfgRec IsNot Nothing Then
                            ' convertEnt gets the same transaction, so its changes are committed
                            ' or rolled back together with the whole conversion.
                            If Not convertEnt(trAct, AcadDocDB, CfgRec, ent, DwgScale, DoDraw) Then
                                ErrorCount += 1
                            End If
                        Else
                            ErrorCount += 1

                            MessageAdd("No ConfigRecord found to convert Element: &h" & Hex(ent.Handle.Value) & ", Type: " & ent.GetType.Name & ", Layer: " & ent.Layer & " ... in drawing: '" & AcadDocDB.Filename & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.ConvertGeom", Nothing, CType(160, MsgTypes), False, Nothing)
                            Debug.Print("ConfigRecord not found")
                        End If
                    End If
                    i += 1

                    ' A progress line is written every 1000 scanned entities, e.g. after 1000,
                    ' 2000 and 3000.
                    If i Mod 1000 = 0 Then AcSendMessage(vbCr & "Element from PDS-Output scanned: " & i.ToString, False, True, True)

                End If

            Next

            ' The commit happens even when some entities failed; only an exception rolls the whole
            ' conversion back.
            trAct.Commit()

            ' The converted count is scanned minus errors, so erased dimensions count as
            ' converted; e.g. 2500 scanned with 40 errors prints Converted: 2460.
            AcSendMessage(vbCr & "Scanned: " & i.ToString & " (Converted: " & i - ErrorCount & " / Errors: " & ErrorCount.ToString & ")", True, False, True)

            ' A nonzero error count is logged once as a summary but leaves the result True; only
            ' an exception makes the method return False.
            If ErrorCount > 0 Then MessageAdd("Error converting entities in '" & AcadDocDB.Filename & "'" & vbNewLine & ErrorCount.ToString & " nicht zuordenbar", "TORTERIO.Beltanor.PDSExchange.PDSImport.ConvertGeom", Nothing, MsgTypes.All, False, Nothing)

        Catch ex As System.Exception
            MessageAdd("Error converting entities in '" & AcadDocDB.Filename & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.ConvertGeom", ex, MsgTypes.All, False, Nothing)
            OK = False

        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

        Return OK

    End Function

    'insert drawing-borders from BlockLib-dwg
    Private Shared Function insertBorderBlock(ByRef AcadDocDB As Database, ByRef TrAct As Transaction, ByRef IniFile As IniFileContent_PDS) As BlockReference

        ' Returns Nothing on any failure; all work happens in the caller's transaction, so the
        ' caller decides whether the insert is kept.
        insertBorderBlock = Nothing

        Try

            Dim ExtCoords() As Double
            ExtCoords = getExtents(AcadDocDB, False)

            If IniFile.getBorderCoords IsNot Nothing Then ExtCoords = IniFile.getBorderCoords

            ' The border file is looked up in the TITLE_and_BORDERS subfolder of SymbolDirectory,
            ' under the name the ini file gives.
            Dim BorderName As String = SymbolDirectory & "\TITLE_and_BORDERS\" & IniFile.getBorderBlockName
            If My.Computer.FileSystem.FileExists(BorderName) Then

                Dim AcadModSpace As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)

                Dim tmpLayerID As ObjectId = createLayer(TrAct, AcadDocDB, SymbLayer_Border, 7S, -1, 0.0, "", True, True, 0S)
                ' Inserted at the origin with scale 1 and rotation 0 on the border layer, then
                ' moved below.
                Dim borderBlrefID As ObjectId = BlockRefInsert(TrAct, AcadModSpace, BorderName, Point3d.Origin, tmpLayerID, New Scale3d(1, 1, 1), 0.0, True, MsgTypes.All)
                If borderBlrefID.IsValid Then
                    Dim borderBlref As BlockReference = getObjectByObjectID(TrAct, borderBlrefID, OpenMode.ForWrite)
                    ' These extents are measured at the insert position, before the move, and are
                    ' the base for both shifts below.
                    Dim borderExt As Extents3d = getAcadOrigExtents3D(borderBlref)

                    If IniFile.getBorderCoords IsNot Nothing Then
                        ' The border's left edge goes to ExtCoords(0) and its top edge to
                        ' ExtCoords(3); e.g. extents (0,0)-(841,594) with ExtCoords(0)=100 and
                        ' ExtCoords(3)=700 give a shift of (100, 106).
                        borderBlref.TransformBy(Matrix3d.Displacement(New Vector3d(ExtCoords(0) - borderExt.MinPoint.X, ExtCoords(3) - borderExt.MaxPoint.Y, 0.0)))
                    Else
                        ' Without ini coordinates the border moves right by half its width and
                        ' down by half its height; e.g. extents (0,0)-(841,594) give a shift of
                        ' (420.5, -297).
                        borderBlref.TransformBy(Matrix3d.Displacement(New Vector3d((borderExt.MaxPoint.X - borderExt.MinPoint.X) / 2.0, -1.0 * (borderExt.MaxPoint.Y - borderExt.MinPoint.Y) / 2.0, 0.0)))
                    End If

                    insertBorderBlock = borderBlref
                Else
                    MessageAdd("Error inserting drawing-border '" & BorderName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertBorderBlock", Nothing, MsgTypes.All, False, Nothing)
                End If


            Else
                MessageAdd("Error inserting drawing-border, drawing does not exist '" & BorderName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertBorderBlock", Nothing, MsgTypes.All, False, Nothing)
            End If


        Catch ex As System.Exception
            MessageAdd("Error inserting drawing-border", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertBorderBlock", ex, MsgTypes.All, False, Nothing)
        End Try

    End Function

    'insert title-block from BlockLib-dwg
    Private Shared Function insertTitleBlock(ByRef AcadDocDB As Database, ByRef IniFile As IniFileContent_PDS, InsPnt As Point3d, SaveRevIndex As Integer) As BlockReference
        ' Stays Nothing unless all three ini-file steps succeed and the commit runs; otherwise the
        ' Dispose in Finally rolls the insert back.
        insertTitleBlock = Nothing

        Dim trAct As Transaction = Nothing
        Try
            trAct = AcadDocDB.TransactionManager.StartTransaction

            ' The title-block file is taken straight from SymbolDirectory, not from the border
            ' subfolder.
            Dim SkopfBlockName As String = SymbolDirectory & "\" & SymbName_Title
            If My.Computer.FileSystem.FileExists(SkopfBlockName) Then

                Dim AcadModSpace As BlockTableRecord = getModelSpace(trAct, AcadDocDB, OpenMode.ForWrite)

                Dim tmpLayerID As ObjectId = createLayer(trAct, AcadDocDB, SymbLayer_Title, 7S, -1, 0.0, "", True, True, 0S)
                ' Inserted at the caller's InsPnt with scale 1 and rotation 0 on the title layer.
                Dim titleBlrefID As ObjectId = BlockRefInsert(trAct, AcadModSpace, SkopfBlockName, InsPnt, tmpLayerID, New Scale3d(1, 1, 1), 0.0, True, MsgTypes.All)
                If titleBlrefID.IsValid Then
                    Dim titleBlref As BlockReference = getObjectByObjectID(trAct, titleBlrefID, OpenMode.ForWrite)

                    ' Three ini-file steps run in order, all in this transaction: general
                    ' attributes, then setAenderungBlrefs, then setDwgVerweise, with SaveRevIndex
                    ' passed to the first two. A False from any step stops the chain without a
                    ' message here and without a commit.
                    If IniFile.fillGeneralAttributes(trAct, titleBlref, SaveRevIndex) Then
                        If IniFile.setAenderungBlrefs(trAct, AcadModSpace, titleBlref, DrawAenderungsbloeckeAnyway, SaveRevIndex) Then
                            If IniFile.setDwgVerweise(trAct, AcadModSpace, titleBlref) Then

                                trAct.Commit()

                                ' Set only after Commit, so a non-Nothing result means the title
                                ' block and everything the three steps added are in the database.
                                insertTitleBlock = titleBlref
                            End If
                        End If
                    End If

                Else
                    MessageAdd("Error inserting title-block '" & SkopfBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertTitleBlock", Nothing, MsgTypes.All, False, Nothing)
                End If

            Else
                MessageAdd("Error inserting title-block, drawing does not exist '" & SkopfBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertTitleBlock", Nothing, MsgTypes.All, False, Nothing)
            End If


        Catch ex As System.Exception
            MessageAdd("Error inserting title-block", "TORTERIO.Beltanor.PDSExchange.PDSImport.insertTitleBlock", ex, MsgTypes.All, False, Nothing)

        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Finds the block definition whose name matches the title-block pattern (case-insensitive) and
    ''' returns the id of its only reference. No reference or more than one reference is logged and
    ''' gives ObjectId.Null.
    ''' </summary>
    Private Shared Function getTitleBlock(ByRef AcadDocDB As Database) As ObjectId

        getTitleBlock = ObjectId.Null

        Dim trAct As Transaction = Nothing

        Try
            trAct = AcadDocDB.TransactionManager.StartTransaction

            Dim AcadModSpace As BlockTableRecord = getModelSpace(trAct, AcadDocDB, OpenMode.ForRead)


            Dim bkTab As BlockTable = getObjectByObjectID(trAct, AcadDocDB.BlockTableId, OpenMode.ForRead)

            Dim BlkTableRec As BlockTableRecord = Nothing
            For Each btrID As ObjectId In bkTab
                If btrID.IsValid AndAlso Not btrID.IsErased Then
                    BlkTableRec = getObjectByObjectID(trAct, btrID, OpenMode.ForRead)

                    If BlkTableRec.Name.ToUpper Like "sk-edms_elvonia-pk_standard*".ToUpper Then
                        ' With (False, False), references nested inside other blocks are counted
                        ' as well as those placed directly.
                        Dim BlReferences As ObjectIdCollection = BlkTableRec.GetBlockReferenceIds(False, False)

                        If BlReferences IsNot Nothing AndAlso BlReferences.Count = 1 Then
                            getTitleBlock = BlReferences.Item(0)
                        ElseIf BlReferences Is Nothing OrElse BlReferences.Count = 0 Then
                            MessageAdd("Error getting title-block from drawing (there is no title-block)", "TORTERIO.Beltanor.PDSExchange.PDSImport.getTitleBlock", Nothing, MsgTypes.All, False, Nothing)
                        Else
                            MessageAdd("Error getting title-block from drawing (there are more than one title-blocks)", "TORTERIO.Beltanor.PDSExchange.PDSImport.getTitleBlock", Nothing, MsgTypes.All, False, Nothing)
                        End If

                        ' The loop stops at the first definition whose name matches, so any later
                        ' matching definition is never examined.
                        Exit For

                    End If
                End If
            Next

        Catch ex As System.Exception
            MessageAdd("Error getting title-block from drawing", "TORTERIO.Beltanor.PDSExchange.PDSImport.getTitleBlock", ex, MsgTypes.All, False, Nothing)
            getTitleBlock = ObjectId.Null

        Finally
            ' Only reads are done, so the transaction is disposed without a commit.
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

    End Function

    'replace Dbtext from PDSoutput with BlockAttributes and update text content
    Private Shared Function getBlockAttributesFromText2(ByRef AcadDocDB As Database, TitleBlRefID As ObjectId, MaxDistX As Double, MaxDistY As Double, DoDraw As Boolean, overwriteAttributesContent As Boolean) As Collection

        getBlockAttributesFromText2 = Nothing

        Dim trAct As Transaction = Nothing

        Try
            trAct = AcadDocDB.TransactionManager.StartTransaction


            ' All block references, DBTexts and MTexts are gathered in this transaction and
            ' wrapped in TextObj so attributes and texts can be compared by distance.
            Dim BREFDBObjColl As DBObjectCollection = getDBObjByType(trAct, AcadDocDB, GetType(Teigha.DatabaseServices.BlockReference))
            Dim TextObjectList As New List(Of TextObj)

            Dim DbTextDBObjColl As DBObjectCollection = getDBObjByType(trAct, AcadDocDB, GetType(Teigha.DatabaseServices.DBText))
            If DbTextDBObjColl IsNot Nothing Then
                Dim dbTextItem As DBText
                For Each dbTextItem In DbTextDBObjColl
                    TextObjectList.Add(New TextObj(dbTextItem))
                Next
            End If

            Dim MTextDBObjColl As DBObjectCollection = getDBObjByType(trAct, AcadDocDB, GetType(Teigha.DatabaseServices.MText))
            If MTextDBObjColl IsNot Nothing AndAlso MTextDBObjColl.Count > 0 Then
                Dim mTextItem As MText
                For Each mTextItem In MTextDBObjColl
                    TextObjectList.Add(New TextObj(mTextItem))
                Next
            End If

            ' Iterating backwards lets invalid entries be removed without skipping the next one.
            For i As Integer = TextObjectList.Count - 1 To 0 Step -1
                Dim tmpTextObj As TextObj = TextObjectList.Item(i)
                If Not tmpTextObj.isValid Then TextObjectList.Remove(tmpTextObj)
            Next


            Dim AttObjectList As New List(Of TextObj)

            ' Attributes are gathered only when block references exist and at least one DBText was
            ' found; MText alone does not start the matching.
            If BREFDBObjColl.Count > 0 AndAlso DbTextDBObjColl.Count > 0 Then

                For Each attObj As BlockReference In BREFDBObjColl
                    If attObj.AttributeCollection IsNot Nothing AndAlso attObj.AttributeCollection.Count > 0 Then

                        ' Every valid, non-erased attribute reference of every block reference
                        ' becomes a candidate.
                        For Each obId As ObjectId In attObj.AttributeCollection

                            If obId.IsValid AndAlso Not obId.IsErased Then
                                Dim AttRef As AttributeReference = trAct.GetObject(obId, OpenMode.ForRead)
                                AttObjectList.Add(New TextObj(AttRef, overwriteAttributesContent))
                            End If

                        Next

                    End If
                Next

            End If

            'remove Invalid objects
            For i As Integer = AttObjectList.Count - 1 To 0 Step -1
                Dim tmpTextObj As TextObj = AttObjectList.Item(i)
                If Not tmpTextObj.isValid Then AttObjectList.Remove(tmpTextObj)
            Next


            'loop through attributes an link text with with the shortest Distance between (in MaxDist)
            If TextObjectList.Count > 0 AndAlso AttObjectList.Count > 0 Then
                ' Greedy matching: each pass checks every attribute-text pair, keeps the pair with
                ' the smallest dist(2) whose gaps dist(0) and dist(1) stay within MaxDistX and
                ' MaxDistY, links that pair and removes both. Each text therefore fills at most
                ' one attribute, and each attribute gets at most one text.
                Do While AttObjectList.Count > 0 AndAlso TextObjectList.Count > 0
                    Dim MinDist As Double = Double.MaxValue
                    Dim selText As TextObj = Nothing
                    Dim selTextIBL As Integer = Integer.MaxValue
                    Dim selAttrib As TextObj = Nothing
                    Dim selAttribIBL As Integer = Integer.MaxValue

                    For a As Integer = 0 To AttObjectList.Count - 1
                        Dim sourceTextObj As TextObj = AttObjectList.Item(a)
                        For i As Integer = 0 To TextObjectList.Count - 1
                            Dim destTextObj As TextObj = TextObjectList.Item(i)

                            Dim dist() As Double = sourceTextObj.getDist(destTextObj)
                            ' The strict < keeps the first pair found on a tie, which is the
                            ' lowest attribute index and then the lowest text index.
                            If dist(2) < MinDist AndAlso dist(0) <= MaxDistX AndAlso dist(1) <= MaxDistY Then
                                MinDist = dist(2)
                                selText = destTextObj
                                selTextIBL = i
                                selAttrib = sourceTextObj
                                selAttribIBL = a
                            End If

                        Next

                    Next

                    ' The loop ends when no pair qualified (MinDist is still MaxValue) or the best
                    ' distance is not below MaxDistX; e.g. with MaxDistX 5 and MaxDistY 3, a best
                    ' dist of (4, 2, 4.5) is accepted because 4.5 < 5.
                    If MinDist < MaxDistX Then
                        Dim AttRef As AttributeReference = trAct.GetObject(selAttrib.ObjID, OpenMode.ForWrite)
                        ' The attribute takes the text's content and is realigned for this
                        ' database; the source text entity is not erased here.
                        AttRef.TextString = selText.TextContent
                        AttRef.AdjustAlignment(AcadDocDB)

                        ' The indices saved during the scan still fit, since neither list changed
                        ' between the scan and these removals.
                        TextObjectList.RemoveAt(selTextIBL)
                        AttObjectList.RemoveAt(selAttribIBL)
                    Else
                        Exit Do
                    End If
                Loop
                ' The commit happens only when both lists had entries; otherwise the transaction
                ' is disposed with nothing changed.
                trAct.Commit()
            End If


        Catch ex As System.Exception
            MessageAdd("Error changing elements from temporary ISketch-Layer to ELVONIA-Layer", "TORTERIO.Beltanor.PDSExchange.PDSImport.changeEntLayer", ex, MsgTypes.All, False, Nothing)
            getBlockAttributesFromText2 = Nothing
        Finally
            If trAct IsNot Nothing Then
                trAct.Dispose()
                trAct = Nothing
            End If
        End Try

    End Function


End Class
