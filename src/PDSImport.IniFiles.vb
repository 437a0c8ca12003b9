' Reads the key/value and CSV files that come with an imported drawing and turns their content
' into values the import needs. IniFileContent_PDS answers queries from its collections: border
' corners, border block file name, scale, move vector, revision fields and the file name for
' saving. The two ini readers parse "key = value" lines into private strings, and their
' saveAsAttributes later passes each one to addBlockAttributes_invisible for a title block
' reference. IniSettingsContent_SmartSketch3D keeps shared state: one call finds the border and
' title block name in a database, another loads a semicolon CSV keyed by its first column. Its
' properties expose the results of the latest calls.
Imports System.IO
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports Teigha.Runtime

Partial Public Class PDSImport

#Region "Types supporting the ini-file content"
   Partial Friend Class IniFileContent_PDS

      ''' <summary>
      ''' General ini items keyed by item name, such as 'Maßstab', 'Datum_07' or 'MRP-Nr.'; values
      ''' are turned into text with ToString before they are parsed.
      ''' </summary>
      Private pGeneralAtts As Collection
      ''' <summary>
      ''' View items keyed as view index, a '|' and the item name, e.g. '2|X_Move'; getMoveVec reads
      ''' only the view named by pViewAtts_FirstViewIndex.
      ''' </summary>
      Private pViewAtts As Collection
      ''' <summary>
      ''' Empty until it is set elsewhere; while it is empty, getMoveVec never falls back to the
      ''' view items.
      ''' </summary>
      Private pViewAtts_FirstViewIndex As String
      Friend pNewAendIndex As Integer

      Public Sub New()
         pGeneralAtts = New Collection
         pViewAtts = New Collection
         pViewAtts_FirstViewIndex = ""
         pDwgNrColl = New Collection
         pDwgNrRefColl = New Collection
      End Sub

      ''' <summary>
      ''' Returns left top and right bottom coords of the border in meters. In range X/Y
      ''' </summary>
      ''' <returns>Array of: LeftTopX, RightBottomY, RightBottomX, LeftTopY</returns>
      Friend Function getBorderCoords() As Double()
         ' Order matches the summary: index 0 is left-top X, 1 right-bottom Y, 2 right-bottom X, 3
         ' left-top Y.
         Dim Coords(3) As Double
         If pGeneralAtts.Contains("BoderLeftTopX") Then
            ' Val only accepts a period as decimal separator and stops at the first non-numeric
            ' character, so commas are replaced first; '1,5' becomes 1.5 and then 1500 in the
            ' result.
            Dim MtoMM As Double = 1000
            Coords(0) = Val(pGeneralAtts.Item("BoderLeftTopX").ToString.Replace(",", ".")) * MtoMM
            Coords(1) = Val(pGeneralAtts.Item("BoderRightBottomY").ToString.Replace(",", ".")) * MtoMM
            Coords(2) = Val(pGeneralAtts.Item("BoderRightBottomX").ToString.Replace(",", ".")) * MtoMM
            Coords(3) = Val(pGeneralAtts.Item("BoderLeftTopY").ToString.Replace(",", ".")) * MtoMM
         Else
            ' Returning Nothing instead of an all-zero array lets callers tell a missing border
            ' from one at the origin.
            Coords = Nothing
         End If
         Return Coords
      End Function

      ''' <summary>
      ''' Returns complete filename of the border block (with extension .dwg)
      ''' </summary>
      ''' <returns></returns>
      Friend Function getBorderBlockName() As String
         Dim rString As String = ""
         ' The format value is trimmed and prefixed with 'A', so ' 3 ' gives 'A3_rahmen.dwg';
         ' without the item the A0 file name is used.
         If pGeneralAtts.Contains("Blattformat") Then
            rString = "A" & pGeneralAtts.Item("Blattformat").ToString.Trim & "_rahmen.dwg"
         Else
            rString = "a0_rahmen.dwg"
         End If
         Return rString
      End Function

      ''' <summary>
      ''' returns the scale for this drawing (as divider of 1:xy). Used to scale the border up to the drawing size before moving 
      ''' </summary>
      ''' <returns></returns>
      Friend Function getScale() As Double
         Dim rVal As Double = 1
         If pGeneralAtts.Contains("Maßstab") Then
            ' Only the segment that the helper returns for index -1 around ':' is parsed; a zero,
            ' negative or unparseable number keeps the divider at 1, so the border is never scaled
            ' by zero.
            Dim sSt As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(pGeneralAtts.Item("Maßstab").ToString, -1, ":").Trim
            Dim dValue As Double = Val(sSt.Replace(",", "."))
            If dValue > 0 Then rVal = dValue
         End If
         Return rVal
      End Function

      ''' <summary>
      ''' Builds the insertion offset from meter values times 1000. General items win over view
      ''' items and are not multiplied by DwgScale, while view items are. Example: with no general
      ''' items, view '2' with Y_Move '0,25' and DwgScale 50 gives Y = 0.25 * 1000 * 50 = 12500.
      ''' With neither source the zero vector is returned.
      ''' </summary>
      Friend Function getMoveVec(ByVal DwgScale As Double) As Vector3d
         Dim rVec As New Vector3d(0, 0, 0)
         Dim xMove As Double
         Dim yMove As Double

         ' Both general keys are required; if only one exists, the view items are used instead.
         If pGeneralAtts.Contains("X_Move") AndAlso pGeneralAtts.Contains("Y_Move") Then
            xMove = Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(pGeneralAtts.Item("X_Move").ToString, -1, ":").Trim.Replace(",", "."))
            yMove = Val(TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(pGeneralAtts.Item("Y_Move").ToString, -1, ":").Trim.Replace(",", "."))
            rVec = New Vector3d(xMove * 1000, yMove * 1000, 0)
         ElseIf pViewAtts IsNot Nothing AndAlso pViewAtts.Count > 0 AndAlso pViewAtts_FirstViewIndex <> "" Then
            xMove = 0
            yMove = 0
            ' A missing axis in the view stays 0, while the other axis is still applied.
            If pViewAtts.Contains(pViewAtts_FirstViewIndex & "|X_Move") Then
               xMove = Val(pViewAtts.Item(pViewAtts_FirstViewIndex & "|X_Move").ToString.Replace(",", "."))
            End If
            If pViewAtts.Contains(pViewAtts_FirstViewIndex & "|Y_Move") Then
               yMove = Val(pViewAtts.Item(pViewAtts_FirstViewIndex & "|Y_Move").ToString.Replace(",", "."))
            End If
            rVec = New Vector3d(xMove * 1000 * DwgScale, yMove * 1000 * DwgScale, 0)
         End If
         Return rVec
      End Function

      ''' <summary>
      ''' Returns last changed attribute end index
      ''' </summary>
      ''' <returns></returns>
      Friend Function getLastRevIndex() As Integer
         ' -1 signals that no 'Datum_NN' item exists.
         Dim rVal As Integer = -1
         ' Scanning downward makes the first hit the highest two-digit revision; with Datum_03 and
         ' Datum_07 present the result is 7, and gaps between indices don't matter.
         For i = 99 To 0 Step -1
            If pGeneralAtts.Contains("Datum_" & Format(i, "00")) Then
               rVal = i
               Exit For
            End If
         Next
         Return rVal
      End Function

      ''' <summary>
      ''' AttIndexStr must match the key suffix exactly, so revision 7 has to be passed as '07', as
      ''' Format(i, "00") produces; a missing item gives an empty string. The next three getters
      ''' follow the same rule.
      ''' </summary>
      Friend Function getAendBezeichnung(ByVal AttIndexStr As String) As String
         Dim rVal As String = ""
         If pGeneralAtts.Contains("Art der Änderung_" & AttIndexStr) Then
            rVal = pGeneralAtts.Item("Art der Änderung_" & AttIndexStr).ToString
         End If
         Return rVal
      End Function

      Friend Function getAendDatum(ByVal AttIndexStr As String) As String
         Dim rVal As String = ""
         If pGeneralAtts.Contains("Datum_" & AttIndexStr) Then
            rVal = pGeneralAtts.Item("Datum_" & AttIndexStr).ToString
         End If
         Return rVal
      End Function
      Friend Function getAendBearbeiter(ByVal AttIndexStr As String) As String
         Dim rVal As String = ""
         If pGeneralAtts.Contains("Bearbeiter_" & AttIndexStr) Then
            rVal = pGeneralAtts.Item("Bearbeiter_" & AttIndexStr).ToString
         End If
         Return rVal
      End Function
      Friend Function getAendPruefer(ByVal AttIndexStr As String) As String
         Dim rVal As String = ""
         If pGeneralAtts.Contains("Prüfvermerk_" & AttIndexStr) Then
            rVal = pGeneralAtts.Item("Prüfvermerk_" & AttIndexStr).ToString
         End If
         Return rVal
      End Function

      ''' <summary>
      ''' Builds '&lt;part1&gt;_&lt;revision&gt;[_&lt;Benenung&gt;].dwg'. A NewAttIndex of 0 or more
      ''' replaces the ini revision 'And.', which itself falls back to '00'. Example: MRP-Nr '123',
      ''' Zeichn.-Nr 'A/5', NewAttIndex 4 and Benenung 'X/Y' give '123_A_5_04_X_Y.dwg'.
      ''' </summary>
      Friend Function getSaveName(Optional NewAttIndex As Integer = -1) As String
         Dim rString As String = ""

         Try
            ' An empty part 1, returned after a missing item, is still appended, so the name then
            ' starts with '_'.
            rString &= getSaveName_Part1()

            rString &= "_"
            If NewAttIndex >= 0 Then
               rString &= Format(NewAttIndex, "00")
            Else
               If pGeneralAtts.Contains("And.") Then
                  rString &= pGeneralAtts.Item("And.").ToString
               Else
                  rString &= "00"
               End If
            End If
            '--------------------
            If pGeneralAtts.Contains("Benenung") Then
               rString &= "_"
               ' Slashes become underscores here and again below, so the whole result stays a
               ' single file name rather than a path.
               rString &= pGeneralAtts.Item("Benenung").ToString.Replace("/", "_")
            End If
            '--------------------
            rString &= ".dwg"
         Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error getting filename for saving", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.getSaveName", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            ' Any exception yields an empty name after the message has been logged.
            rString = ""
         End Try
         If rString.Contains("/") Then rString = rString.Replace("/", "_")
         Return rString
      End Function
      Friend Function getSaveName_Part1() As String
         Dim rString As String = ""
         Dim ItemName As String = ""
         ' ItemName is set before each read so the catch can report which key was missing, because
         ' Collection.Item throws for an absent key.
         Try
            ItemName = "MRP-Nr."
            rString &= pGeneralAtts.Item(ItemName).ToString
            rString &= "_"
            ItemName = "Zeichn.-Nr."
            rString &= pGeneralAtts.Item(ItemName).ToString
         Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error getting filename for saving (Item '" & ItemName & "' missing in ini-file)", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.getSaveName_Part1", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            ' A missing second item also discards the first, so the result is either both numbers
            ' or empty.
            rString = ""
         End Try
         If rString.Contains("/") Then rString = rString.Replace("/", "_")
         Return rString
      End Function

   End Class

   Friend Class IniFileContent_ISKETCH
      Private pAusfuehrungsQualitaet As String = ""
      Private pELVONIA_NormTag As String = ""
      Private pSP_ObjectID As String = ""
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Returns Nothing when the file is missing or reading fails. Otherwise it returns a new
      ''' object, even if no known key was found, and unknown keys leave their fields at the empty
      ''' default.
      ''' </summary>
      Public Shared Function readFile(ByVal FileName As String) As IniFileContent_ISKETCH
         Dim rObj As IniFileContent_ISKETCH = Nothing
         Try
            If My.Computer.FileSystem.FileExists(FileName) Then
               ' Read with Encoding.Default, the system's active code page, and split on CR LF
               ' only, so a file with bare LF line endings stays one line.
               Dim completeFile As String = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Default)
               Dim lines() As String = Split(completeFile, vbNewLine)
               Dim newObj As New IniFileContent_ISKETCH
               Dim Line As String
               For Each Line In lines

                  If InStr(Line, "=") > 0 Then
                     ' Key and value are the trimmed parts around '=' that the helper returns for
                     ' indices 0 and 1; keys match case-insensitively, and a repeated key
                     ' overwrites the earlier value.
                     Dim Left As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Line, 0, "=").Trim
                     Dim Right As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Line, 1, "=").Trim
                     Select Case Left.ToUpper
                        Case "Ausführungsqualität".ToUpper
                           newObj.pAusfuehrungsQualitaet = Right
                        Case "ELVONIA NormTag".ToUpper
                           newObj.pELVONIA_NormTag = Right
                        Case "SP ObjectID".ToUpper
                           newObj.pSP_ObjectID = Right
                     End Select
                  End If
               Next
               rObj = newObj
            Else
               TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("File does not exist '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent_ISKETCH.readFile", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            End If
         Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error reading INI-File '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent_ISKETCH.readFile", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
         End Try
         Return rObj
      End Function

      ''' <summary>
      ''' Writes the three values in a fixed order and stops at the first call that returns False,
      ''' so later attributes are not attempted and False is returned. Tags are the field names in
      ''' upper case.
      ''' </summary>
      Public Function saveAsAttributes(ByRef AcadDocDB As Database, ByRef TitleBlockRefID As ObjectId) As Boolean
         Dim bOK As Boolean = True
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "AusfuehrungsQualitaet".ToUpper, Me.pAusfuehrungsQualitaet)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "ELVONIA_NormTag".ToUpper, Me.pELVONIA_NormTag)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "SP_ObjectID".ToUpper, Me.pSP_ObjectID)
         Return bOK
      End Function
   End Class

   Friend Class IniFileContent_ISOApparate
      Private pAusfuehrungsQualitaet As String = ""
      Private pELVONIA_NormTag As String = ""
      Private pSP_ObjectID As String = ""
      Private pProjektname As String = ""
      Private pIso_Z_Nr As String = ""
      Private pREV_B_Nr As String = ""
      Private pPlantcode As String = ""
      Private pPl_Ur As String = ""
      Private pLeitungsnummer_RKL As String = ""
      Private pAutraggeber_Betrieb As String = ""
      Private pAnlage_Objekt As String = ""
      Public Sub New()
      End Sub

      ''' <summary>
      ''' Same parsing as IniFileContent_ISKETCH.readFile, with eleven recognized keys; returns
      ''' Nothing on a missing file or an error.
      ''' </summary>
      Public Shared Function readFile(ByVal FileName As String) As IniFileContent_ISOApparate
         Dim rObj As IniFileContent_ISOApparate = Nothing
         Try
            If My.Computer.FileSystem.FileExists(FileName) Then
               Dim completeFile As String = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Default)
               Dim lines() As String = Split(completeFile, vbNewLine)
               Dim newObj As New IniFileContent_ISOApparate
               Dim Line As String
               For Each Line In lines

                  If InStr(Line, "=") > 0 Then
                     Dim Left As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Line, 0, "=").Trim
                     Dim Right As String = TORTERIO.TORTERIOTools.TORTERIOString.TORTERIO_StringPart(Line, 1, "=").Trim
                     Select Case Left.ToUpper
                        Case "Ausführungsqualität".ToUpper
                           newObj.pAusfuehrungsQualitaet = Right
                        Case "ELVONIA NormTag".ToUpper
                           newObj.pELVONIA_NormTag = Right
                        Case "SP ObjectID".ToUpper
                           newObj.pSP_ObjectID = Right
                        Case "Projektname".ToUpper
                           newObj.pProjektname = Right
                        Case "Iso-Z-Nr".ToUpper
                           newObj.pIso_Z_Nr = Right
                        Case "REV B Nr".ToUpper
                           newObj.pREV_B_Nr = Right
                        Case "Plantcode".ToUpper
                           newObj.pPlantcode = Right
                        Case "Pl-Ur".ToUpper
                           newObj.pPl_Ur = Right
                        Case "Leitungsnummer+RKL".ToUpper
                           newObj.pLeitungsnummer_RKL = Right
                        Case "Autraggeber/Betrieb".ToUpper
                           newObj.pAutraggeber_Betrieb = Right
                        Case "Anlage/Objekt".ToUpper
                           newObj.pAnlage_Objekt = Right
                     End Select
                  End If
               Next
               rObj = newObj
            Else
               TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("File does not exist '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent_ISKETCH.readFile", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            End If
         Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unknown error reading INI-File '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent_ISKETCH.readFile", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
         End Try
         Return rObj
      End Function

      ''' <summary>
      ''' Ini keys containing spaces, '-', '+' or '/' are written under upper-case tags that use
      ''' underscores; the chain stops at the first False.
      ''' </summary>
      Public Function saveAsAttributes(ByRef AcadDocDB As Database, ByRef TitleBlockRefID As ObjectId) As Boolean
         Dim bOK As Boolean = True
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "AusfuehrungsQualitaet".ToUpper, Me.pAusfuehrungsQualitaet)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "ELVONIA_NormTag".ToUpper, Me.pELVONIA_NormTag)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "SP_ObjectID".ToUpper, Me.pSP_ObjectID)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Projektname".ToUpper, Me.pProjektname)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Iso_Z_Nr".ToUpper, Me.pIso_Z_Nr)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "REV_B_Nr".ToUpper, Me.pREV_B_Nr)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Plantcode".ToUpper, Me.pPlantcode)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Pl_Ur".ToUpper, Me.pPl_Ur)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Leitungsnummer_RKL".ToUpper, Me.pLeitungsnummer_RKL)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Autraggeber_Betrieb".ToUpper, Me.pAutraggeber_Betrieb)
         If bOK Then bOK = addBlockAttributes_invisible(AcadDocDB, TitleBlockRefID, "Anlage_Objekt".ToUpper, Me.pAnlage_Objekt)
         Return bOK
      End Function
   End Class
   Friend Class IniSettingsContent_SmartSketch3D

      ''' <summary>
      ''' One data row of the CSV file loaded by readFile; fields are taken by position.
      ''' </summary>
      Friend Class CSVLine
         Friend pIDU As String = ""
         Friend pViewName As String = ""
         Friend pClassInfo As String = ""
         Friend pItemTag As String = ""
         Friend pNormTag As String = ""
         Friend pSapGuid As String = ""
         Friend pLineID As String = ""
         Friend pCsvLineIndex As Integer = 0

         Friend Sub New(ByVal LineStr As String, ByVal CsvLineIndex As Integer)
            ' String.Split treats every ';' as a separator, including one inside quotes.
            Dim splitStrings As String() = LineStr.Split(";"c)
            ' Seven or more fields are accepted and extra fields are ignored; fewer fields throw,
            ' which aborts the whole readFile call.
            If splitStrings.GetLength(0) >= 7 Then
               ' The key is upper-cased, so lookups in CSVContent must use upper-case IDs.
               pIDU = splitStrings(0).ToUpper
               pViewName = splitStrings(1)
               pClassInfo = splitStrings(2)
               pItemTag = splitStrings(3)
               pNormTag = splitStrings(4)
               pSapGuid = splitStrings(5)
               pLineID = splitStrings(6)
               pCsvLineIndex = CsvLineIndex
            Else
               Throw New System.Exception("CSV-Line incorrect, line: " & CsvLineIndex.ToString)
            End If
         End Sub
      End Class


      ''' <summary>
      ''' Shared results of the latest getBorderAndTitleName call, read through the two properties
      ''' below; both are reset at the start of every call.
      ''' </summary>
      Private Shared pBorderAndTitleName_toUse As String = ""
      Private Shared pBorderAndTitle_OldBlockID As ObjectId = ObjectId.Null
      ''' <summary>
      ''' Looks in model space for a non-blank TEXT within Tolerance of the origin and takes the
      ''' first one found. If there is none and SearchInsideBlocks is True, it takes the single
      ''' block reference near the origin. When that reference lies within 0.01 of the origin, it
      ''' scans the TEXT entities of the block definition. Returns True only when a name was found.
      ''' </summary>
      Friend Shared Function getBorderAndTitleName(ByRef AcadDocDB As Database, ByVal SearchInsideBlocks As Boolean, ByVal Tolerance As Double) As Boolean
         Dim rB As Boolean = False
         pBorderAndTitleName_toUse = ""
         pBorderAndTitle_OldBlockID = ObjectId.Null
         Dim trAct As Transaction = Nothing
         Try
            trAct = AcadDocDB.TransactionManager.StartTransaction()
            ' Only reads; the transaction is disposed in Finally without Commit, whether or not an
            ' exception occurred.
            Dim ModSp As BlockTableRecord = getModelSpace(trAct, AcadDocDB, OpenMode.ForRead)
            For Each actOID As ObjectId In ModSp
               If actOID.IsValid AndAlso Not actOID.IsErased Then
                  ' Checking the DXF class name first avoids opening entities that are not TEXT.
                  If actOID.ObjectClass.DxfName = "TEXT" Then
                     Dim act_DBText As DBText = TryCast(trAct.GetObject(actOID, OpenMode.ForRead), DBText)
                     If act_DBText IsNot Nothing Then
                        If act_DBText.Position.DistanceTo(Point3d.Origin) <= Tolerance Then
                           If Not String.IsNullOrWhiteSpace(act_DBText.TextString) Then
                              pBorderAndTitleName_toUse = act_DBText.TextString.Trim
                              rB = True
                           End If
                        End If
                     End If
                  End If
               End If
               If rB Then
                  Exit For
               End If
            Next
            If Not rB AndAlso SearchInsideBlocks Then
               ' Throws when zero or several block references lie near the origin; the catch then
               ' logs and returns False, and the old block ID stays Null.
               pBorderAndTitle_OldBlockID = getOldBorderBlock(trAct, ModSp, Tolerance)
               If pBorderAndTitle_OldBlockID.IsValid Then
                  Dim blRef As BlockReference = TryCast(trAct.GetObject(pBorderAndTitle_OldBlockID, OpenMode.ForRead), BlockReference)
                  If blRef IsNot Nothing Then
                     ' This fixed 0.01 limit, independent of Tolerance, lets text positions in the
                     ' block definition be compared with the origin as if they were in model
                     ' space.
                     If blRef.Position.DistanceTo(Point3d.Origin) < 0.01 Then
                        Dim bTRB As BlockTableRecord = CType(trAct.GetObject(blRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                        ' There is no Exit For here, so if several texts qualify, the last one
                        ' enumerated wins, unlike in the model-space search.
                        For Each sOID As ObjectId In bTRB
                           If sOID.ObjectClass.DxfName = "TEXT" Then
                              Dim act_DBText As DBText = TryCast(trAct.GetObject(sOID, OpenMode.ForRead), DBText)
                              If act_DBText IsNot Nothing Then
                                 If getTextPositionPoint(act_DBText).DistanceTo(Point3d.Origin) <= Tolerance Then
                                    If Not String.IsNullOrWhiteSpace(act_DBText.TextString) Then
                                       pBorderAndTitleName_toUse = act_DBText.TextString.Trim
                                       rB = True
                                    End If
                                 End If
                              End If
                           End If
                        Next
                     End If
                  End If
               End If
            End If

         Catch ex As System.Exception
            ' Any exception, including those thrown by getOldBorderBlock, ends in False.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Name of Border and Titleblock can't be evaluated (from text object at 0,0,0)", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            rB = False
         Finally
            If trAct IsNot Nothing Then
               trAct.Dispose()
               trAct = Nothing
            End If
         End Try
         Return rB
      End Function

      ''' <summary>
      ''' Collects every block reference within Tolerance of the origin and demands exactly one; for
      ''' example, references at (0,0,0) and (0.001,0,0) with Tolerance 0.01 make it throw.
      ''' </summary>
      Private Shared Function getOldBorderBlock(ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByVal Tolerance As Double) As ObjectId
         Dim rOID As ObjectId = ObjectId.Null
         ''-------------------------
         Dim blInsOIDs As New ObjectIdCollection
         '' find old BorderAndTitleblock BlockRef
         For Each actOID As ObjectId In ModSp
            If actOID.IsValid AndAlso Not actOID.IsErased Then
               If actOID.ObjectClass.DxfName = "INSERT" Then
                  Dim actBlRef As BlockReference = TryCast(TrAct.GetObject(actOID, OpenMode.ForRead), BlockReference)
                  If actBlRef IsNot Nothing Then
                     If actBlRef.Position.DistanceTo(Point3d.Origin) <= Tolerance Then
                        blInsOIDs.Add(actOID)
                     End If
                  End If
               End If
            End If
         Next
         If blInsOIDs.Count = 1 Then
            rOID = blInsOIDs.Item(0)
         ElseIf blInsOIDs.Count = 0 Then
            Throw New System.Exception("No Border-/Titleblock found in original dataset")
         Else
            Throw New System.Exception("More than one Border-/Titleblock found in original dataset")
         End If
         ''-------------------------
         Return rOID
      End Function
      ''' <summary>
      ''' Empty before the first call and whenever no name was found.
      ''' </summary>
      Friend Shared ReadOnly Property BorderAndTitleblock_Filename As String
         Get
            Return pBorderAndTitleName_toUse
         End Get
      End Property
      ''' <summary>
      ''' Set even when no text was found in the block, so it can be valid while the file name is
      ''' empty.
      ''' </summary>
      Friend Shared ReadOnly Property BorderAndTitleBlock_OldBlockRefID As ObjectId
         Get
            Return pBorderAndTitle_OldBlockID
         End Get
      End Property

      ''' <summary>
      ''' Keyed by the upper-cased first column; Nothing until readFile runs.
      ''' </summary>
      Private Shared pCSVContent As SortedList(Of String, CSVLine) = Nothing
      Friend Shared Function readFile(ByVal FileName As String) As Boolean
         Dim rB As Boolean = False
         ' Replaced on every call, so earlier content is dropped even if this read fails; after a
         ' bad row it holds the rows read before it.
         pCSVContent = New SortedList(Of String, CSVLine)
         Try
            If My.Computer.FileSystem.FileExists(FileName) Then
               '' read file and create a collection for the next step
               Dim completeFile As String = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Default)
               Dim lines() As String = Split(completeFile, vbNewLine)
               Dim lineIndex As Integer = 0
               Dim Line As String
               For Each Line In lines
                  ' Index 0 is the header row and is skipped; blank lines are skipped but still
                  ' counted, so CsvLineIndex is the 0-based line position in the file.
                  If lineIndex > 0 AndAlso Not String.IsNullOrWhiteSpace(Line) Then
                     Dim actLineInfo As New CSVLine(Line, lineIndex)
                     ' For a duplicate key the first row is kept and later ones are dropped
                     ' without a message.
                     If Not pCSVContent.ContainsKey(actLineInfo.pIDU) Then
                        pCSVContent.Add(actLineInfo.pIDU, actLineInfo)
                     End If
                  End If
                  lineIndex += 1
               Next
               rB = True
            Else
               TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist '" & FileName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
               rB = False
            End If
         Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error reading CSV-File '" & FileName & "'", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Auto, False, Nothing)
            rB = False
         End Try
         Return rB
      End Function

      ''' <summary>
      ''' Returns the list object itself, so changes made through it by callers alter the shared
      ''' state.
      ''' </summary>
      Friend Shared ReadOnly Property CSVContent As SortedList(Of String, CSVLine)
         Get
            Return pCSVContent
         End Get
      End Property


   End Class

#End Region


End Class
