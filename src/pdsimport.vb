' Converts a drawing database into one of several import layouts (PDS, the two Smartplant
' isometric types, ISO-APPARATE and SMARTSKETCH_3D) and saves it into a destination directory. The
' file name comes from an ini file for PDS and from title-block attribute values for the other
' types. Import makes one pass guarded by an ok flag: it checks the parameters, reads config data
' from an MDB or SQLite file, and reads the ini or CSV file beside the drawing. It then picks the
' target name, runs type-specific block and geometry work, saves, and exports the messages logged
' during the call. Pre- and post-scripts and a document lock are used only when the database
' belongs to the current document. getRevIndexFromFilename supplies the PDS revision number found
' in names of earlier output files.
Imports TORTERIO.TORTERIOTools

Partial Public Class PDSImport

    ''' <summary>
    ''' Converts the drawing in AcadDocDB according to ImportType and saves it into DestDirectory.
    ''' Returns the saved file name, or "" on any failure, with details left in TORTERIOMessaging.
    ''' RetFormat is "&lt;unknown&gt;" unless the title block has an F attribute.
    ''' </summary>
    Public Shared Function Import(ByVal DBConfigFileName As String, _
                            ByVal TemplateDwgFileName As String, ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                            ByVal DestDirectory As String, _
                            ByVal ImportType As String, ByVal eraseDimensions As Boolean, ByRef RetFormat As String) As String

        ' RetFilename stays empty unless every step, the save included, succeeds. It is the only
        ' success signal the caller gets, because failures are logged as messages and not thrown.
        Dim RetFilename As String = ""
        ' RetFormat is reset first so a caller never sees a value left over from an earlier call.
        ' Only the isometric, ISO-APPARATE and SMARTSKETCH_3D branches overwrite it, and only from
        ' a non-blank F attribute.
        RetFormat = "<unknown>"
        ' Both message IDs are captured before any work so that the two log files written after
        ' saving hold only messages added by this call. Export starts at the ID after each
        ' snapshot. The error snapshot covers all message types and the log snapshot covers Info.
        Dim lLastIDErr As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim lLastIDLog As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Info)
        ' ok gates the whole conversion. Every parameter check below runs and adds its own
        ' message, so one call can report several bad inputs at once. Later steps mostly skip
        ' themselves once ok is False.
        Dim ok As Boolean = True

        Dim XLSConfig_Filename As String = ""

        Dim ds_cfgData As System.Data.DataSet = Nothing

        Dim isAcSonEnabled As Boolean = False

        'check parameters
        If My.Computer.FileSystem.FileExists(DBConfigFileName) = False OrElse (DBConfigFileName.ToUpper.EndsWith(".MDB") = False AndAlso DBConfigFileName.ToUpper.EndsWith(".SQLITE") = False) Then
            ' The config file must exist and end in .MDB or .SQLITE, compared upper-cased. The
            ' extension later chooses the reader, so any other extension would leave no way to
            ' load the config data.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("ConfigFilename '" & DBConfigFileName & "' does not exist or is not a valid database-filename", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ok = False
        End If
        ' The template must be an existing .DWG file. It is checked for every import type,
        ' although only the PDS path passes it to importTemplateDwg.
        If My.Computer.FileSystem.FileExists(TemplateDwgFileName) = False OrElse TemplateDwgFileName.ToUpper.EndsWith(".DWG") = False Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("TemplateFilename '" & TemplateDwgFileName & "' does not exist or is not a DWG-file", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ok = False
        End If
        ' An empty or Nothing DestDirectory is refused, while a missing one is created here. The
        ' existence check after CreateDirectory catches a call that returned without an exception
        ' but left no directory behind.
        If Not DestDirectory Is Nothing AndAlso DestDirectory.Length > 0 Then
            If My.Computer.FileSystem.DirectoryExists(DestDirectory) = False Then
                Try
                    My.Computer.FileSystem.CreateDirectory(DestDirectory)
                    If My.Computer.FileSystem.DirectoryExists(DestDirectory) = False Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination-directory '" & DestDirectory & "' could not be created", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination-directory '" & DestDirectory & "' could not be created", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    ok = False
                End Try
            Else
                'ok -> nothing to do
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Destination-directory '" & DestDirectory & "' not defined", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ok = False
        End If

        ' Every later step works on AcadDocDB, and its Filename locates the ini, CSV and XLS
        ' files, so a Nothing database has to stop the call here.
        If AcadDocDB Is Nothing Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Current DwgFile is not accessable (at least an emtpy drawing has to be current)", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ok = False
        End If

        If ok Then
            ' CurrentFilename is the base for the files read beside the drawing. The ini or CSV
            ' name is this path upper-cased with .DWG replaced, and for PDS its folder is searched
            ' for the XLS mapping file.
            Dim CurrentFilename As String = AcadDocDB.Filename
            ' For PDS these two names differ only when output files for this drawing already exist
            ' in DestDirectory. For the other types NewFilenameSupposed stays empty and
            ' NewFilename is built later from title-block attributes.
            Dim NewFilenameSupposed As String = ""
            Dim NewFilename As String = ""

            'Drawing-Doc
            Dim acDoc As Bricscad.ApplicationServices.Document = Nothing
            Dim acDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

            Dim iniFile_PDS As IniFileContent_PDS = Nothing
            Dim iniFile_ISketch As IniFileContent_ISKETCH = Nothing
            Dim iniFile_IsoApparate As IniFileContent_ISOApparate = Nothing


            Dim verScale As Double = 1.0
            ' RevIndex stays -1 for every type except PDS. For PDS a value still below zero after
            ' the name lookup stops the call.
            Dim RevIndex As Integer = -1
            Try

                'Check if there is a drawing open in the current session for
                'the current drawing (so we can check if it's modified and safe to close it)
                If TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Database.Filename = AcadDocDB.Filename Then
                    ' acDoc is set only when the current document's database has the same file
                    ' name as AcadDocDB. A database opened without a document leaves acDoc
                    ' Nothing, and nothing below can then lock it or run scripts on it.
                    acDoc = TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current
                End If

                ' isAcSonEnabled is true only when AcadDocDB is the drawing open as the current
                ' document. It gates the pre- and post-scripts and the document lock.
                isAcSonEnabled = Not acDoc Is Nothing

                ' Because of OrElse True this condition holds in every case, so progress text goes
                ' to the command line whether or not the database belongs to the current document.
                ' Every progress message below uses the same pattern.
                If Not isAcSonEnabled OrElse True Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "converting: " & My.Computer.FileSystem.GetName(CurrentFilename), True, True, True)
                End If

                If ImportType = "PDS" AndAlso ok Then
                    Dim dirName As String = My.Computer.FileSystem.GetParentPath(CurrentFilename)
                    ' Only the drawing's own folder is searched, top level only, with the
                    ' XLSConfigSearchStr pattern. When the search finds nothing, this is an error
                    ' for PDS, which needs the mapping file.
                    Dim fnames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(dirName, FileIO.SearchOption.SearchTopLevelOnly, {XLSConfigSearchStr})
                    If Not fnames Is Nothing AndAlso fnames.Count > 0 Then
                        ' When several files match, the last name in the returned list is used.
                        ' Only its file name, without the folder, is passed on to the config
                        ' readers.
                        XLSConfig_Filename = My.Computer.FileSystem.GetName(fnames(fnames.Count - 1))
                        ok = Not XLSConfig_Filename Is Nothing AndAlso XLSConfig_Filename.Length > 0
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting XLSConfigFile in directory '" & dirName & "' (AcadMapping_??.xls)", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'read config-data from xls-2-sql table (incl. s-line-replacement-patterns by table)
                If ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading config-file", True, True, True)
                    End If
                    ' The extension picks the reader. Both readers receive ImportType and the XLS
                    ' name, which stays empty for every type except PDS, and a Nothing result is
                    ' their failure signal.
                    If DBConfigFileName.ToUpper.EndsWith(".MDB") Then
                        ds_cfgData = getCfgData_MDB(DBConfigFileName, XLSConfig_Filename, ImportType)
                    ElseIf DBConfigFileName.ToUpper.EndsWith(".SQLITE") Then
                        ds_cfgData = getCfgData_SQLITE(DBConfigFileName, XLSConfig_Filename, ImportType)
                    Else
                        ds_cfgData = Nothing
                    End If

                    If ds_cfgData Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Config-data could not be read (" & DBConfigFileName & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'Read inifile for subsequent operations
                If ImportType = "PDS" AndAlso ok Then

                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading ini-file", True, True, True)
                    End If

                    ' Example: "D:\Iso\Line1.dwg" becomes "D:\ISO\LINE1.INI". Replace acts on
                    ' every ".DWG" in the upper-cased path, not only on the extension, and a
                    ' Nothing result from the reader means the ini could not be used.
                    iniFile_PDS = IniFileContent_PDS.readFile(CurrentFilename.ToUpper.Replace(".DWG", ".INI"))
                    If iniFile_PDS Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("ini-file could not be read (" & CurrentFilename.ToUpper.Replace(".DWG", ".INI") & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'Read inifile for subsequent operations
                If ImportType = "Smartplant Isometrics (ISketch)".ToUpper AndAlso ok Then

                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading ini-file", True, True, True)
                    End If

                    ' This branch is reached only when ImportType equals the upper-cased literal,
                    ' so callers must pass for example "SMARTPLANT ISOMETRICS (ISKETCH)". The PDS,
                    ' ISO-APPARATE and SMARTSKETCH_3D literals are already upper-case.
                    iniFile_ISketch = IniFileContent_ISKETCH.readFile(CurrentFilename.ToUpper.Replace(".DWG", ".INI"))
                    If iniFile_ISketch Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("ini-file could not be read (" & CurrentFilename.ToUpper.Replace(".DWG", ".INI") & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'Read inifile for subsequent operations
                If ImportType = "Smartplant Isometrics PROJECTS (PDF only)".ToUpper AndAlso ok Then

                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading ini-file", True, True, True)
                    End If

                    ' The PROJECTS variant reads the same ISKETCH ini format into the same
                    ' variable. Both isometric types later call saveAsAttributes on an
                    ' IniFileContent_ISKETCH object.
                    iniFile_ISketch = IniFileContent_ISKETCH.readFile(CurrentFilename.ToUpper.Replace(".DWG", ".INI"))
                    If iniFile_ISketch Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("ini-file could not be read (" & CurrentFilename.ToUpper.Replace(".DWG", ".INI") & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If


                'Read inifile for subsequent operations
                If ImportType = "ISO-APPARATE" AndAlso ok Then

                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading ini-file", True, True, True)
                    End If

                    ' ISO-APPARATE has its own ini reader and object, used later for its
                    ' title-block attributes.
                    iniFile_IsoApparate = IniFileContent_ISOApparate.readFile(CurrentFilename.ToUpper.Replace(".DWG", ".INI"))
                    If iniFile_IsoApparate Is Nothing Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("ini-file could not be read (" & CurrentFilename.ToUpper.Replace(".DWG", ".INI") & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'Read icsv-file from SmartSketch3D
                If ImportType = "SMARTSKETCH_3D" Then

                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "reading csv-file", True, True, True)
                    End If

                    ' The CSV content is held on IniSettingsContent_SmartSketch3D itself. Its
                    ' members are read later for the border name, the old block reference and the
                    ' EDMS text.
                    If IniSettingsContent_SmartSketch3D.readFile(CurrentFilename.ToUpper.Replace(".DWG", ".CSV")) = False Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("CSV-file could not be read (" & CurrentFilename.ToUpper.Replace(".DWG", ".CSV") & ")", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'get Filename to which to copy/save & the corresponding revision-index
                If ok Then
                    ' Only PDS works out target names at this point. For an ImportType outside the
                    ' listed values no branch here, in the block work or in the save selection
                    ' does anything, so NewFilename stays empty and the call returns an empty
                    ' string.
                    Select Case ImportType
                        Case "PDS"
                            ' PDS revision lookup searches DestDirectory for files starting with
                            ' getSaveName_Part1. If any match, NewFilenameSupposed is the last
                            ' match by name and NewFilename is a fresh name for the next revision. If none
                            ' match, both names are the same. That equality later decides whether
                            ' a border and title block get inserted.
                            Dim templateName As String = iniFile_PDS.getSaveName_Part1 & "*.dwg"
                            ' Ordinal, case-insensitive sorting makes the last entry the greatest
                            ' name. Example: "P1_02.dwg" sorts after "P1_01_Pump.dwg". The pattern
                            ' prefix plus "*" also matches names that continue the prefix without
                            ' an underscore.
                            Dim fnames As List(Of String) = My.Computer.FileSystem.GetFiles(DestDirectory, FileIO.SearchOption.SearchTopLevelOnly, {templateName}).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase).ToList
                            If Not fnames Is Nothing AndAlso fnames.Count > 0 Then
                                ' When the newest name does not start with the prefix plus "_" or
                                ' has no numeric part after it, maxRev is -1. The revision then
                                ' becomes the ini revision whenever that is zero or more.
                                Dim maxRev As Integer = getRevIndexFromFilename(fnames(fnames.Count - 1), iniFile_PDS.getSaveName_Part1 & "_")
                                Dim rev2Check As Integer = iniFile_PDS.getLastRevIndex
                                ' The revision is the ini file's last revision if that is higher
                                ' than the one in the newest existing file name, otherwise one
                                ' above it. Example: existing maximum 3 and ini says 2 gives 4;
                                ' ini says 5 gives 5.
                                RevIndex = If(rev2Check > maxRev, rev2Check, maxRev + 1)
                                NewFilenameSupposed = fnames(fnames.Count - 1)
                                NewFilename = My.Computer.FileSystem.CombinePath(DestDirectory, iniFile_PDS.getSaveName(RevIndex))
                            Else
                                ' With no earlier output, the ini revision is used directly. A
                                ' negative value from the ini is caught by the check that follows.
                                RevIndex = iniFile_PDS.getLastRevIndex
                                NewFilenameSupposed = My.Computer.FileSystem.CombinePath(DestDirectory, iniFile_PDS.getSaveName(-1))
                                NewFilename = NewFilenameSupposed
                            End If

                        Case "Smartplant Isometrics (ISketch)".ToUpper, _
                                "Smartplant Isometrics PROJECTS (PDF only)".ToUpper, _
                                "ISO-APPARATE", _
                                "SMARTSKETCH_3D"
                            'nothing to do, only Titleblocks will be used ...

                        Case Else
                            'format illegal

                    End Select
                End If

                If ImportType = "PDS" AndAlso ok Then
                    If RevIndex < 0 Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Error getting version-number from ini-file (" & CurrentFilename.ToUpper.Replace(".DWG", ".INI") & ")", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    End If
                End If

                'execute pre-scripts for loaded drawing
                If ok AndAlso isAcSonEnabled Then
                    ' Pre-scripts run before the document lock is taken, with True selecting the
                    ' pre set from the config script table. A False result stops every later step,
                    ' and the drawing is then not saved.
                    ok = doScripts(acDoc, ds_cfgData.Tables(SqlTblName_Scripts), True, ImportType)
                End If

                If ok AndAlso isAcSonEnabled Then
                    'Lock the new document
                    acDocLock = acDoc.LockDocument
                    ' The lock is held through all database edits and released just before the
                    ' post-scripts. The outer Finally also releases it if an exception ends the
                    ' work early.
                    ok = Not acDocLock Is Nothing
                End If

                'remove BDef's, when not needed (from AEnderung or PAS-Parameter-Blocks)
                If ImportType = "PDS" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "converting blockdef's", True, True, True)
                    End If

                    ' Block definitions are converted before the template is imported and before
                    ' geometry conversion, so both of those steps work on the converted
                    ' definitions.
                    ok = convertBlockDefs(AcadDocDB)

                End If

                'Import template-block/drawing
                If ImportType = "PDS" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "importing template-file", True, True, True)
                    End If

                    ' For PDS the template drawing is brought in after the block definitions are
                    ' converted and before scale and geometry conversion.
                    ok = importTemplateDwg(AcadDocDB, TemplateDwgFileName)

                End If

                'set scale for new drawing
                If ImportType = "PDS" AndAlso ok Then
                    ' Dimscale takes the ini scale before convertGeom runs, and convertGeom
                    ' receives the same scale value with the import table from the config data.
                    AcadDocDB.Dimscale = iniFile_PDS.getScale
                End If

                'convert geometry
                If ImportType = "PDS" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "converting geometry", True, True, True)
                    End If

                    ' eraseDimensions and isAcSonEnabled are passed through unchanged, so the
                    ' caller decides whether dimensions are erased during conversion.
                    ok = convertGeom(AcadDocDB, ds_cfgData.Tables(SqlTblName_Import), iniFile_PDS.getScale, isAcSonEnabled, eraseDimensions)
                    If Not ok Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error converting geometry ('" & CurrentFilename & "')", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                        ' A failed conversion is logged as an Error and ok is set back to True.
                        ' Border, title block, scaling, move and save still run, and the problem
                        ' shows up only in the error log.
                        ok = True
                    End If

                End If

                'set measurement units of drawing
                If ImportType = "PDS" AndAlso ok Then
                    ' PDS output gets undefined insert units and decimal linear units.
                    ' SMARTSKETCH_3D gets millimetres and decimal units, and every other type
                    ' keeps the source drawing's units.
                    AcadDocDB.Insunits = Teigha.DatabaseServices.UnitsValue.Undefined
                    AcadDocDB.Lunits = Teigha.DatabaseServices.LinearUnitFormat.Decimal
                ElseIf ImportType = "SMARTSKETCH_3D" Then
                    AcadDocDB.Insunits = Teigha.DatabaseServices.UnitsValue.Millimeters
                    AcadDocDB.Lunits = Teigha.DatabaseServices.LinearUnitFormat.Decimal
                End If

                'get name of title-block and border (for S3D)
                If ImportType = "SMARTSKETCH_3D" AndAlso ok Then
                    ' Its result decides whether the SMARTSKETCH_3D block work runs. That work
                    ' later reads BorderAndTitleblock_Filename and
                    ' BorderAndTitleBlock_OldBlockRefID from IniSettingsContent_SmartSketch3D,
                    ' with 0.01 passed here as a tolerance.
                    ok = IniSettingsContent_SmartSketch3D.getBorderAndTitleName(AcadDocDB, True, 0.01)
                    If Not ok Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error getting name of block for title-block and border", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                End If

                'create block-reference for title-block
                If ok Then
                    ' One transaction covers all block work for every type. It is committed at the
                    ' end even if ok became False inside. An exception is logged, disposes the
                    ' transaction and sets ok to False.
                    Dim acTrans As Teigha.DatabaseServices.Transaction = Nothing
                    Try
                        ' All branches below use this transaction for reading and writing block
                        ' references, except the side transactions opened on other databases for
                        ' the border file and the EDMS revision scan.
                        acTrans = AcadDocDB.TransactionManager.StartTransaction()

                        Select Case ImportType
                            Case "PDS"
                                'insert border
                                Dim borderBlkRef As Teigha.DatabaseServices.BlockReference = Nothing
                                ' The border goes in first because the title block is placed from
                                ' the border's extents. Setting ok from the result means a missing
                                ' border also blocks the title block.
                                If ok AndAlso NewFilenameSupposed = NewFilename Then
                                    If Not isAcSonEnabled OrElse True Then
                                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "importing border", True, True, True)
                                    End If
                                    borderBlkRef = insertBorderBlock(AcadDocDB, acTrans, iniFile_PDS)
                                    If Not borderBlkRef Is Nothing Then
                                        TORTERIOAcadConn.TORTERIOAcTools.BlockRefUpdateAttPositions(Nothing, borderBlkRef)
                                        ok = True
                                    Else
                                        ok = False
                                    End If
                                End If

                                'insert new title-block
                                Dim titleBlkRef As Teigha.DatabaseServices.BlockReference = Nothing
                                If ok AndAlso NewFilenameSupposed = NewFilename Then
                                    If Not isAcSonEnabled OrElse True Then
                                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "inserting title-block", True, True, True)
                                    End If

                                    ' The title block's insertion point is the border's
                                    ' lower-right corner, with X from the maximum and Y from the
                                    ' minimum of the extents. Example: extents (0,0,0)-(841,594,0)
                                    ' give (841,0,0), and RevIndex is handed over for the revision
                                    ' shown in the block.
                                    Dim ext As Teigha.DatabaseServices.Extents3d = TORTERIOAcadConn.TORTERIOAcTools.getAcadOrigExtents3D(borderBlkRef)
                                    titleBlkRef = insertTitleBlock(AcadDocDB, iniFile_PDS, New Teigha.Geometry.Point3d(ext.MaxPoint.X, ext.MinPoint.Y, 0), RevIndex)
                                    ok = Not titleBlkRef Is Nothing

                                End If

                            Case "Smartplant Isometrics (ISketch)".ToUpper, _
                                "Smartplant Isometrics PROJECTS (PDF only)".ToUpper, _
                                "ISO-APPARATE"

                                ' NewFilename is cleared so that the name can come only from
                                ' title-block attributes. If it is still empty at the end of this
                                ' branch, the check there turns ok False.
                                NewFilename = ""

                                'insert new title-block
                                Dim titleBlkRefId As Teigha.DatabaseServices.ObjectId
                                If ok Then
                                    If Not isAcSonEnabled OrElse True Then
                                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "inserting title-block", True, True, True)
                                    End If

                                    ' An invalid ObjectId means no title block was found in the
                                    ' drawing, and the branch fails with a message.
                                    titleBlkRefId = getTitleBlock(AcadDocDB)
                                    If titleBlkRefId.IsValid Then
                                        ' attList is a Visual Basic Collection keyed by attribute
                                        ' tag, whose string keys compare without regard to case.
                                        ' The TextToAtt_MaxDistX and TextToAtt_MaxDistY limits are
                                        ' passed through unchanged.
                                        Dim attList As Collection = getBlockAttributesFromText(AcadDocDB, titleBlkRefId, TextToAtt_MaxDistX, TextToAtt_MaxDistY, isAcSonEnabled, False)

                                        If Not attList Is Nothing AndAlso attList.Count > 0 Then
                                            NewFilename = ""

                                            'copy all attributes to new titlblock
                                            '##########

                                            'mrp-nr
                                            Dim mrp_nr As String = ""
                                            ' A missing attribute is only logged and leaves its
                                            ' string empty. The file name is built only when
                                            ' MRP-NR, ZNR and the revision are all non-empty.
                                            If attList.Contains("MRP-NR") Then
                                                mrp_nr = attList("MRP-NR").ToString
                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'MRP-NR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If

                                            'zugewiesener ZNR
                                            Dim zugeZNR As String = ""
                                            If attList.Contains("ZNR") Then
                                                zugeZNR = attList("ZNR").ToString
                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'ZNR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If


                                            'Revision
                                            Dim rev As String = ""

                                            'special for EDMS-Änderungsblätter (with up-to-date info (new version))
                                            '##########
                                            Dim validRev As Boolean = True
                                            ' A numeric AE value is used as the revision directly,
                                            ' and no EDMS blocks are consulted. Example: AE "02"
                                            ' gives rev "02".
                                            If attList.Contains("AE") Then
                                                rev = attList("AE").ToString
                                            End If


                                            ' IsNumeric is False for an empty string, so a missing
                                            ' AE also enters this path. Text such as "A" enters it
                                            ' too.
                                            If Not IsNumeric(rev) Then
                                                'Not directly (int) identitfiable with EDMS-Change-PDF -> find EDMS-Block with highest version

                                                If attList.Contains("Y_KATEGORIE") Then

                                                    ' The scan starts from "00", so the revision stays
                                                    ' "00" when EDMS blocks exist but none carries a
                                                    ' numeric G_AE.
                                                    rev = "00"

                                                    'exchange EDMS-Text-Block
                                                    Dim db_orig As Teigha.DatabaseServices.Database = Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase
                                                    Dim ed_orig As Bricscad.EditorInput.Editor = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor

                                                    ' The block references are read through the main
                                                    ' transaction. Erased or invalid ids are skipped.
                                                    Dim blkRefs As Teigha.DatabaseServices.ObjectIdCollection = getBlockRefs(acTrans, AcadDocDB, "*edms*aenderung*")
                                                    If Not blkRefs Is Nothing AndAlso blkRefs.Count > 0 Then

                                                        For Each bref As Teigha.DatabaseServices.ObjectId In blkRefs
                                                            If bref.IsValid AndAlso bref.IsErased = False Then
                                                                Dim blkRef As Teigha.DatabaseServices.BlockReference = acTrans.GetObject(bref, Teigha.DatabaseServices.OpenMode.ForRead)
                                                                Dim atts As Teigha.DatabaseServices.AttributeCollection = blkRef.AttributeCollection
                                                                Dim code As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, atts, "G_AE").Trim

                                                                If IsNumeric(code) Then
                                                                    ' The values are compared numerically with Val, but
                                                                    ' the attribute's own text is kept. Example: start
                                                                    ' "00", codes "01", "03" and "x" give "01" then
                                                                    ' "03", and "x" is skipped. A code equal to the
                                                                    ' current value does not replace it.
                                                                    If Val(code) > Val(rev) Then
                                                                        rev = code
                                                                    End If
                                                                End If
                                                            End If
                                                        Next

                                                        ' validRev is True here and also stays True when no
                                                        ' EDMS block exists, so in both cases no message is
                                                        ' written for AE.
                                                        validRev = True
                                                    Else
                                                        'no revision blocks exist -> use version from list
                                                    End If

                                                Else
                                                    ' Without Y_KATEGORIE, rev keeps the AE text as
                                                    ' read, possibly empty. Only the warning depends on
                                                    ' validRev: a non-empty non-numeric rev such as "A"
                                                    ' still goes into the file name.
                                                    validRev = False
                                                End If
                                            End If

                                            If Not validRev Then
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'AE' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If


                                            'bezeichnung
                                            Dim bezeichnung As String = ""
                                            If attList.Contains("BEZEICHNUNG") Then
                                                bezeichnung = attList("BEZEICHNUNG").ToString
                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'BEZEICHNUNG' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If

                                            'blatt-nr
                                            Dim blattNr As String = ""
                                            If attList.Contains("BLATTNR") Then
                                                blattNr = attList("BLATTNR").ToString
                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'BLATTNR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If

                                            'blatt-ges
                                            Dim blattGes As String = ""
                                            ' When both tags are present, VONBLATTNR wins because
                                            ' it is read second.
                                            If attList.Contains("BLATTGES") OrElse attList.Contains("VONBLATTNR") Then
                                                If attList.Contains("BLATTGES") Then
                                                    blattGes = attList("BLATTGES").ToString
                                                End If
                                                If attList.Contains("VONBLATTNR") Then
                                                    blattGes = attList("VONBLATTNR").ToString
                                                End If
                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'BLATTGES/VONBLATTNR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            End If


                                            If zugeZNR.Length > 0 AndAlso mrp_nr.Length > 0 AndAlso rev.Length > 0 Then
                                                ' Sheet numbers are padded to two digits through
                                                ' Val, and a blank value gives "00". Example: MRP-NR
                                                ' "M1", ZNR "Z7", rev "03", sheet "2" of "5",
                                                ' BEZEICHNUNG "Pump" give "M1_Z7_03_BL02v05_Pump".
                                                NewFilename = mrp_nr & "_" & zugeZNR & "_" & rev & "_BL" & Format(Val(blattNr), "00") & "v" & Format(Val(blattGes), "00")
                                                If bezeichnung.Length > 0 Then
                                                    NewFilename &= "_" & bezeichnung
                                                End If
                                                ' Only double quotes are removed and slashes
                                                ' replaced with underscores before the name is
                                                ' combined with DestDirectory and given the .dwg
                                                ' extension.
                                                NewFilename = NewFilename.Replace("""", "")
                                                NewFilename = NewFilename.Replace("/", "_")

                                                NewFilename = My.Computer.FileSystem.CombinePath(DestDirectory, NewFilename & ".dwg")

                                            End If

                                            ' Example: F "3" gives "A3Q", while a blank or missing
                                            ' F leaves "<unknown>". RetFormat is set here whether
                                            ' or not the save later succeeds.
                                            If attList.Contains("F") Then
                                                Dim formatCode As String = attList("F").ToString.Trim
                                                If formatCode.Length > 0 Then
                                                    RetFormat = "A" & formatCode & "Q"
                                                End If
                                            End If

                                            ' saveAsAttributes runs only while ok is still True,
                                            ' and its result can turn ok False even after a name
                                            ' was built. Both isometric types use the ISKETCH ini
                                            ' object, and ISO-APPARATE uses its own.
                                            If ImportType = "Smartplant Isometrics (ISketch)".ToUpper Then
                                                If ok Then
                                                    ok = iniFile_ISketch.saveAsAttributes(AcadDocDB, titleBlkRefId)
                                                End If
                                            ElseIf ImportType = "Smartplant Isometrics PROJECTS (PDF only)".ToUpper Then
                                                If ok Then
                                                    ok = iniFile_ISketch.saveAsAttributes(AcadDocDB, titleBlkRefId)
                                                End If
                                            ElseIf ImportType = "ISO-APPARATE" Then
                                                If ok Then
                                                    ok = iniFile_IsoApparate.saveAsAttributes(AcadDocDB, titleBlkRefId)
                                                End If
                                            End If

                                        Else
                                            ' An empty or Nothing attribute list means no name can
                                            ' be built, so the branch fails here instead of at the
                                            ' empty-name check.
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock does not exist or has not got all necessary attributes", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            ok = False
                                        End If
                                    Else
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock does not exist", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                        ok = False
                                    End If
                                End If

                                ' An empty name at this point means a required attribute was
                                ' missing or the title block was not usable, so nothing can be
                                ' saved.
                                If NewFilename = "" Then
                                    'error
                                    ok = False
                                End If
                            Case "SMARTSKETCH_3D"
                                Dim borderAndTitleBlockName As String = IniSettingsContent_SmartSketch3D.BorderAndTitleblock_Filename
                                ' Border files are looked up in a folder two levels above the
                                ' application folder. Exactly one file must match the name from
                                ' the CSV settings, and zero or several matches count as not
                                ' found.
                                Dim dirName As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "..\..\SYMBOLS\ELVONIA\TITLE_and_BORDERS")
                                Dim fnames As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(dirName, FileIO.SearchOption.SearchTopLevelOnly, {borderAndTitleBlockName & ".dwg"})
                                If Not fnames Is Nothing AndAlso fnames.Count = 1 Then

                                    Dim borderAndTitleBlockFile As String = fnames(0)
                                    'import Titleblock into current drawing
                                    Dim borderAndTitleBlockDB As Teigha.DatabaseServices.Database = Nothing
                                    Dim borderAndTitleBlockTR As Teigha.DatabaseServices.Transaction = Nothing
                                    Try
                                        ' The border file is loaded into a side database that has
                                        ' no default drawing and no document. CloseInput(True)
                                        ' reads it completely so the file is released while its
                                        ' objects are cloned.
                                        borderAndTitleBlockDB = New Teigha.DatabaseServices.Database(False, True)
                                        borderAndTitleBlockDB.ReadDwgFile(borderAndTitleBlockFile, IO.FileShare.Read, False, Nothing)
                                        borderAndTitleBlockDB.CloseInput(True)
                                        borderAndTitleBlockTR = borderAndTitleBlockDB.TransactionManager.StartTransaction()

                                        'Get block-table
                                        Dim borderAndTitleBlockTbRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(borderAndTitleBlockTR, borderAndTitleBlockDB, Teigha.DatabaseServices.OpenMode.ForRead)
                                        Dim borderAndTitleBlockObjIDs As New Teigha.DatabaseServices.ObjectIdCollection
                                        ' All model-space ids are collected, so every entity of
                                        ' the border file is cloned into AcadDocDB's model space.
                                        For Each borderAndTitleBlockObjID As Teigha.DatabaseServices.ObjectId In borderAndTitleBlockTbRec
                                            borderAndTitleBlockObjIDs.Add(borderAndTitleBlockObjID)
                                        Next

                                        'clone in reverse direction
                                        Dim current_db_destination As Teigha.DatabaseServices.Database = AcadDocDB
                                        Dim current_blockTblRecID_destination As Teigha.DatabaseServices.ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(current_db_destination)
                                        Dim current_idMapping As New Teigha.DatabaseServices.IdMapping()

                                        ' DuplicateRecordCloning.Ignore keeps any same-named
                                        ' symbol table record already in the target drawing
                                        ' instead of the one from the border file. The target is
                                        ' the model space of AcadDocDB.
                                        borderAndTitleBlockDB.WblockCloneObjects(borderAndTitleBlockObjIDs, current_blockTblRecID_destination, current_idMapping, Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, False)

                                        ' The main transaction is committed and replaced after the
                                        ' cloning. From here on acTrans is the new transaction,
                                        ' and the final Commit and the outer Finally act on it.
                                        acTrans.Commit()
                                        acTrans.Dispose()

                                        acTrans = AcadDocDB.TransactionManager.StartTransaction

                                    Catch ex As Exception
                                        ' The Finally below releases the side transaction and
                                        ' database whether or not cloning succeeded.
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error importings Border-/Titleblock from '" & borderAndTitleBlockFile & "'.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    Finally
                                        If Not borderAndTitleBlockTR Is Nothing Then
                                            borderAndTitleBlockTR.Dispose()
                                            borderAndTitleBlockTR = Nothing
                                        End If
                                        If Not borderAndTitleBlockDB Is Nothing Then
                                            borderAndTitleBlockDB.Dispose()
                                            borderAndTitleBlockDB = Nothing
                                        End If
                                    End Try

                                    'get references
                                    Dim borderAndTitleBlockID As Teigha.DatabaseServices.ObjectId = IniSettingsContent_SmartSketch3D.BorderAndTitleBlock_OldBlockRefID
                                    If borderAndTitleBlockID.IsValid Then
                                        Dim borderAndTitleBlockBR As Teigha.DatabaseServices.BlockReference = acTrans.GetObject(borderAndTitleBlockID, Teigha.DatabaseServices.OpenMode.ForWrite)
                                        Dim borderAndTitleBlockBRExploded As New Teigha.DatabaseServices.DBObjectCollection
                                        ' Explode creates new entities outside the database from
                                        ' the old reference without changing it. Only some of the
                                        ' resulting texts are kept.
                                        borderAndTitleBlockBR.Explode(borderAndTitleBlockBRExploded)

                                        'add labels from old block to new block
                                        If Not borderAndTitleBlockBRExploded Is Nothing AndAlso borderAndTitleBlockBRExploded.Count > 0 Then
                                            Dim current_blockTblRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)

                                            For Each acEnt As Teigha.DatabaseServices.Entity In borderAndTitleBlockBRExploded
                                                ' Only DBText on layer LABELS, compared upper-cased,
                                                ' is carried over into model space from the exploded
                                                ' block.
                                                If TypeOf acEnt Is Teigha.DatabaseServices.DBText AndAlso acEnt.Layer.ToUpper = "LABELS" Then
                                                    Dim acText As Teigha.DatabaseServices.DBText = acEnt
                                                    Dim acTextPos As Teigha.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint2(acText)
                                                    ' Texts whose position lies within 0.01 of the
                                                    ' origin are dropped. Example: a label at
                                                    ' (0.005,0,0) is 0.005 away and skipped, while one
                                                    ' at (120,35,0) is appended.
                                                    If acTextPos.DistanceTo(Teigha.Geometry.Point3d.Origin) > 0.01 Then
                                                        'insert at current drawing
                                                        current_blockTblRec.AppendEntity(acEnt)
                                                        acTrans.AddNewlyCreatedDBObject(acEnt, True)
                                                    End If
                                                End If
                                            Next

                                        End If

                                        ' The old reference is erased only after its labels have
                                        ' been copied, through the write-open reference obtained
                                        ' above.
                                        borderAndTitleBlockBR.Erase()

                                    Else
                                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Border-/Titleblock exists in the drawing (at least nothing found at 0,0,0).", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                        ok = False
                                    End If

                                    If ok Then
                                        ' After the old block is gone and the border file's
                                        ' content has been cloned in, the title block is looked up
                                        ' again and its attributes are read.
                                        Dim titleBlkRefId As Teigha.DatabaseServices.ObjectId = getTitleBlock(AcadDocDB)
                                        If titleBlkRefId.IsValid Then
                                            Dim attList As Collection = getBlockAttributesFromText(AcadDocDB, titleBlkRefId, TextToAtt_MaxDistX, TextToAtt_MaxDistY, isAcSonEnabled, False)

                                            If Not attList Is Nothing AndAlso attList.Count > 0 Then
                                                NewFilename = ""

                                                'copy all attributes to new titlblock
                                                '##########

                                                'mrp-nr
                                                Dim mrp_nr As String = ""
                                                If attList.Contains("MRP-NR") Then
                                                    mrp_nr = attList("MRP-NR").ToString
                                                Else
                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'MRP-NR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                End If

                                                'zugewiesener ZNR
                                                Dim zugeZNR As String = ""
                                                If attList.Contains("ZNR") Then
                                                    zugeZNR = attList("ZNR").ToString
                                                Else
                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'ZNR' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                End If

                                                'Revision
                                                Dim rev As String = ""

                                                'special for EDMS-Änderungsblätter (with up-to-date info (new version))
                                                '##########
                                                Dim validRev As Boolean = True
                                                If attList.Contains("AE") Then
                                                    rev = attList("AE").ToString
                                                End If


                                                If Not IsNumeric(rev) Then
                                                    'Not directly (int) identitfiable with EDMS-Change-PDF -> find EDMS-Block with highest version

                                                    If attList.Contains("Y_KATEGORIE") Then

                                                        rev = "00"

                                                        'exchange EDMS-Text-Block
                                                        Dim db_orig As Teigha.DatabaseServices.Database = Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase
                                                        Dim ed_orig As Bricscad.EditorInput.Editor = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor

                                                        ' The working database is switched to the title
                                                        ' block's database only for building the selection
                                                        ' set and is restored right after. The editor always
                                                        ' comes from the MDI active document.
                                                        Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = titleBlkRefId.Database
                                                        Dim blkRefs As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(ed_orig, "*edms*aenderung*", "*", True, False, "")
                                                        Teigha.DatabaseServices.HostApplicationServices.WorkingDatabase = db_orig

                                                        If Not blkRefs Is Nothing AndAlso blkRefs.Count > 0 Then
                                                            Dim acTrans2 As Teigha.DatabaseServices.Transaction = Nothing
                                                            Try
                                                                ' A separate transaction on the title block's
                                                                ' database is used only for reading. It is disposed
                                                                ' without commit, and an exception only logs a
                                                                ' message and leaves validRev unchanged.
                                                                acTrans2 = titleBlkRefId.Database.TransactionManager.StartTransaction()

                                                                For Each bref As Teigha.DatabaseServices.ObjectId In blkRefs.GetObjectIds
                                                                    If bref.IsValid AndAlso bref.IsErased = False Then
                                                                        Dim blkRef As Teigha.DatabaseServices.BlockReference = acTrans2.GetObject(bref, Teigha.DatabaseServices.OpenMode.ForRead)
                                                                        Dim atts As Teigha.DatabaseServices.AttributeCollection = blkRef.AttributeCollection
                                                                        Dim code As String = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans2, atts, "G_AE").Trim

                                                                        If IsNumeric(code) Then
                                                                            If Val(code) > Val(rev) Then
                                                                                rev = code
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Next
                                                                validRev = True
                                                            Catch ex As Exception
                                                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error accessing attributes in revision-blocks", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                            Finally
                                                                If Not acTrans2 Is Nothing Then
                                                                    acTrans2.Dispose()
                                                                    acTrans2 = Nothing
                                                                End If
                                                            End Try

                                                        End If
                                                    Else
                                                        validRev = False
                                                    End If
                                                End If

                                                If Not validRev Then
                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'AE' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                End If

                                                'bezeichnung
                                                Dim bezeichnung As String = ""
                                                If attList.Contains("BEZEICHNUNG") Then
                                                    bezeichnung = attList("BEZEICHNUNG").ToString
                                                Else
                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Titleblock-attribute 'BEZEICHNUNG' not filled", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                End If

                                                If zugeZNR.Length > 0 AndAlso mrp_nr.Length > 0 AndAlso rev.Length > 0 Then
                                                    ' The SMARTSKETCH_3D name has no sheet part.
                                                    ' Example: "M1", "Z7", "03" and "Pump" give
                                                    ' "M1_Z7_03_Pump.dwg" in DestDirectory.
                                                    NewFilename = mrp_nr & "_" & zugeZNR & "_" & rev
                                                    If bezeichnung.Length > 0 Then
                                                        NewFilename &= "_" & bezeichnung
                                                    End If
                                                    NewFilename = NewFilename.Replace("""", "")
                                                    NewFilename = NewFilename.Replace("/", "_")

                                                    NewFilename = My.Computer.FileSystem.CombinePath(DestDirectory, NewFilename & ".dwg")

                                                Else
                                                    ' Unlike the isometric branch, a missing name part
                                                    ' here logs a message and sets ok False directly.
                                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating the filename to save to as the attributes to build the filename are empty (BEZEICHNUNG,ZNR,MRP-NR,AE)", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                    ok = False
                                                End If

                                                If attList.Contains("F") Then
                                                    Dim formatCode As String = attList("F").ToString.Trim
                                                    If formatCode.Length > 0 Then
                                                        RetFormat = "A" & formatCode & "Q"
                                                    End If
                                                End If

                                            Else
                                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Name to save drawing to can not be evaluated (missing attributes in title block).", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                                ok = False
                                            End If
                                        Else
                                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Titleblock (new) could not be found.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                            ok = False
                                        End If
                                    End If
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Titleblock '" & borderAndTitleBlockName & "' could not be found at '" & dirName & "'.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                    ok = False
                                End If
                        End Select

                        ' For SMARTSKETCH_3D this commits the transaction started after cloning.
                        ' For every other type it commits the one started at the top of this
                        ' block.
                        acTrans.Commit()
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during Block-Insertion", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    Finally
                        If Not acTrans Is Nothing Then
                            acTrans.Dispose()
                            acTrans = Nothing
                        End If
                    End Try
                End If

                'change layer (by textfield &  textcolor by horizontal positioning)
                If (ImportType = "Smartplant Isometrics (ISketch)".ToUpper OrElse ImportType = "Smartplant Isometrics PROJECTS (PDF only)".ToUpper OrElse ImportType = "ISO-APPARATE") AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "converting geometry-layer", True, True, True)
                    End If

                    ' changeEntLayer runs only for the isometric and ISO-APPARATE types, after the
                    ' title-block work has passed.
                    ok = changeEntLayer(AcadDocDB)
                End If


                'ReScale drawing
                If ImportType = "PDS" Then
                    ' The drawing is scaled only when the ini scale is not 1.0. Example: a scale
                    ' of 1.0 skips this step, while 0.5 calls scaleDrawing.
                    If ok AndAlso iniFile_PDS.getScale <> 1.0 Then
                        If Not isAcSonEnabled OrElse True Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "rescale drawing", True, True, True)
                        End If

                        'scale new drawing
                        ok = scaleDrawing(AcadDocDB, iniFile_PDS.getScale)

                    End If
                End If

                'move drawing
                If ImportType = "PDS" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "move drawing", True, True, True)
                    End If

                    ' The move comes after scaling, and getMoveVec receives the same ini scale
                    ' value.
                    ok = moveDrawing(AcadDocDB, iniFile_PDS.getMoveVec(iniFile_PDS.getScale))

                End If

                'Exchange EDMS-Text if any in the drawing
                If ImportType = "PDS" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "exchange EDMS-Text", True, True, True)
                    End If

                    ' The EDMS text exchange is the last PDS edit made while the document is still
                    ' locked.
                    ok = exchangeEDMSText_PDS(AcadDocDB, iniFile_PDS)


                End If

                'remove viewport from decompose template view
                If ImportType = "SMARTSKETCH_3D" AndAlso ok Then
                    Dim acTrans As Teigha.DatabaseServices.Transaction = Nothing
                    Try
                        ' Every model-space block reference is exploded into model space except
                        ' names matching "SK-EDMS*". Their content replaces the reference.
                        acTrans = AcadDocDB.TransactionManager.StartTransaction()

                        Dim acBlkTblRec As Teigha.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)
                        Dim explodedEnts As Teigha.DatabaseServices.DBObjectCollection = New Teigha.DatabaseServices.DBObjectCollection

                        For Each acObjID2 As Teigha.DatabaseServices.ObjectId In acBlkTblRec
                            If acObjID2.IsValid = True AndAlso acObjID2.IsErased = False AndAlso acObjID2.ObjectClass.DxfName = "INSERT" Then
                                Dim blkRef As Teigha.DatabaseServices.BlockReference = acTrans.GetObject(acObjID2, Teigha.DatabaseServices.OpenMode.ForRead)
                                ' The name is upper-cased before the Like test, so "sk-edms_01"
                                ' also counts as SK-EDMS and is kept as a block.
                                If blkRef.Name.ToUpper Like "SK-EDMS*" Then
                                    'Ignore
                                Else
                                    ' Explode adds to one shared collection, and its entities are
                                    ' appended only after the loop. Block references that come out
                                    ' of an explode are therefore not exploded again in this pass.
                                    blkRef.Explode(explodedEnts)
                                    ' The reference is opened again for write because it was read
                                    ' ForRead for the name test and the explode.
                                    blkRef = acTrans.GetObject(acObjID2, Teigha.DatabaseServices.OpenMode.ForWrite)
                                    Dim blockRec As Teigha.DatabaseServices.BlockTableRecord = acTrans.GetObject(blkRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForWrite)
                                    blkRef.Erase()
                                    ' The definition goes with its last reference; the others
                                    ' are still exploded from it.
                                    If blockRec.GetBlockReferenceIds(True, False).Count = 0 Then blockRec.Erase()
                                End If
                            End If
                        Next

                        'make reverse transfer
                        If Not explodedEnts Is Nothing AndAlso explodedEnts.Count > 0 Then
                            ' Each exploded entity is appended to model space and registered with
                            ' the transaction so the Commit below stores it.
                            For Each acEnt As Teigha.DatabaseServices.Entity In explodedEnts
                                'insert at current drawing
                                acBlkTblRec.AppendEntity(acEnt)
                                acTrans.AddNewlyCreatedDBObject(acEnt, True)
                            Next

                        End If

                        acTrans.Commit()
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error exploding view-block from SmartSketch 3D export.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        ok = False
                    Finally
                        If Not acTrans Is Nothing Then
                            acTrans.Dispose()
                            acTrans = Nothing
                        End If
                    End Try
                End If

                'insert S3D-EDMS-Text in drawing if missing
                If ImportType = "SMARTSKETCH_3D" AndAlso ok Then
                    If Not isAcSonEnabled OrElse True Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "insert EDMS-Text for EED", True, True, True)
                    End If

                    ' The EDMS text for SMARTSKETCH_3D is built from the CSV content read at the
                    ' start.
                    ok = exchangeEDMSText_S3D(AcadDocDB, IniSettingsContent_SmartSketch3D.CSVContent)
                End If


                'Unlock the new document
                If Not acDocLock Is Nothing Then
                    ' The lock is released before the post-scripts run. Setting it to Nothing
                    ' keeps the Finally from disposing it a second time.
                    acDocLock.Dispose()
                    acDocLock = Nothing
                End If

                'execute post-scripts for loaded drawing
                If ok AndAlso isAcSonEnabled Then
                    ' Post-scripts use the same script table with False selecting the post set. A
                    ' False result stops the save.
                    ok = doScripts(acDoc, ds_cfgData.Tables(SqlTblName_Scripts), False, ImportType)
                End If

            Catch ex As Exception
                ' Any exception in the conversion leaves ok False, so nothing is saved and the
                ' call returns an empty string.
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error converting drawing '" & CurrentFilename & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.Import", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ok = False
            Finally
                If Not acDocLock Is Nothing Then
                    acDocLock.Dispose()
                    acDocLock = Nothing
                End If

            End Try


            If ok Then
                If Not isAcSonEnabled OrElse True Then
                    TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage(vbCrLf & "save drawing", True, True, True)
                End If

                'save new drawing

                Select Case ImportType
                    Case "PDS"
                        ' PDS saves through doSave with both names, the ini content and RevIndex.
                        ' Every other type writes through doSave_WBlock to the name built from
                        ' attributes.
                        ok = doSave(AcadDocDB, NewFilenameSupposed, NewFilename, iniFile_PDS, RevIndex)
                    Case "Smartplant Isometrics (ISketch)".ToUpper
                        ok = doSave_WBlock(AcadDocDB, NewFilename)
                    Case "Smartplant Isometrics PROJECTS (PDF only)".ToUpper
                        ok = doSave_WBlock(AcadDocDB, NewFilename)
                    ' Both the underscore and the hyphen spelling are accepted here, although the
                    ' earlier steps only react to "ISO-APPARATE".
                    Case "ISO_APPARATE", "ISO-APPARATE"
                        ok = doSave_WBlock(AcadDocDB, NewFilename)
                    Case "SMARTSKETCH_3D"
                        ok = doSave_WBlock(AcadDocDB, NewFilename)
                End Select

                ' The log names are NewFilename with its .dwg, .Dwg or .DWG text removed. Example:
                ' "D:\out\M1_Z7_03.dwg" gives "D:\out\M1_Z7_03_ImportAll.log" and
                ' "_ImportErr.log". Both logs are written even if the save just failed.
                TORTERIOTools.TORTERIOMessaging.exportMessages(NewFilename.Replace(".dwg", "").Replace(".Dwg", "").Replace(".DWG", "") & "_ImportAll.log", TORTERIOMessaging.MsgTypes.Info, False, False, True, lLastIDLog + 1)
                TORTERIOTools.TORTERIOMessaging.exportMessages(NewFilename.Replace(".dwg", "").Replace(".Dwg", "").Replace(".DWG", "") & "_ImportErr.log", TORTERIOMessaging.MsgTypes.All, False, False, True, lLastIDErr + 1)
            End If

            If ok Then
                ' The name is returned only when the save also succeeded, so a failed save yields
                ' an empty string.
                RetFilename = NewFilename
            End If

        End If

        ' An empty result can come from a parameter check, any conversion step or the save, and
        ' the exported or remaining messages tell which one.
        Return RetFilename

    End Function

    ''' <summary>
    ''' The NN of a name built by getSaveName, "&lt;prefix&gt;&lt;NN&gt;[_&lt;Benenung&gt;].dwg", where prefix is getSaveName_Part1 &amp; "_"; -1 without one.
    ''' </summary>
    Friend Shared Function getRevIndexFromFilename(ByVal fileName As String, ByVal prefix As String) As Integer
        ' Folder and extension are dropped first. Example: prefix "ABC_" with
        ' "D:\out\ABC_03_Pump.dwg" gives the name "ABC_03_Pump".
        Dim name As String = IO.Path.GetFileNameWithoutExtension(fileName)
        ' The prefix is compared case-insensitively, so "abc_03" also matches "ABC_". A name
        ' without the prefix, such as "XYZ_01", returns -1.
        If Not name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return -1
        ' The text after the prefix is cut at the first underscore. Example: "03_Pump" gives "03",
        ' and "03" alone stays "03".
        Dim nn As String = name.Substring(prefix.Length).Split("_"c)(0)
        ' A numeric part is turned into an integer, so "03" returns 3. A non-numeric part such as
        ' "X" falls through to -1.
        If IsNumeric(nn) Then Return CInt(Val(nn))
        Return -1
    End Function

End Class
