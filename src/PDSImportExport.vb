' Reads a sectioned INI-style export file into keyed collections, then writes that content into a
' drawing's title block through Teigha database objects. readFile builds an instance line by line.
' It routes each name=value pair to the general, view, drawing-number or drawing-reference
' collections according to the current section, and stores each EDMS text row in a tag-keyed table
' whose columns come from a header row. The fill methods run afterwards inside a caller's
' transaction: fillGeneralAttributes sets attributes on an existing title block reference, while
' setAenderungBlrefs and setDwgVerweise insert extra block files offset from that reference and
' fill them. The two getEDMSText functions answer per-tag lookups against the EDMS table, and
' readFile and the fill methods report problems through TORTERIOMessaging, signalling them by
' returning Nothing or False.
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class PDSImport

    Partial Friend Class IniFileContent_PDS

        ''' <summary>
        ''' Drawing numbers from "Zeichnungs-Nr._NN" lines of the General section, keyed by the
        ''' two-character suffix NN; setDwgVerweise pairs them with pDwgNrRefColl under the same
        ''' key.
        ''' </summary>
        Private pDwgNrColl As Collection
        ''' <summary>
        ''' Related-drawing values from "Zugehörige Zeichnungen_NN" lines, keyed by the same
        ''' two-character suffix as pDwgNrColl.
        ''' </summary>
        Private pDwgNrRefColl As Collection

        ''' <summary>
        ''' Maps each upper-cased EDMS column name to its zero-based field index, taken from the
        ''' last header row read; stays Nothing until such a row appears.
        ''' </summary>
        Private pEDMSHeader As Collection
        ''' <summary>
        ''' Holds whole EDMS data rows keyed by their upper-cased TAG field; it is created only when
        ''' the first row is read, so it stays Nothing for files without rows.
        ''' </summary>
        Private pEDMSValues As Collection

        ''' <summary>
        ''' Returns a filled instance, or Nothing when the file is missing or any exception occurs
        ''' during parsing. The text is split on vbNewLine (CR+LF), so each CR+LF-terminated line is
        ''' one entry.
        ''' </summary>
        Public Shared Function readFile(ByVal FileName As String) As IniFileContent_PDS
            Dim ret As IniFileContent_PDS = Nothing

            Try
                Dim fileEx As Boolean = My.Computer.FileSystem.FileExists(FileName)
                If Not fileEx Then
                    TORTERIOMessaging.MessageAdd("File does not exist '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                Else
                    Dim FileString As String = My.Computer.FileSystem.ReadAllText(FileName, System.Text.Encoding.Default)

                    Dim cont() As String = Split(FileString, vbNewLine)

                    ' inisect names the current section; an empty value means no recognised
                    ' section is open, so name=value lines are ignored. ViewIndex is the number of
                    ' the current View section.
                    Dim inisect As String = ""
                    Dim ViewIndex As Integer = 0

                    Dim iniC As New IniFileContent_PDS

                    For Each lstr As String In cont

                        Dim varname As String = ""
                        Dim varvalue As String = ""

                        ' Sections are recognised by their first six characters only, compared
                        ' case-insensitively, so "[General]" and "[GENERAL_X]" both open General.
                        Select Case Left(lstr, 6).ToUpper
                            Case "[Gener".ToUpper
                                inisect = "General"
                                ViewIndex = 0
                            Case "[View_".ToUpper
                                inisect = "View"
                                ' Mid from position 7 skips "[View_", and Val reads leading digits
                                ' and stops at "]". For example, "[View_12]" gives 12, and a
                                ' header without a number gives 0.
                                ViewIndex = CInt(Val(Mid(lstr, 7)))
                            ' Only the exact headers [EDMS_TEXT_HEADER] and [EDMS_TEXT] switch the
                            ' section; any other line starting with [EDMS_ leaves the current
                            ' section unchanged.
                            Case "[EDMS_".ToUpper
                                'EXAMPLE:
                                'EDMS_TEXT_HEADER
                                'TAG;DESC_DE;NORM_TAG
                                'EDMS_TEXT
                                'A1_P1;"ANTRIEB";A1
                                '/EDMS_TEXT
                                '/EDMS_TEXT_HEADER

                                If lstr.ToUpper = "[EDMS_TEXT_HEADER]" Then
                                    inisect = "EDMSTextHeader"
                                ElseIf lstr.ToUpper = "[EDMS_TEXT]" Then
                                    inisect = "EDMSTextValues"
                                End If

                            ' Any line starting with [/EDMS closes either EDMS section, so
                            ' following lines are ignored until the next section header.
                            Case "[/EDMS".ToUpper
                                inisect = ""
                            Case Else
                                ' Lines without "=" leave varname empty, which the EDMS branches
                                ' below require; in General or View sections such lines are
                                ' skipped.
                                If lstr.Contains("=") Then
                                    varname = TORTERIOString.TORTERIO_StringPart(lstr, 0, "=")
                                    ' The value is everything after the first "=". For example,
                                    ' "Maßstab=1:50" gives varname "Maßstab" (length 7), and Mid
                                    ' from 9 gives "1:50". A line containing "=" inside an EDMS
                                    ' section gets a name, matches no branch below and is dropped.
                                    varvalue = Mid(lstr, varname.Length + 2)
                                End If
                        End Select

                        If varname.Length > 0 AndAlso inisect = "General" Then
                            If varname.ToUpper.StartsWith("Zeichnungs-Nr._".ToUpper) Then
                                ' The key is the last two characters of the name, e.g.
                                ' "Zeichnungs-Nr._03" gives "03", which setDwgVerweise looks up as
                                ' Format(li, "00"). On a duplicate key the first value is kept and
                                ' a message is added.
                                If Not iniC.pDwgNrColl.Contains(Right(varname, 2)) Then
                                    iniC.pDwgNrColl.Add(varvalue, Right(varname, 2))
                                Else
                                    TORTERIOMessaging.MessageAdd("Multiple items with same name '" & lstr & "' defined in file '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                                End If
                            ElseIf varname.ToUpper.StartsWith("Zugehörige Zeichnungen_".ToUpper) Then
                                If Not iniC.pDwgNrRefColl.Contains(Right(varname, 2)) Then
                                    iniC.pDwgNrRefColl.Add(varvalue, Right(varname, 2))
                                Else
                                    TORTERIOMessaging.MessageAdd("Multiple items with same name '" & lstr & "' defined in file '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                                End If
                            Else
                                ' All other General names are stored upper-cased. Visual Basic
                                ' Collection keys compare case-insensitively, so the fill methods
                                ' can look them up in mixed case.
                                If Not iniC.pGeneralAtts.Contains(varname.ToUpper) Then
                                    iniC.pGeneralAtts.Add(varvalue, varname.ToUpper)
                                Else
                                    TORTERIOMessaging.MessageAdd("Multiple items with same name '" & lstr & "' defined in file '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                                End If
                            End If
                        ElseIf varname.Length > 0 AndAlso inisect = "View" Then
                            ' Records, as a string, the index of the first View section that
                            ' contributed a pair; it stays "" until then.
                            If iniC.pViewAtts_FirstViewIndex = "" Then
                                iniC.pViewAtts_FirstViewIndex = ViewIndex.ToString
                            End If
                            ' Keys combine the view number and the upper-cased name, e.g. "2|"
                            ' followed by the name, so the same name can appear once per view.
                            If Not iniC.pViewAtts.Contains(ViewIndex.ToString & "|" & varname.ToUpper) Then
                                iniC.pViewAtts.Add(varvalue, ViewIndex.ToString & "|" & varname.ToUpper)
                            Else
                                TORTERIOMessaging.MessageAdd("Multiple items with same name '" & lstr & "' defined in file '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                            End If
                        ElseIf varname.Length = 0 AndAlso inisect = "EDMSTextHeader" Then
                            ' The section header line itself arrives here too, because the Select
                            ' has just set inisect and varname is empty; the "[" test keeps it
                            ' from being parsed as a column row.
                            If Not lstr.StartsWith("[") Then
                                If lstr.Trim.Length > 0 Then
                                    Dim vals() As String = lstr.Trim.Split(";")
                                    ' Each header row replaces the whole map. For example,
                                    ' "TAG;DESC_DE;NORM_TAG" maps TAG to 0, DESC_DE to 1 and
                                    ' NORM_TAG to 2. A repeated column name makes Add throw, so
                                    ' readFile returns Nothing.
                                    iniC.pEDMSHeader = New Collection
                                    For valInd As Integer = 0 To vals.GetUpperBound(0)
                                        iniC.pEDMSHeader.Add(valInd, vals(valInd).Trim.ToUpper)
                                    Next
                                End If
                            End If
                        ElseIf varname.Length = 0 AndAlso inisect = "EDMSTextValues" Then
                            If Not lstr.StartsWith("[") Then
                                If lstr.Trim.Length > 0 Then
                                    Dim vals() As String = lstr.Trim.Split(";")
                                    If iniC.pEDMSValues Is Nothing Then
                                        iniC.pEDMSValues = New Collection
                                    End If
                                    ' The TAG column must already be known from an earlier header
                                    ' row; otherwise Item throws and the whole read returns
                                    ' Nothing, and the same happens if a row has fewer fields than
                                    ' the TAG index. With the header above, the row
                                    ' A1_P1;"ANTRIEB";A1 is keyed "A1_P1".
                                    Dim TAGVal As String = vals(CInt(iniC.pEDMSHeader.Item("TAG"))).ToUpper
                                    If iniC.pEDMSValues.Contains(TAGVal) Then
                                        TORTERIOMessaging.MessageAdd("Key '" & TAGVal & "' duplicate in INI-file", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile")
                                    Else
                                        ' The whole trimmed row is kept and split again at lookup
                                        ' time; when a tag repeats, the first row wins.
                                        iniC.pEDMSValues.Add(lstr.Trim, TAGVal)
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' ret is assigned only after the loop completes, so a parse interrupted by an
                    ' exception never returns a partial instance.
                    ret = iniC
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unknown error reading INI-File '" & FileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.SPPID_IniFile.readFile", ex)
            End Try

            Return ret
        End Function

        ''' <summary>
        ''' Copies selected General entries into the attributes of the given title block. Each
        ''' mapping runs only when its key is present, so absent entries leave existing attribute
        ''' values untouched. Returns False only when an exception is caught.
        ''' </summary>
        Friend Function fillGeneralAttributes(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal SaveRevIndex As Integer) As Boolean
            Dim success As Boolean = True

            Try
                If Me.pGeneralAtts.Contains("OMV-ID") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "OMV_ID", Me.pGeneralAtts.Item("OMV-ID").ToString)
                End If
                If Me.pGeneralAtts.Contains("Benenung") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "Bezeichnung", Me.pGeneralAtts.Item("Benenung").ToString)
                End If
                If Me.pGeneralAtts.Contains("Maßstab") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "M", Me.pGeneralAtts.Item("Maßstab").ToString)
                End If
                If Me.pGeneralAtts.Contains("Blattformat") Then
                    Dim blFormStr As String = Me.pGeneralAtts.Item("Blattformat").ToString
                    ' Takes the first digit among the first three characters, e.g. "A3" gives "3"
                    ' and "A0" gives "0". If none of them is a digit, a message is added and F is
                    ' left as it was.
                    If blFormStr.Length >= 1 AndAlso "0123456789".Contains(Mid(blFormStr, 1, 1)) Then
                        Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "F", Mid(blFormStr, 1, 1))
                    ElseIf blFormStr.Length >= 2 AndAlso "0123456789".Contains(Mid(blFormStr, 2, 1)) Then
                        Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "F", Mid(blFormStr, 2, 1))
                    ElseIf blFormStr.Length >= 3 AndAlso "0123456789".Contains(Mid(blFormStr, 3, 1)) Then
                        Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "F", Mid(blFormStr, 3, 1))
                    Else
                        TORTERIOMessaging.MessageAdd("Error getting character for paper-format from string '" & blFormStr & "' from PDS-ini file", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.fillAttributes")
                    End If
                End If
                ' The "PlUr" value is split: everything after the first character goes to U, and
                ' the first character goes to P. For example, "4711" gives P "4" and U "711".
                If Me.pGeneralAtts.Contains("PlUr") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "U", Mid(Me.pGeneralAtts.Item("PlUr").ToString, 2))
                End If
                If Me.pGeneralAtts.Contains("PlUr") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "P", Left(Me.pGeneralAtts.Item("PlUr").ToString, 1))
                End If
                If Me.pGeneralAtts.Contains("Anlagencode") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "ANLCODE", Me.pGeneralAtts.Item("Anlagencode").ToString)
                End If
                ' The file's value for "And." is not used; its presence alone sets AE to
                ' SaveRevIndex as two digits, e.g. 7 becomes "07".
                If Me.pGeneralAtts.Contains("And.") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "AE", Format(SaveRevIndex, "00"))
                End If

                ' "Zeichn.-Nr." does not start with readFile's "Zeichnungs-Nr._" prefix, so it is
                ' stored in the general collection and is available here.
                If Me.pGeneralAtts.Contains("Zeichn.-Nr.") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "ZNR", Me.pGeneralAtts.Item("Zeichn.-Nr.").ToString)
                End If

                If Me.pGeneralAtts.Contains("MRP-Nr.") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "MRP-NR", Me.pGeneralAtts.Item("MRP-Nr.").ToString)
                End If
                If Me.pGeneralAtts.Contains("Anlage/Object:") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "ANL", Me.pGeneralAtts.Item("Anlage/Object:").ToString)
                End If
                If Me.pGeneralAtts.Contains("Auftraggeber/Betrieb:") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "AG", Me.pGeneralAtts.Item("Auftraggeber/Betrieb:").ToString)
                End If
                ' The "_00" entries fill the title block's own check, editor and date fields;
                ' setAenderungBlrefs scans revisions only from 01 upward.
                If Me.pGeneralAtts.Contains("Prüfvermerk_00") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "GEPR", Me.pGeneralAtts.Item("Prüfvermerk_00").ToString)
                End If
                If Me.pGeneralAtts.Contains("Bearbeiter_00") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "GEZ", Me.pGeneralAtts.Item("Bearbeiter_00").ToString)
                End If
                If Me.pGeneralAtts.Contains("Datum_00") Then
                    Call BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "DAT", Me.pGeneralAtts.Item("Datum_00").ToString)
                End If

                ' Runs after all attribute values are set, so the positions reflect the final
                ' texts.
                Call BlockRefUpdateAttPositions(TrAct, BlRef)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("Unknown error filling attribute-values in title-block", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.fillAttributes", ex)
                success = False
            End Try

            Return success
        End Function

        ''' <summary>
        ''' Inserts four revision-row blocks beside the title block and fills them from the numbered
        ''' General entries. Returns False when the block file is missing, an insert fails or an
        ''' exception is caught; rows inserted before a failure stay in Space.
        ''' </summary>
        Friend Function setAenderungBlrefs(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef TitleBlRef As BlockReference,
                                         ByVal DrawAnyway As Boolean, ByVal SaveRevIndex As Integer) As Boolean
            Dim success As Boolean = True

            ' Without this block file nothing is inserted and the method returns False.
            Dim AenderungBlockName As String = PDSImport.SymbolDirectory & "\" & SymbName_TitleAenderung
            Dim rbfileEx As Boolean = My.Computer.FileSystem.FileExists(AenderungBlockName)
            If rbfileEx Then
                Try
                    'Find last rev-index
                    Dim nLastRevIndex As Integer = -1
                    Dim nStartRevIndex As Integer = -1
                    ' Scanning down from 99, the first "Datum_NN" found is the highest revision,
                    ' and the window of rows ends there. For example, a highest revision of 06
                    ' gives start 03, so rows 03 to 06 are drawn; a highest revision of 02 clamps
                    ' the start to 01, so rows 01 to 04 are drawn.
                    For ri As Integer = 99 To 1 Step -1
                        If Me.pGeneralAtts.Contains("Datum_" & Format(ri, "00")) Then
                            nLastRevIndex = ri
                            nStartRevIndex = ri - 3
                            If nStartRevIndex < 1 Then
                                nStartRevIndex = 1
                            End If
                            Exit For
                        End If
                    Next

                    ' With no "Datum_NN" entry at all, rows are drawn only if DrawAnyway is set;
                    ' nStartRevIndex is then -1 and is clamped to 1 below.
                    If nLastRevIndex >= 0 OrElse DrawAnyway Then
                        If nStartRevIndex <= 1 Then
                            nStartRevIndex = 1
                        End If

                        Dim aenderungBlRef As BlockReference = Nothing

                        For li As Integer = 0 To 3 'Only 4 lines for revisions
                            'insert revision-text-block
                            Dim new_aenderung_obID As ObjectId = BlockRefInsert(TrAct, Space, AenderungBlockName, TitleBlRef.Position,
                                                                                TitleBlRef.LayerId, TitleBlRef.ScaleFactors, 0.0#,
                                                                                True)
                            If new_aenderung_obID.IsValid Then
                                aenderungBlRef = getObjectByObjectID(TrAct, new_aenderung_obID)
                                ' Each row is placed at the title block's insertion point, layer
                                ' and scale, then moved by (-185, 67 + 6·li) times the X scale, so
                                ' the rows stack 6 units upward. At scale 2, li 1 gives (-370,
                                ' 146).
                                aenderungBlRef.TransformBy(Matrix3d.Displacement(New Vector3d(-185, 67 + 6 * li, 0) * TitleBlRef.ScaleFactors.X))


                                ' RevStr supplies both the AENR number and the "_NN" suffix of
                                ' every key looked up for this row.
                                Dim RevStr As String = Format(nStartRevIndex + li, "00")

                                Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "AENR", RevStr)
                                ' Missing entries are written as empty strings, so a row shows
                                ' blanks rather than the block's defaults.
                                If Me.pGeneralAtts.Contains("Art der Änderung_" & RevStr) Then
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "AEND-TEXT", Me.pGeneralAtts.Item("Art der Änderung_" & RevStr).ToString, True)
                                Else
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "AEND-TEXT", "")
                                End If
                                If Me.pGeneralAtts.Contains("Datum_" & RevStr) Then
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "DAT", Me.pGeneralAtts.Item("Datum_" & RevStr).ToString)
                                Else
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "DAT", "")
                                End If
                                If Me.pGeneralAtts.Contains("Bearbeiter_" & RevStr) Then
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEZ", Me.pGeneralAtts.Item("Bearbeiter_" & RevStr).ToString)
                                Else
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEZ", "")
                                End If
                                If Me.pGeneralAtts.Contains("Prüfvermerk_" & RevStr) Then
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEPR", Me.pGeneralAtts.Item("Prüfvermerk_" & RevStr).ToString)
                                Else
                                    Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEPR", "")
                                End If
                                ' The row right after getLastRevIndex() is the one being added.
                                ' Any field still empty after the lookups above is read back and
                                ' filled with "XXX", or with today's date as dd.MM.yy for DAT.
                                If (nStartRevIndex + li) = getLastRevIndex() + 1 Then
                                    If BlockRefGetAttValue(TrAct, aenderungBlRef.AttributeCollection, "AEND-TEXT") = "" Then
                                        Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "AEND-TEXT", "XXX", True)
                                    End If
                                    If BlockRefGetAttValue(TrAct, aenderungBlRef.AttributeCollection, "DAT") = "" Then
                                        Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "DAT", Format(Now(), "dd.MM.yy"))
                                    End If
                                    If BlockRefGetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEZ") = "" Then
                                        Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEZ", "XXX")
                                    End If
                                    If BlockRefGetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEPR") = "" Then
                                        Call BlockRefSetAttValue(TrAct, aenderungBlRef.AttributeCollection, "GEPR", "XXX")
                                    End If
                                End If
                                Call BlockRefUpdateAttPositions(TrAct, aenderungBlRef)

                            Else
                                ' The loop stops at the first failed insert, and the method
                                ' returns False.
                                TORTERIOMessaging.MessageAdd("Error revision-block could not be inserted '" & AenderungBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setAenderungBlrefs")
                                success = False
                                Exit For
                            End If


                        Next

                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unknown error setting title-block-revisions", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setAenderungBlrefs", ex)
                    success = False
                End Try
            Else
                TORTERIOMessaging.MessageAdd("Error revision-block does not exist '" & AenderungBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setAenderungBlrefs")
                success = False
            End If

            Return success
        End Function

        ''' <summary>
        ''' Inserts one drawing-reference block per consecutive pair of drawing number and related
        ''' drawing, and places them beside the title block. Returns False when the block file is
        ''' missing, an insert fails or an exception is caught.
        ''' </summary>
        Friend Function setDwgVerweise(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef TitleBlRef As BlockReference) As Boolean
            Dim success As Boolean = True

            Dim DwgRefBlockName As String = PDSImport.SymbolDirectory & "\" & SymbName_TitleVerweis
            Dim rbfileEx As Boolean = My.Computer.FileSystem.FileExists(DwgRefBlockName)
            If rbfileEx Then
                Try
                    Dim dwgRefBlRef As BlockReference = Nothing

                    ' Starts at "00" and stops at the first index missing from either collection,
                    ' so the numbering must be contiguous from 00. For example, keys 00, 01 and 03
                    ' draw only rows 00 and 01, and a file starting at 01 draws nothing.
                    For li As Integer = 0 To 99
                        Dim liStr As String = Format(li, "00")
                        If Me.pDwgNrColl.Contains(liStr) AndAlso Me.pDwgNrRefColl.Contains(liStr) Then
                            Dim new_dwgRef_obID As ObjectId = BlockRefInsert(TrAct, Space, DwgRefBlockName, TitleBlRef.Position,
                                                                                TitleBlRef.LayerId, TitleBlRef.ScaleFactors, 0.0#,
                                                                                True)
                            If new_dwgRef_obID.IsValid Then
                                dwgRefBlRef = getObjectByObjectID(TrAct, new_dwgRef_obID)
                                ' Moves the row by (-350, 25 + 6·li) times the title block's X
                                ' scale, so each reference stacks 6 units above the previous one.
                                dwgRefBlRef.TransformBy(Matrix3d.Displacement(New Vector3d(-350, 25 + 6 * li, 0) * TitleBlRef.ScaleFactors.X))

                                If Me.pDwgNrColl.Contains(liStr) Then
                                    Call BlockRefSetAttValue(TrAct, dwgRefBlRef.AttributeCollection, "ZNR", Me.pDwgNrColl.Item(liStr).ToString, False)
                                End If
                                If Me.pDwgNrRefColl.Contains(liStr) Then
                                    Call BlockRefSetAttValue(TrAct, dwgRefBlRef.AttributeCollection, "ZUG-ZCHNG", Me.pDwgNrRefColl.Item(liStr).ToString, False)
                                End If


                                Call BlockRefUpdateAttPositions(TrAct, dwgRefBlRef)

                            Else
                                ' The loop stops at the first failed insert; rows already inserted
                                ' remain.
                                TORTERIOMessaging.MessageAdd("Error dwg-reference-block could not be inserted '" & DwgRefBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setDwgVerweise")
                                success = False
                                Exit For
                            End If
                        Else
                            Exit For
                        End If
                    Next

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd("Unknown error inserting drawing-reference-block '" & DwgRefBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setDwgVerweise", ex)
                    success = False
                End Try
            Else
                TORTERIOMessaging.MessageAdd("Error drawing-reference-block does not exist '" & DwgRefBlockName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.IniFileContent.setDwgVerweise")
                success = False
            End If

            Return success
        End Function

        ''' <summary>
        ''' Returns the SAP_GUID field of the row stored for the tag, which is trimmed and
        ''' upper-cased to match how readFile keyed it. Returns "" when the tag is blank, when there
        ''' is no header or SAP_GUID column, or when no row exists for the tag. The field is the raw
        ''' text between semicolons, so any quotes are kept.
        ''' </summary>
        Friend Function getEDMSText_SAPGUID(ByVal TagStr As String) As String
            Dim ret As String = ""

            If TagStr.Trim.Length > 0 AndAlso Me.pEDMSHeader IsNot Nothing AndAlso
                    Me.pEDMSHeader.Contains("SAP_GUID") AndAlso
                        Me.pEDMSValues IsNot Nothing AndAlso
                            Me.pEDMSValues.Contains(TagStr.Trim.ToUpper) Then
                Dim sapGUIDIndex As Integer = CInt(Me.pEDMSHeader.Item("SAP_GUID"))

                Dim EDMSVals() As String = Me.pEDMSValues.Item(TagStr.Trim.ToUpper).ToString.Split(";")

                ' A row with fewer fields than the column index yields "" rather than an
                ' exception.
                If Not EDMSVals.GetUpperBound(0) < sapGUIDIndex Then
                    ret = EDMSVals(sapGUIDIndex)
                End If
            End If

            Return ret
        End Function
        ''' <summary>
        ''' Works like getEDMSText_SAPGUID but for the NORM_TAG column. With header
        ''' "TAG;DESC_DE;NORM_TAG" and row A1_P1;"ANTRIEB";A1, tag "a1_p1" gives "A1".
        ''' </summary>
        Friend Function getEDMSText_NORMTAG(ByVal TagStr As String) As String
            Dim ret As String = ""

            If TagStr.Trim.Length > 0 AndAlso Me.pEDMSHeader IsNot Nothing AndAlso
                    Me.pEDMSHeader.Contains("NORM_TAG") AndAlso
                        Me.pEDMSValues IsNot Nothing AndAlso
                            Me.pEDMSValues.Contains(TagStr.Trim.ToUpper) Then
                Dim normIndex As Integer = CInt(Me.pEDMSHeader.Item("NORM_TAG"))

                Dim EDMSVals() As String = Me.pEDMSValues.Item(TagStr.Trim.ToUpper).ToString.Split(";")

                ' A row too short to reach the NORM_TAG index returns "".
                If Not EDMSVals.GetUpperBound(0) < normIndex Then
                    ret = EDMSVals(normIndex)
                End If
            End If

            Return ret
        End Function

    End Class

End Class
