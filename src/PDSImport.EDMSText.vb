' Replaces tagged text in a drawing with attributed symbol blocks, and also supplies helpers to
' transform an entity, purge unused layers or blocks, and save the result. There are two import
' paths. exchangeEDMSText_PDS swaps matching DBText entities one for one. exchangeEDMSText_S3D
' first collects IDs from entity XData into the shared S3DIDitem list, then inserts one block for
' each ID that has a CSV line. Both paths insert the block file
' SymbolDirectory\DRAWING_GENERAL\BHG_X\EDMSText_BlockName inside one transaction that is
' committed only at the end. doSave either writes the working database to a file directly, or
' merges it into an existing drawing and saves that drawing as a new revision.
Imports System.IO
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIOTools = TORTERIO.TORTERIOTools
Imports TORTERIOAcadConn = TORTERIO.TORTERIOAcadConn

Partial Public Class PDSImport
    ''' <summary>
    ''' Used with VB Like, so * matches any run of characters: a layer named "X_EDM_TXT_01" matches,
    ''' while "X_EDM_TX" does not.
    ''' </summary>
    Private Const EDMSText_LayerNameFilter As String = "X_EDM_TXT*"

    'Exchange BHG_X_EDMSText
    '-----------------------------------------------
    Private Shared Function exchangeEDMSText_PDS(ByRef AcadDocDB As Database, ByRef IniFile As IniFileContent_PDS) As Boolean
        ' Scans model space for DBText on the filtered layers and puts the symbol block at each
        ' one's place. The result starts as True and turns False only when the block file is
        ' missing, an insertion fails or an exception occurs; a block without attributes is logged
        ' but keeps the result True. A Nothing database is skipped and returns True.
        exchangeEDMSText_PDS = True
        If AcadDocDB Is Nothing = False Then
            Dim TrAct As Transaction = Nothing
            Try
                Dim typeDBText As Type = GetType(Teigha.DatabaseServices.DBText)
                ' All edits share this one transaction. An exception jumps past the Commit, and
                ' the Finally then disposes the transaction uncommitted, which discards every
                ' change made in this call, including blocks already inserted.
                TrAct = AcadDocDB.TransactionManager.StartTransaction
                Dim btr As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                '-> loop through all entities in modelSpace
                For Each objId As ObjectId In btr

                    ' Each entity is opened for write up front so that erasing the text later only
                    ' needs UpgradeOpen, which is a no-op on an object already open for write.
                    Dim ent As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, objId, OpenMode.ForWrite)
                    If ent.Layer Like EDMSText_LayerNameFilter Then
                        ' Compares exact runtime types, so classes derived from DBText, such as
                        ' AttributeDefinition or AttributeReference, do not match even when they
                        ' sit on a matching layer.
                        If ent.GetType.Equals(typeDBText) = True Then
                            Dim dbText As DBText = ent
                            '-> check, if block to insert is existing or not
                            Dim DrawingFullName As String = SymbolDirectory & "\DRAWING_GENERAL\BHG_X\" & EDMSText_BlockName
                            ' Checked once for each matching text, so a missing block file logs
                            ' one message per text and leaves every such text in place.
                            If My.Computer.FileSystem.FileExists(DrawingFullName) Then
                                '-> insert symbolBlock
                                Dim extBox As Teigha.DatabaseServices.Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(ent)
                                ' The block goes to the centre of the text's extents; for example,
                                ' min (0,0,0) and max (10,4,0) give the insertion point (5,2,0).
                                Dim entMidPoint As New Teigha.Geometry.Point3d((extBox.MinPoint.X + extBox.MaxPoint.X) / 2, (extBox.MinPoint.Y + extBox.MaxPoint.Y) / 2, (extBox.MinPoint.Z + extBox.MaxPoint.Z) / 2)
                                Dim BaseScale As New Teigha.Geometry.Scale3d(1, 1, 1)
                                ' The block takes the text's rotation and the text's own layer
                                ' (ent.LayerId), with unit scale, so it lines up where the text
                                ' stood.
                                Dim BaseRotationAngle As Double = dbText.Rotation
                                Dim BrObjID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, btr, DrawingFullName, entMidPoint, ent.LayerId, BaseScale, BaseRotationAngle, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined)
                                If BrObjID.IsValid = True Then

                                    Dim br As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BrObjID, OpenMode.ForRead)

                                    ' Without attributes the block stays inserted and the text is
                                    ' not erased, because erasing happens only inside the
                                    ' TAG_NUMMER_ELVONIA02 case below.
                                    If (br.AttributeCollection Is Nothing = False) AndAlso (br.AttributeCollection.Count > 0) Then
                                        For Each attID As ObjectId In br.AttributeCollection
                                            Dim AttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, attID, OpenMode.ForRead)
                                            ' Tags are compared in upper case, so the case used in
                                            ' the block definition does not matter; tags not
                                            ' listed are left with their default values.
                                            Select Case AttRef.Tag.ToUpper
                                                Case "TAG_NUMMER_ELVONIA02"
                                                    AttRef.UpgradeOpen()
                                                    ' Height, width factor and style are copied so the
                                                    ' tag looks like the replaced text at scale 1.
                                                    AttRef.Height = dbText.Height
                                                    AttRef.WidthFactor = dbText.WidthFactor
                                                    AttRef.TextStyleId = dbText.TextStyleId
                                                    ' The unchanged text string goes into this tag,
                                                    ' while the other tags below receive values derived
                                                    ' from the same string.
                                                    AttRef.TextString = dbText.TextString
                                                    ent.UpgradeOpen()
                                                    ' The source text is erased only after its string
                                                    ' has been copied into the block, so the block takes
                                                    ' over from the text.
                                                    ent.Erase()
                                                Case "PLANTCODE"
                                                    AttRef.UpgradeOpen()
                                                    ' The text is first normalised by
                                                    ' IniFile.getEDMSText_NORMTAG; if the result is
                                                    ' shorter than 6 characters, the attribute keeps the
                                                    ' value it was inserted with.
                                                    Dim clearTextString As String = IniFile.getEDMSText_NORMTAG(dbText.TextString)
                                                    If clearTextString.Length >= 6 Then
                                                        ' Takes characters 1–2 and 4–6 and skips the third;
                                                        ' for example, "12A345X" becomes "12" & "345" =
                                                        ' "12345".
                                                        AttRef.TextString = Mid(clearTextString, 1, 2) & Mid(clearTextString, 4, 3)
                                                    End If
                                                Case "PLANTMEMBER"
                                                    AttRef.UpgradeOpen()
                                                    Dim clearTextString As String = IniFile.getEDMSText_NORMTAG(dbText.TextString)
                                                    If clearTextString.Length >= 2 Then
                                                        ' Keeps the first two characters of the normalised
                                                        ' tag; for example, "12A345X" gives "12".
                                                        AttRef.TextString = Mid(clearTextString, 1, 2)
                                                    End If
                                                Case "BAUHAUPTGRUPPE_ELVONIA01"
                                                    '-> do nothing
                                                Case "BHG_MAINGROUP"
                                                    AttRef.UpgradeOpen()
                                                    Dim clearTextString As String = IniFile.getEDMSText_NORMTAG(dbText.TextString)
                                                    If clearTextString.Length >= 3 Then
                                                        ' Keeps only the third character; for example,
                                                        ' "12A345X" gives "A".
                                                        AttRef.TextString = Mid(clearTextString, 3, 1)
                                                    End If
                                                Case "TAG_STANDARD_ELVONIA"
                                                    '-> do nothing
                                                Case "SAPGUID_ELVONIA"
                                                    AttRef.UpgradeOpen()
                                                    ' The SAP GUID is looked up from the raw text string
                                                    ' through IniFile, not from the normalised tag.
                                                    AttRef.TextString = IniFile.getEDMSText_SAPGUID(dbText.TextString)
                                                Case "TAG_NUMMER_NORM"
                                                    AttRef.UpgradeOpen()
                                                    AttRef.TextString = IniFile.getEDMSText_NORMTAG(dbText.TextString)
                                            End Select
                                        Next
                                    Else
                                        ' Only logged; the result of the function is not changed
                                        ' here.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting Attributes from EDMSText-Block '" & DrawingFullName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                    End If
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error inserting EDMSText-Block '" & DrawingFullName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                    ' The loop goes on with the next entity, so a single failure
                                    ' does not stop the other texts from being replaced.
                                    exchangeEDMSText_PDS = False
                                End If
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error inserting EDMSText-Block, drawing does not exist '" & DrawingFullName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                ' Every later matching text also fails this check and logs again,
                                ' because the file is looked up once per text.
                                exchangeEDMSText_PDS = False
                            End If
                        End If
                    End If
                Next

                '-> commit all of the changes
                '---------------------------------------------------------------------
                TrAct.Commit()

            Catch ex As Exception
                ' Reaching this point means the Commit was skipped, so nothing from this run is
                ' kept in the database.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error exchanging EDMS-Text", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                exchangeEDMSText_PDS = False
            Finally
                If Not (TrAct Is Nothing) Then
                    ' Disposing a transaction that was never committed aborts it; after a
                    ' successful Commit it only frees the transaction.
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
        ' Returns True when nothing failed, including when the database is Nothing or no text
        ' matched.
        Return exchangeEDMSText_PDS
    End Function

    'Exchange BHG_X_EDMSText
    '-----------------------------------------------
    Private Shared Function exchangeEDMSText_S3D(ByRef AcadDocDB As Database, CSVContent As SortedList(Of String, IniSettingsContent_SmartSketch3D.CSVLine)) As Boolean
        ' Same block insertion as the other path, but the positions come from XData-tagged
        ' entities and the attribute values come from CSVContent, keyed by the ID found in the
        ' XData. The result is False if the block file is missing, an insertion fails or an
        ' exception occurs.
        exchangeEDMSText_S3D = True
        If AcadDocDB Is Nothing = False Then
            Dim TrAct As Transaction = Nothing
            Try
                Dim DrawingFullName As String = SymbolDirectory & "\DRAWING_GENERAL\BHG_X\" & EDMSText_BlockName
                ' Checked once before any transaction starts; if the file is missing, nothing is
                ' scanned or inserted.
                If My.Computer.FileSystem.FileExists(DrawingFullName) = False Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error inserting EDMSText-Block, drawing does not exist '" & DrawingFullName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    exchangeEDMSText_S3D = False
                End If

                If exchangeEDMSText_S3D = True Then
                    '-> get all Items from SmartSketch3D to create the insert-blocks
                    '-----------------------------------------------------------------
                    S3DIDitem.clearItems()

                    ' The shared S3DIDitem list was cleared just before this, so it holds only IDs
                    ' found in this drawing. The insertion loop below reads it back after the
                    ' scan.
                    TrAct = AcadDocDB.TransactionManager.StartTransaction
                    Dim btr As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                    '-> loop through all entities in modelSpace
                    For Each ObjID As ObjectId In btr
                        ' Erased or invalid IDs are skipped, and TryCast skips any object that is
                        ' not an Entity, so GetObject cannot fail on the cast.
                        If ObjID.IsValid = True AndAlso ObjID.IsErased = False Then
                            Dim ent As Entity = TryCast(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity)
                            If ent IsNot Nothing AndAlso ent.XData IsNot Nothing Then
                                Dim i As Integer = 0
                                Dim typedValues As TypedValue() = ent.XData.AsArray
                                For Each typedVal As TypedValue In typedValues
                                    ' Looks for the application name "ACAD" (group code 1001) and
                                    ' expects the key two entries later and the ID value three
                                    ' entries later.
                                    If typedVal.TypeCode = 1001 AndAlso typedVal.Value.ToString.ToUpper = "ACAD" Then
                                        ' Guards index i+3: with 5 entries and "ACAD" at i=1, 5 <
                                        ' 5 is False, so indexes 3 and 4 exist and are read.
                                        If Not typedValues.Length < i + 4 Then
                                            If typedValues(i + 2).Value.ToString = "_objectid._id" Then
                                                Dim S3D_ID As String = typedValues(i + 3).Value.ToString
                                                ' Stores the layer and extents of the tagged entity,
                                                ' which later supply the name of the text layer and
                                                ' the insertion point of the block.
                                                S3DIDitem.addItem(S3D_ID, ent.Layer, ent.GeometricExtents)
                                            End If
                                        End If
                                    End If
                                    i = i + 1
                                Next
                            End If
                        End If
                    Next

                    '-> create all insert blocks and fill the attributes
                    '-----------------------------------------------------------------
                    If S3DIDitem.count > 0 Then
                        ' Entities whose ID has no CSV line get no block, and nothing is logged
                        ' for them.
                        For Each kvp As KeyValuePair(Of String, S3DIDitem) In S3DIDitem.S3DItems

                            If CSVContent.ContainsKey(kvp.Key) = True Then
                                Dim csvLineItem As IniSettingsContent_SmartSketch3D.CSVLine = CSVContent.Item(kvp.Key)

                                '-> get/create the layer
                                Dim entLayername As String = Mid(kvp.Value.LayerName, 1, 5) & "_TXT_" & Mid(kvp.Value.LayerName, 11) & "H"
                                ' The new layer name keeps the first 5 characters, inserts
                                ' "_TXT_", keeps everything from character 11 on and adds "H"; for
                                ' example, "ABCDE_FGHIJKLM" becomes "ABCDE_TXT_JKLMH".
                                Dim layerId As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDocDB, entLayername, 7, -1, 0, "", True, True, 0)
                                If layerId.IsValid = True Then
                                    Dim layerObj As LayerTableRecord = TrAct.GetObject(layerId, OpenMode.ForWrite)
                                    ' The text layer is frozen, so the inserted blocks are hidden
                                    ' until someone thaws the layer.
                                    layerObj.IsFrozen = True
                                Else
                                    ' Fallback when the layer could not be created: the block
                                    ' lands on the current layer, which is not frozen here.
                                    layerId = AcadDocDB.Clayer
                                End If

                                '-> insert symbolBlock
                                Dim BaseScale As New Teigha.Geometry.Scale3d(1, 1, 1)
                                Dim BaseRotationAngle As Double = 0
                                Dim FontFactor As Double = 1
                                ' Placed with unit scale and no rotation, since no source text
                                ' supplies an angle in this path.
                                Dim BrObjID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, btr, DrawingFullName, kvp.Value.midPnt, layerId, BaseScale, BaseRotationAngle, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined)
                                If BrObjID.IsValid = True Then

                                    Dim br As BlockReference = TrAct.GetObject(BrObjID, OpenMode.ForRead)

                                    '-> now all attributes will be writen
                                    '----------------------------------------------------------------------------------------
                                    If (br.AttributeCollection Is Nothing = False) AndAlso (br.AttributeCollection.Count > 0) Then
                                        For Each attID As ObjectId In br.AttributeCollection
                                            Dim AttRef As AttributeReference = TrAct.GetObject(attID, OpenMode.ForRead)
                                            Select Case AttRef.Tag.ToUpper
                                                Case "TAG_NUMMER_ELVONIA02"
                                                    AttRef.UpgradeOpen()
                                                    ' Height and width factor are fixed at 1 instead of
                                                    ' being copied from a source text.
                                                    AttRef.Height = FontFactor
                                                    AttRef.WidthFactor = 1
                                                    AttRef.TextString = csvLineItem.pItemTag
                                                Case "PLANTCODE"
                                                    '-> do nothing
                                                Case "PLANTMEMBER"
                                                    '-> do nothing
                                                Case "BAUHAUPTGRUPPE_ELVONIA01"
                                                    AttRef.UpgradeOpen()
                                                    ' Takes the first character of the derived layer
                                                    ' name; for "ABCDE_TXT_JKLMH" this is "A".
                                                    AttRef.TextString = Left(entLayername, 1)
                                                Case "BHG_MAINGROUP"
                                                    AttRef.UpgradeOpen()
                                                    AttRef.TextString = Left(entLayername, 1)
                                                Case "TAG_STANDARD_ELVONIA"
                                                    '-> do nothing
                                                Case "SAPGUID_ELVONIA"
                                                    AttRef.UpgradeOpen()
                                                    AttRef.TextString = csvLineItem.pSapGuid
                                                Case "TAG_NUMMER_NORM"
                                                    AttRef.UpgradeOpen()
                                                    AttRef.TextString = csvLineItem.pNormTag
                                            End Select
                                        Next attID
                                    Else
                                        ' Only logged; the result stays True for a block without
                                        ' attributes.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting Attributes from EDMSText-Block '" & DrawingFullName & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                    End If
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error inserting EDMSText-Block '" & DrawingFullName & "'", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                                    ' Marks the run as failed, but the loop goes on and the Commit
                                    ' still keeps every block that was inserted.
                                    exchangeEDMSText_S3D = False
                                End If

                            End If

                        Next
                    End If

                    '-> commit all of the changes
                    '---------------------------------------------------------------------
                    TrAct.Commit()
                End If

            Catch ex As Exception
                ' An exception skips the Commit, so the Finally discards all layers and blocks
                ' created in this run.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error exchanging EDMS-Text", "TORTERIO.Beltanor.PDSExchange.PDSImport.exchangeEDMSText", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                exchangeEDMSText_S3D = False
            Finally
                If Not (TrAct Is Nothing) Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
        Return exchangeEDMSText_S3D
    End Function

    ''' <summary>
    ''' Applies the matrix to the entity and returns False instead of throwing when the transform
    ''' fails.
    ''' </summary>
    Private Shared Function transformEnt(ByRef Ent As Entity, ByRef Mat As Matrix3d) As Boolean
        Dim ret As Boolean = False
        Try
            ' The type name is tested case-insensitively for "DIMENS"; for example,
            ' "RotatedDimension" becomes "ROTATEDDIMENSION" and matches, so the entity is
            ' transformed through a Dimension variable.
            If Ent.GetType.Name.ToUpper Like "*DIMENS*" Then
                Dim Dim_Ent As Dimension = Ent
                Dim_Ent.TransformBy(Mat)
            Else
                Ent.TransformBy(Mat)
            End If
            ret = True
        Catch ex As Exception
            ret = False
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Runs the layer purge in its own transaction and commits only when that purge returned True;
    ''' otherwise the Finally disposes the transaction uncommitted and no layer is erased.
    ''' </summary>
    Private Shared Function purgeAll(ByRef AcadDocDB As Database) As Boolean
        purgeAll = True
        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction()

            purgeAll = purgeLayerDefs(TrAct, AcadDocDB)

            If purgeAll Then TrAct.Commit()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error purging drawing ('" & AcadDocDB.Filename & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.purgeAll", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            purgeAll = False
        Finally
            If Not (TrAct Is Nothing) Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
    End Function

    Private Shared Function purgeBlockDefs(ByRef TrAct As Transaction, ByRef AcadDocDB As Database) As Boolean
        purgeBlockDefs = True
        Try
            ' The block table is opened for write so that its records can be erased while it is
            ' being enumerated.
            Dim BlockTable As BlockTable = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDocDB.BlockTableId, OpenMode.ForWrite)
            For Each symId As ObjectId In BlockTable
                If symId.IsValid = True AndAlso symId.IsErased = False Then
                    Dim Block As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, symId, OpenMode.ForWrite)
                    ' Proxy, xref, overlay and layout records are never erased, so the model and
                    ' paper space blocks are protected.
                    If Block.IsAProxy = False AndAlso Block.IsFromExternalReference = False AndAlso Block.IsFromOverlayReference = False AndAlso Block.IsLayout = False Then
                        ' Direct references only, with validity forced; a block counts as unused
                        ' when this returns Nothing or an empty collection.
                        Dim ids As ObjectIdCollection = Block.GetBlockReferenceIds(True, True)
                        If (ids Is Nothing = True) OrElse (ids.Count = 0) Then
                            Block.Erase(True)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error purging blockdefinitions in drawing ('" & AcadDocDB.Filename & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.purgeBlockDefs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            purgeBlockDefs = False
        End Try
    End Function

    ''' <summary>
    ''' Erases every layer record that GenerateUsageData marks as not used, within the caller's
    ''' transaction, which decides whether the erasures are kept.
    ''' </summary>
    Private Shared Function purgeLayerDefs(ByRef TrAct As Transaction, ByRef AcadDocDB As Database) As Boolean
        purgeLayerDefs = True
        Try
            Dim LayerTable As LayerTable = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AcadDocDB.LayerTableId, OpenMode.ForWrite)
            ' Must run before IsUsed is read, because IsUsed reflects only the usage data computed
            ' here.
            LayerTable.GenerateUsageData()
            For Each symId As ObjectId In LayerTable
                If symId.IsValid = True AndAlso symId.IsErased = False Then
                    Dim Layer As LayerTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, symId, OpenMode.ForWrite)
                    If Layer.IsUsed = False Then
                        ' Erases only inside the transaction; the layer is really gone only once
                        ' the caller commits.
                        Layer.Erase(True)
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error purging blockdefinitions in drawing ('" & AcadDocDB.Filename & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.purgeBlockDefs", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            purgeLayerDefs = False
        End Try
    End Function

    ''' <summary>
    ''' Saves the working database. If both names are equal, it is written straight to that file.
    ''' Otherwise DestFileName1 is read as the target drawing, its geometry is replaced from
    ''' AcadDocDB, a new revision is set using SaveRevIndex, and the result is saved under
    ''' DestFileName2.
    ''' </summary>
    Private Shared Function doSave(ByRef AcadDocDB As Database, DestFileName1 As String, DestFileName2 As String, ByRef IniFile As IniFileContent_PDS, ByVal SaveRevIndex As Integer) As Boolean
        doSave = True
        Try
            '-> temp dwg own file, as srouce and target, save it
            '------------------------------------------------------------------
            If DestFileName1 = DestFileName2 Then
                Try
                    doSave_WBlock(AcadDocDB, DestFileName1)
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Error saving file (new filename: '" & DestFileName1 & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                    doSave = False
                End Try
                ' Leaves before the merge branch, so no revision is created when the file is
                ' written directly.
                Exit Function
            End If


            '-> temp file will be combined with gereric dwg
            '------------------------------------------------------------------
            Dim originalDB As Database = AcadDocDB
            ' A database with no default drawing content and no document, used only to load the
            ' target file read from disk.
            Dim genericDWGDB As New Database(False, True)
            '- wblock(/writeblock) the part of the temp file (which was open in symbolMaster) into the generic file
            '  and save the files as version 2018
            Try
                Dim okFlg As Boolean = True
                If okFlg = True Then
                    ' DestFileName1 is the drawing that receives the geometry; AcadDocDB supplies
                    ' it through doSave_replaceGeom.
                    genericDWGDB.ReadDwgFile(DestFileName1, FileShare.Read, False, "")
                End If

                If okFlg = True Then
                    ' Order matters: geometry is replaced first, then the revision is raised, then
                    ' the result is saved; each step runs only when the one before returned True,
                    ' and doSave returns False when one did not.
                    okFlg = doSave_replaceGeom(originalDB, genericDWGDB)
                End If

                If okFlg = True Then
                    okFlg = doSave_createNextRevision(genericDWGDB, IniFile, SaveRevIndex)
                End If

                ' The save writes to DestFileName2 in the current DWG format, so DestFileName1 is
                ' left unchanged on disk.
                If okFlg = True Then
                    '-> save the file with next Revision
                    genericDWGDB.SaveAs(DestFileName2, DwgVersion.Current)
                End If
                ' False here means one of the steps returned False; such failures are not logged
                ' in this method.
                doSave = okFlg
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error combining temporary PDS-geometry with existing file (filename: '" & DestFileName1 & "')", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                doSave = False
            Finally
                '-> close genericDWGDb and set to nothing
                '----------------------------------------------------------------------
                genericDWGDB.CloseInput(True)
                ' CloseInput(True) loads all objects and releases the read file before Dispose, so
                ' the file is not left open whether the merge worked or not.
                genericDWGDB.Dispose()
                genericDWGDB = Nothing
            End Try

        Catch ex As Exception
            ' Catches failures outside the inner block; the inner block already logs and handles
            ' its own exceptions.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Error save drawing as '" & DestFileName2 & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            doSave = False
        End Try
    End Function

End Class
