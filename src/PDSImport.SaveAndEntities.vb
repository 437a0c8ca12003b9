' Saves PDS output drawings and converts imported entities according to rows of a configuration
' table. doSave_replaceGeom swaps the "_PDS" model-space entities of a destination database for
' all model-space entities of a PDS database. doSave_WBlock copies a database's model space into a
' fresh database and writes it to disk. doSave_createNextRevision rewrites up to four revision
' blocks and the title block's "AE" attribute, then records the new index in the ini content.
' searchRecForEnt finds a configuration row for an entity, and convertEnt applies a row's New*
' columns inside the caller's transaction, with the dimension-text helpers reading or writing the
' rotation of a dimension's block text.
Imports System.IO
Imports Teigha
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

Partial Public Class PDSImport

#Region "Const"

    ''' <summary>
    ''' Relative drawing paths of the title block and the revision block; doSave_createNextRevision
    ''' derives the block names it matches from them by passing each to TORTERIO_StringPart2 with
    ''' the delimiters "\" and "." and upper-casing the result.
    ''' </summary>
    Const SymbName_Title As String = "TITLE_and_BORDERS\sk-edms_elvonia-pk_standard_ohne-aenderungen.dwg"
    Const SymbName_TitleAenderung As String = "TITLE_and_BORDERS\sk-edms_aenderung_block.dwg"

#End Region

#Region "Saving"

    ''' <summary>
    ''' Returns temporary file name for PDS-Output-DWG
    ''' </summary>
    ''' <param name="DestName"></param>
    ''' <returns></returns>
    Private Shared Function doSave_getTempFileName(ByVal DestName As String) As String
        ' Drops the last four characters of DestName, so "C:\x\plan.dwg" gives
        ' "C:\x\plan_TempPdsOut.dwg"; the name is expected to end in a four-character extension
        ' such as ".dwg".
        Return Left(DestName, DestName.Length - 4) & "_TempPdsOut.dwg"
    End Function

    ''' <summary>
    ''' Inserts complete geometry into destination-DWG
    ''' </summary>
    ''' <param name="CurrentPdsDocDB"></param>
    ''' <param name="DestDocDB"></param>
    ''' <returns>False on any error</returns>
    Private Shared Function doSave_replaceGeom(ByRef CurrentPdsDocDB As Database, ByRef DestDocDB As Database) As Boolean
        ' Stays True unless a database is Nothing or any step throws; the exception itself is
        ' swallowed without a message.
        Dim objReturn As Boolean = True

        If CurrentPdsDocDB IsNot Nothing AndAlso _
            DestDocDB IsNot Nothing Then
            Dim objTransAct As Transaction = Nothing

            Try
                ' First transaction, on the destination only: every model-space entity is opened
                ' for write, but only those on a layer whose name ends with "_PDS"
                ' (case-sensitive) are erased, so other entities in the destination survive the
                ' replacement.
                objTransAct = DestDocDB.TransactionManager.StartTransaction
                Dim objDestModelSpace As BlockTableRecord = getModelSpace(objTransAct, DestDocDB, OpenMode.ForRead)

                'Clear DestinationDWG from entities
                For Each objCurrID As ObjectId In objDestModelSpace
                    Dim objDbEnt As Entity = getObjectByObjectID(objTransAct, objCurrID, OpenMode.ForWrite)
                    If objDbEnt.Layer.EndsWith("_PDS") Then 'PDS-Entities in Model-Space
                        objDbEnt.Erase()
                    End If
                Next

                ' The erases are committed before cloning, so the destination model space no
                ' longer holds the old "_PDS" entities when the new geometry arrives.
                objTransAct.Commit()
                objTransAct.Dispose()
                objTransAct = Nothing

                'copy geometry from current PDS-document
                objTransAct = CurrentPdsDocDB.TransactionManager.StartTransaction
                Dim objSourceModelSpace As BlockTableRecord = getModelSpace(objTransAct, CurrentPdsDocDB, OpenMode.ForRead)
                Dim objObjColl As New ObjectIdCollection
                For Each objCurrId As ObjectId In objSourceModelSpace
                    If objCurrId.IsValid AndAlso Not objCurrId.IsErased Then
                        objObjColl.Add(objCurrId)
                    End If
                Next
                objTransAct.Commit()
                objTransAct.Dispose()
                objTransAct = Nothing

                ' Clones the gathered entities into the destination with the origin as base point,
                ' so coordinates stay unchanged; DuplicateRecordCloning.Ignore keeps the
                ' destination's existing symbol-table records, such as layers with the same name,
                ' instead of overwriting them.
                CurrentPdsDocDB.Wblock(DestDocDB, objObjColl, Geometry.Point3d.Origin, DuplicateRecordCloning.Ignore)
            Catch ex As Exception
                objReturn = False
            Finally
                ' Reached only when an exception left a transaction open; disposing it without a
                ' commit discards its changes.
                If objTransAct IsNot Nothing Then
                    objTransAct.Dispose()
                    objTransAct = Nothing
                End If
            End Try
        Else
            objReturn = False
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' Creates the next revision for the saved PDS-Document
    ''' </summary>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="IniFile"></param>
    ''' <param name="SaveRevIndex"></param>
    ''' <returns></returns>
    Private Shared Function doSave_createNextRevision(ByRef AcadDocDB As Database, ByRef IniFile As IniFileContent_PDS, ByVal SaveRevIndex As Integer) As Boolean
        Dim objReturn As Boolean = True

        Dim objTrans As Transaction = Nothing
        Try
            ' A single transaction covers reading and rewriting every block; it is committed only
            ' on the success path, so any failure or missing block leaves the drawing unchanged.
            objTrans = AcadDocDB.TransactionManager.StartTransaction

            Dim objBlockAenderungName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(SymbName_TitleAenderung, 0, "\", ".", False).ToUpper
            Dim objBlockTitleName As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart2(SymbName_Title, 0, "\", ".", False).ToUpper

            Dim objAenderungColl As New Collection
            Dim objTitleBlockRef As BlockReference = Nothing

            Dim objBlockName As String
            ' Tracks the index of the revision block most recently added to the collection; blocks
            ' without a key are numbered one past it.
            Dim objMaxAenderung As Integer = -1
            Dim i As Integer
            Dim objModelSpace As BlockTableRecord = getModelSpace(objTrans, AcadDocDB, OpenMode.ForWrite)
            For Each objCurrID As ObjectId In objModelSpace
                If objCurrID.IsValid AndAlso Not objCurrID.IsErased Then
                    Dim objDbEnt As Entity = getObjectByObjectID(objTrans, objCurrID, OpenMode.ForRead)
                    ' An exact type match, so only plain BlockReference objects are looked at and
                    ' derived types are skipped.
                    If objDbEnt.GetType.Equals(GetType(BlockReference)) Then
                        Dim objBlockRef As BlockReference = CType(objDbEnt, BlockReference)
                        objBlockName = getBlockName(objTrans, objBlockRef, False).ToUpper
                        If objBlockName = objBlockAenderungName Then
                            Dim objRevItems As New doSave_AenderungAttributes(objTrans, objBlockRef)
                            Dim objRevKey As String = objRevItems.Key
                            ' A revision block with an empty key is given the next two-digit
                            ' index, e.g. "03" after "02", before it is stored.
                            If objRevKey = "" Then
                                objMaxAenderung += 1
                                objRevItems.pAendIndex = Format(objMaxAenderung, "00")
                            End If
                            ' Keys go into a VB Collection, where a repeated key would throw, so
                            ' for a duplicate only the first block is kept; objMaxAenderung then
                            ' follows the last stored block's index.
                            If Not objAenderungColl.Contains(objRevItems.Key) Then
                                objAenderungColl.Add(objRevItems, objRevItems.Key)
                                objMaxAenderung = CInt(objRevItems.pAendIndex)
                            End If
                        ElseIf objBlockName = objBlockTitleName Then
                            ' If several title blocks exist, the last one met in model space is
                            ' the one updated.
                            objTitleBlockRef = CType(objDbEnt, BlockReference)
                        End If
                    End If
                End If
            Next

            If objAenderungColl.Count > 0 AndAlso objTitleBlockRef IsNot Nothing Then
                ' Walks from the new revision down through at most four indexes, skipping anything
                ' below 1. For example, SaveRevIndex 2 visits only 2 and 1.
                For i = SaveRevIndex To SaveRevIndex - 3 Step -1
                    If Not i < 1 Then
                        Dim objAendIndexStr As String = Format(i, "00")
                        Dim objAenderungItems As doSave_AenderungAttributes = Nothing
                        ' With more revisions than blocks, the rows are shifted. For example, if
                        ' getFirstIndex gives 1 and SaveRevIndex is 6, 6 > 4, so i = 6,5,4,3
                        ' writes into the blocks keyed "04","03","02","01". Otherwise, e.g.
                        ' SaveRevIndex 3, each i writes into the block keyed Format(i,"00"). A key
                        ' missing from the collection throws, ending in the generic error and
                        ' False.
                        If SaveRevIndex > doSave_AenderungAttributes.getFirstIndex(objAenderungColl) + 3 Then
                            'Fill with placeholder-number
                            objAenderungItems = CType(objAenderungColl(Format((i - SaveRevIndex) + (doSave_AenderungAttributes.getFirstIndex(objAenderungColl) + 3), "00")), doSave_AenderungAttributes)
                        Else
                            objAenderungItems = CType(objAenderungColl(Format(i, "00")), doSave_AenderungAttributes)
                        End If

                        ' An index newer than both the ini file's last revision and every existing
                        ' block is filled from the ini entry of getLastRevIndex, and empty fields
                        ' fall back to "XXX".
                        If i > IniFile.getLastRevIndex AndAlso i > doSave_AenderungAttributes.getLastIndex(objAenderungColl) Then
                            'Aus IniFile einfügen wenn:
                            ' - Letzten überlagernden Eintrag übertroffen
                            ' - Neuer letzter Index noch kleiner ist als letzten überlagerten Eintrag
                            Dim objAenderungStr As String = Format(IniFile.getLastRevIndex, "00")
                            Dim objAenderungsBez As String = IniFile.getAendBezeichnung(objAenderungStr)
                            If objAenderungsBez = "" Then objAenderungsBez = "XXX"
                            Dim objAenderungsDatum As String = IniFile.getAendDatum(objAenderungStr)
                            If objAenderungsDatum = "" Then objAenderungsDatum = Format("dd.MM.yy", "")
                            Dim objAenderungsBearb As String = IniFile.getAendBearbeiter(objAenderungStr)
                            If objAenderungsBearb = "" Then objAenderungsBearb = "XXX"
                            Dim objAenderungsPruef As String = IniFile.getAendPruefer(objAenderungStr)
                            If objAenderungsPruef = "" Then objAenderungsPruef = "XXX"

                            objAenderungItems.saveValues(objTrans, objAendIndexStr, objAenderungsBez, objAenderungsDatum, objAenderungsBearb, objAenderungsPruef)
                        Else
                            'Wenn In AenderungsColl vorhanden, übernehmen alle bisherigen Einträge, sonst neue einfügen 
                            If i <= doSave_AenderungAttributes.getLastIndex(objAenderungColl) Then
                                Dim objAenderungItems2 As doSave_AenderungAttributes = CType(objAenderungColl(Format(i, "00")), doSave_AenderungAttributes)
                                objAenderungItems.saveValues(objTrans, objAendIndexStr, objAenderungItems2.pAenderung, objAenderungItems2.pDate, objAenderungItems2.pBearbeiter, objAenderungItems2.pPruef)
                            Else
                                objAenderungItems.saveValues(objTrans, objAendIndexStr, IniFile.getAendBezeichnung(objAendIndexStr), IniFile.getAendDatum(objAendIndexStr), IniFile.getAendBearbeiter(objAendIndexStr), IniFile.getAendPruefer(objAendIndexStr))
                            End If
                        End If
                    End If
                Next

                Dim objAttColl As AttributeCollection = objTitleBlockRef.AttributeCollection
                ' The title block's "AE" attribute shows the new revision as two digits, e.g. 7
                ' becomes "07".
                BlockRefSetAttValue(objTrans, objAttColl, "AE", Format(SaveRevIndex, "00"), False, False)

                objTrans.Commit()

                ' Set only after a successful commit, so pNewAendIndex never names a revision that
                ' was not written.
                IniFile.pNewAendIndex = SaveRevIndex

            Else
                ' Either list being empty means nothing is written, and the transaction is
                ' disposed uncommitted.
                MessageAdd("No revision-blocks or no title-block existing, error updating revision-list", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave_createNextRevision", Nothing, MsgTypes.Err, False, Nothing)
                objReturn = False
            End If
        Catch ex As Exception
            MessageAdd("Unknown Error setting next revision", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave_createNextRevision", ex, MsgTypes.Err, False, Nothing)
            objReturn = False
        Finally
            If objTrans IsNot Nothing Then
                objTrans.Dispose()
                objTrans = Nothing
            End If
        End Try

        Return objReturn
    End Function

    ''' <summary>
    ''' Saves Database as Dwg-File
    ''' </summary>
    ''' <param name="SourceDB"></param>
    ''' <param name="DestFileName"></param>
    ''' <returns></returns>
    Private Shared Function doSave_WBlock(ByRef SourceDB As Database, ByVal DestFileName As String) As Boolean
        ' Set to False only by the inner handler; the outer handler logs its message but leaves
        ' the result as it was.
        Dim objReturn As Boolean = True
        Try
            Dim objTempTr As Transaction = Nothing
            Dim objTempDB As Database = Nothing
            Try
                ' A new database with default tables and no document behind it, so the output file
                ' holds only what is cloned into it.
                objTempDB = New Database(True, True)
                ' The transaction on the source only collects valid, non-erased model-space IDs
                ' and is closed before Wblock.
                objTempTr = SourceDB.TransactionManager.StartTransaction
                Dim objModelSpace As BlockTableRecord = getModelSpace(objTempTr, SourceDB, OpenMode.ForRead)
                Dim objObjIdColl As New ObjectIdCollection
                For Each objCurrID As ObjectId In objModelSpace
                    If objCurrID.IsValid AndAlso Not objCurrID.IsErased Then
                        objObjIdColl.Add(objCurrID)
                    End If
                Next
                objTempTr.Commit()
                objTempTr.Dispose()
                objTempTr = Nothing

                'Alle Objekte aus dem Modellbereich in ein neues Dokument schreiben
                SourceDB.Wblock(objTempDB, objObjIdColl, Geometry.Point3d.Origin, DuplicateRecordCloning.Ignore)

                'DB in die angegebene Datei schreiben
                Dim objDestFileName As String = DestFileName
                ' Where "/" is not the folder separator, every "/" becomes "_", so the name is saved
                ' as one file name instead of a folder path. Error messages still show the name as it
                ' was passed.
                If objDestFileName.Contains("/") AndAlso IO.Path.DirectorySeparatorChar <> "/"c Then
                    objDestFileName = objDestFileName.Replace("/", "_")
                End If
                ' CloseInput(True) after saving loads anything still unread and detaches the
                ' database from its file before disposal.
                objTempDB.SaveAs(objDestFileName, DwgVersion.AC3200)
                objTempDB.CloseInput(True)
                objTempDB.Dispose()
                objTempDB = Nothing
            Catch ex As Exception
                MessageAdd("Error saving file under '" & DestFileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave_WBlock", ex, MsgTypes.Err, False, Nothing)
                objReturn = False
            Finally
                If objTempTr IsNot Nothing Then
                    objTempTr.Dispose()
                    objTempTr = Nothing
                End If
                ' Disposes the temporary database and transaction when an exception skipped the
                ' normal cleanup above.
                If objTempDB IsNot Nothing Then
                    objTempDB.Dispose()
                    objTempDB = Nothing
                End If
            End Try
        Catch ex As Exception
            MessageAdd("Unknown error saving file '" & DestFileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.doSave_WBlock", ex, MsgTypes.Err, False, Nothing)
        End Try

        Return objReturn
    End Function

#End Region

#Region "Entities"

    ''' <summary>
    ''' Returns the first row, in table order, whose entity type, colour index and layer filter all
    ''' match Ent, or Nothing if no row matches or Ent is Nothing. The SourceEntType,
    ''' SourceColorIndexFilter and SourceLayerNameFilter columns must hold non-null values, because
    ''' CStr and CInt on DBNull throw and nothing here catches it.
    ''' </summary>
    Private Shared Function searchRecForEnt(ByRef CfgTable As System.Data.DataTable, ByRef Ent As Entity) As DataRow
        Dim objReturn As DataRow = Nothing
        If Ent IsNot Nothing Then
            ' The class name, not the full type name, is compared, e.g. "LINE" for Line or
            ' "DBTEXT" for DBText. Both sides are upper-cased, so matching ignores case.
            Dim objEntTypeUcase As String = Ent.GetType.Name.ToUpper
            Dim objEntLayerUcase As String = Ent.Layer.ToUpper
            Dim objEntCI As Integer = Ent.ColorIndex

            Dim objSelect As String = "SourceColorIndexFilter = " & objEntCI.ToString
            ' The Select result only serves as a gate: when no row has the entity's colour index,
            ' the search is skipped, otherwise every row of the table is tested in full below.
            Dim objDRows() As DataRow = CfgTable.Select(objSelect)
            If objDRows IsNot Nothing AndAlso objDRows.GetUpperBound(0) >= 0 Then
                For Each objCurr As DataRow In CfgTable.Rows
                    'Zu jeder Spalte suchen ob diese passt
                    Dim objFound As Boolean = True
                    If objFound Then
                        'Entity Type  (erzwungene Spalte, wird immer angesteuert)
                        objFound = False
                        Dim objSourceTypeUcase As String = CStr(objCurr("SourceEntType")).ToUpper
                        ' Like is used only when the pattern contains "*" or "?". A pattern
                        ' holding just other Like characters such as "#" is compared literally.
                        ' For example, "*TEXT" matches both "DBTEXT" and "MTEXT".
                        If objSourceTypeUcase.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            'Wildcard-String
                            If objEntTypeUcase Like objSourceTypeUcase Then
                                objFound = True
                            End If
                        Else
                            'normaler String
                            If objSourceTypeUcase = objEntTypeUcase Then
                                objFound = True
                            End If
                        End If
                    End If
                    If objFound Then
                        Dim objRowCi As Integer = CInt(objCurr("SourceColorIndexFilter"))
                        ' The colour must match exactly, and a row value of -1 never matches, so
                        ' such rows are not selected here.
                        objFound = objRowCi <> -1 AndAlso objEntCI = objRowCi
                    End If
                    If objFound Then
                        objFound = False
                        Dim objSourceLayerUcase As String = CStr(objCurr("SourceLayerNameFilter")).ToUpper
                        ' Same rule as the type test. For example, an entity on layer "Pipe_A"
                        ' matches the filter "PIPE*".
                        If objSourceLayerUcase.IndexOfAny(New Char() {"?"c, "*"c}) >= 0 Then
                            'Wildcard-String
                            If objEntLayerUcase Like objSourceLayerUcase Then
                                objFound = True
                            End If
                        Else
                            'normaler String
                            If objSourceLayerUcase = objEntLayerUcase Then
                                objFound = True
                            End If
                        End If
                    End If
                    If objFound Then
                        objReturn = objCurr
                        Exit For
                    End If
                Next
            End If
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' Converts/Updates the entity to correct layer, color, linetype ...
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="ConfigRow">Configuration row of the config table T_Import</param>
    ''' <param name="Ent"></param>
    ''' <param name="DwgScale"></param>
    ''' <returns></returns>
    Private Shared Function convertEnt(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef ConfigRow As DataRow, ByRef Ent As Entity, ByVal DwgScale As Double, ByVal DoDraw As Boolean) As Boolean
        ' Returns True only when every stage runs without an unhandled exception. Failures setting
        ' line weight or colour are logged inside their own handlers and still allow True.
        Dim objReturn As Boolean = False
        If ConfigRow IsNot Nothing AndAlso Ent IsNot Nothing Then
            Dim objErrDesc As String = ""
            Try
                objErrDesc = "Read Entity"
                ' Changes go to this write-opened copy; Ent itself is read only for its layer name
                ' and handle.
                Dim objEnt As Entity = getEntityByObjectID(TrAct, Ent.ObjectId, OpenMode.ForWrite)

                objErrDesc = "Set Layer"
                Dim objNewLayerName As String = CStr(ConfigRow("NewLayerName"))
                ' The layer is changed only when a name is configured and differs ignoring case.
                ' The layer colour defaults to 7 when the configured value is not positive. The
                ' line weight is multiplied by 100, so 0.35 becomes 35.
                If objNewLayerName <> "" AndAlso Ent.Layer.ToUpper <> objNewLayerName.ToUpper Then
                    Dim objLayerColorIndex As Short = 7
                    If Val(ConfigRow("NewLayerColorIndex")) > 0 Then
                        objLayerColorIndex = CShort(Val(ConfigRow("NewLayerColorIndex")))
                    Else
                        'stay white
                    End If
                    Dim objLayerLineWeight As Double = 0
                    If Val(ConfigRow("NewLayerLineWeight")) > 0 Then
                        objLayerLineWeight = Val(ConfigRow("NewLayerLineWeight")) * 100
                    End If
                    Dim objLayer As ObjectId = createLayer(TrAct, AcadDocDB, objNewLayerName, objLayerColorIndex, -1, objLayerLineWeight, "", True, True, 0)
                    If objLayer.IsValid Then
                        objEnt.LayerId = objLayer
                    Else
                        MessageAdd("Error converting Entity-Layer to '" & objNewLayerName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.convertEnt", Nothing, MsgTypes.Err, False, Nothing)
                    End If
                End If

                objErrDesc = "Set LineWeight"
                ' A non-positive or null value leaves the line weight alone. 256 means ByLayer.
                ' Any other value is scaled by 100 and cast to the LineWeight enum, so 0.5 becomes
                ' 50; it is written only when it differs.
                If Not IsDBNull(ConfigRow("NewEntLineWeight")) AndAlso CDbl(ConfigRow("NewEntLineWeight")) > 0 Then
                    Try
                        If CDbl(ConfigRow("NewEntLineWeight")) = 256 Then
                            If objEnt.LineWeight <> LineWeight.ByLayer Then
                                objEnt.LineWeight = LineWeight.ByLayer
                            End If
                        Else
                            Dim objLineWeight As LineWeight = CType(CInt(CDbl(ConfigRow("NewEntLineWeight")) * 100), LineWeight)
                            If objEnt.LineWeight <> objLineWeight Then
                                objEnt.LineWeight = objLineWeight
                            End If
                        End If
                    Catch ex As Exception
                        MessageAdd("Error setting LineWeight to " & ConfigRow("NewEntLineWeight").ToString, "TORTERIO.Beltanor.PDSExchange.PDSImport.convertEnt", ex, MsgTypes.Err, False, Nothing)
                    End Try
                End If

                objErrDesc = "Set ColorIndex"
                ' A non-positive or null colour index leaves the entity's colour unchanged.
                If Not IsDBNull(ConfigRow("NewEntColorIndex")) AndAlso CInt(ConfigRow("NewEntColorIndex")) > 0 Then
                    Try
                        Dim objColorIndex As Integer = CInt(ConfigRow("NewEntColorIndex"))
                        If objEnt.ColorIndex <> objColorIndex Then
                            objEnt.ColorIndex = objColorIndex
                        End If
                    Catch ex As Exception
                        MessageAdd("Error setting Color to " & ConfigRow("NewEntColorIndex").ToString, "TORTERIO.Beltanor.PDSExchange.PDSImport.convertEnt", ex, MsgTypes.Err, False, Nothing)
                    End Try
                End If

                objErrDesc = "Set TextStyle"
                ' The full type name is tested, so any type containing "TEXT" enters, but only
                ' exact DBText and MText objects receive the style. The style name is trimmed and
                ' must exist in the style table and not be erased.
                If objEnt.GetType.ToString.ToUpper Like "*TEXT*" _
                AndAlso Not IsDBNull(ConfigRow("NewTextStyleName")) _
                AndAlso ConfigRow("NewTextStyleName").ToString.Length > 0 Then
                    Dim objTextStyleTable As TextStyleTable = CType(getObjectByObjectID(TrAct, AcadDocDB.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
                    If objTextStyleTable.Has(ConfigRow("NewTextStyleName").ToString.Trim) Then

                        Dim objTextStyleId As ObjectId = objTextStyleTable.Item(ConfigRow("NewTextStyleName").ToString.Trim)
                        If objTextStyleId.IsValid AndAlso Not objTextStyleId.IsErased Then
                            Dim objObjType As String = objEnt.GetType.ToString
                            If objObjType = GetType(DBText).ToString Then
                                Dim objDbText As DBText = CType(objEnt, DBText)
                                setTextStyle(objDbText, objTextStyleId)
                            ElseIf objObjType = GetType(MText).ToString Then
                                Dim objMText As MText = CType(objEnt, MText)
                                setTextStyle(objMText, objTextStyleId)
                            End If
                        End If
                    End If
                End If

                objErrDesc = "Set DimStyle"
                ' Stays 0 unless a dimension style is applied below, and the DimScale stage uses
                ' that 0 to tell whether a style was applied.
                Dim objDimTextRot As Double = 0
                Dim objDimScaleFk As Double = 0
                If objEnt.GetType.ToString.ToUpper Like "*DIMENSION*" _
                AndAlso Not IsDBNull(ConfigRow("NewDimStyleName")) _
                AndAlso ConfigRow("NewDimStyleName").ToString.Length > 0 Then
                    Dim objDimStyleTable As DimStyleTable = CType(getObjectByObjectID(TrAct, AcadDocDB.DimStyleTableId, OpenMode.ForRead), DimStyleTable)
                    If objDimStyleTable.Has(ConfigRow("NewDimStyleName").ToString.Trim) Then
                        Dim objDimStyleID As ObjectId = objDimStyleTable.Item(ConfigRow("NewDimStyleName").ToString.Trim)
                        If objDimStyleID.IsValid AndAlso Not objDimStyleID.IsErased Then
                            Dim objDimStyleRec As DimStyleTableRecord = CType(getObjectByObjectID(TrAct, objDimStyleID, OpenMode.ForRead), DimStyleTableRecord)

                            Dim objDimObj As Dimension = CType(objEnt, Dimension)
                            ' Text rotation and Dimlfac are read before SetDimstyleData, which
                            ' replaces the dimension's overrides with the style's values.
                            objDimTextRot = getDimTextRotation(TrAct, objDimObj)
                            objDimScaleFk = objDimObj.Dimlfac

                            objDimObj.SetDimstyleData(objDimStyleRec)
                        End If
                    End If
                End If

                objErrDesc = "Set DimScale"
                If objEnt.GetType.ToString.ToUpper Like "*DIMENSION*" Then
                    Dim objEntScale As Double = CType(objEnt, Dimension).Dimscale
                    ' Nothing is rescaled when Dimscale already equals DwgScale.
                    If objEntScale <> DwgScale Then
                        Dim objDimObj As Dimension = CType(objEnt, Dimension)
                        Dim objDimPos As Geometry.Point3d = objDimObj.TextPosition
                        objDimObj.Dimscale = DwgScale
                        ' Without a style applied above, the source Dimlfac is still the
                        ' dimension's own, and 1 stands for the style value.
                        If objDimScaleFk = 0 Then
                            objDimScaleFk = objDimObj.Dimlfac
                            objDimObj.Dimlfac = 1
                        End If
                        ' The factor is the source Dimlfac divided by 1000 and by DwgScale. For
                        ' example, 20 with DwgScale 0.01 gives 2. A result of exactly 1 leaves the
                        ' current Dimlfac as it is.
                        If (objDimScaleFk / 1000 / DwgScale) <> 1 Then
                            objDimObj.Dimlfac = objDimScaleFk / 1000 / DwgScale
                        End If
                        If DoDraw Then
                            objEnt.Draw()
                        Else
                            ' Without drawing, the layout is regenerated only if the text has
                            ' stayed within 0.1 of its old spot. If regeneration moves it more
                            ' than 20 units, Dimtmove 2 lets the text be placed back at its old
                            ' position without a leader.
                            If objDimObj.TextPosition.DistanceTo(objDimPos) < 0.1 Then
                                objDimObj.GenerateLayout()
                                If objDimObj.TextPosition.DistanceTo(objDimPos) > 20 Then
                                    objDimObj.Dimtmove = 2
                                    objDimObj.TextPosition = objDimPos
                                End If
                            End If
                        End If
                    End If
                End If

                objReturn = True
            Catch ex As Exception
                ' objErrDesc names the stage that failed, and the handle is printed in hexadecimal
                ' so the entity can be found in the drawing.
                MessageAdd("Error converting Entity (" & objErrDesc & "), Handle: &h" & Hex(Ent.Handle.Value), "TORTERIO.Beltanor.PDSExchange.PDSImport.convertEnt", ex, MsgTypes.Err, False, Nothing)
            End Try
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' Returns the rotation of the first MText in the dimension's block, or 0 when the block holds
    ''' none.
    ''' </summary>
    Private Shared Function getDimTextRotation(ByRef TrAct As Transaction, ByRef DimObj As Dimension) As Double
        Dim objReturn As Double = 0
        Dim objDimBlock As BlockTableRecord = CType(getObjectByObjectID(TrAct, DimObj.DimBlockId, OpenMode.ForRead), BlockTableRecord)
        For Each objCurrId As ObjectId In objDimBlock
            Dim objDbEnt As Entity = getObjectByObjectID(TrAct, objCurrId, OpenMode.ForRead)
            If objDbEnt.GetType.Equals(GetType(MText)) Then
                Dim objMTextObj As MText = CType(objDbEnt, MText)
                objReturn = objMTextObj.Rotation
                Exit For
            End If
        Next

        Return objReturn
    End Function
    ''' <summary>
    ''' Opens the dimension's block for write and sets the first MText found in it to TextRot minus
    ''' pi, so a value from getDimTextRotation comes back turned by half a turn.
    ''' </summary>
    Private Shared Sub setDimTextRotation(ByRef TrAct As Transaction, ByRef DimObj As Dimension, ByVal TextRot As Double)
        Dim objDimBlock As BlockTableRecord = CType(getObjectByObjectID(TrAct, DimObj.DimBlockId, OpenMode.ForWrite), BlockTableRecord)
        For Each objCurrId As ObjectId In objDimBlock
            Dim objDbEnt As Entity = getObjectByObjectID(TrAct, objCurrId, OpenMode.ForRead)
            If objDbEnt.GetType.Equals(GetType(MText)) Then
                objDbEnt = getObjectByObjectID(TrAct, objCurrId, OpenMode.ForWrite)
                CType(objDbEnt, MText).Rotation = TextRot - Math.PI
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns FALSE if the TEXT-Entities do contain any text-value
    ''' </summary>
    ''' <param name="DbEnt"></param>
    ''' <returns></returns>
    Private Shared Function isTextEmpty(ByRef DbEnt As Entity) As Boolean
        Dim objReturn As Boolean = True
        If DbEnt IsNot Nothing Then
            ' Dispatches on the exact class name, so derived types fall through. Nothing,
            ' whitespace-only text and any other entity type all count as empty. MText is judged
            ' by Text rather than Contents, so formatting codes alone do not count as text.
            Select Case DbEnt.GetType.Name
                Case GetType(DBText).Name
                    objReturn = (CType(DbEnt, DBText).TextString.Trim.Length = 0)
                Case GetType(MText).Name
                    objReturn = (CType(DbEnt, MText).Text.Trim.Length = 0)
                Case GetType(AttributeReference).Name
                    objReturn = (CType(DbEnt, AttributeReference).TextString.Trim.Length = 0)
            End Select
        End If
        Return objReturn
    End Function

#End Region

End Class
