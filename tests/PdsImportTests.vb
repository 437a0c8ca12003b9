Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.Beltanor.PDSExchange
Imports Xunit

''' <summary>
''' Exercises the PDS import end to end on fixture files in a fresh work folder, and separately
''' checks the rules of the PDS INI parser.
''' </summary>
Public Class PdsImportTests

    <Fact>
    Public Sub Import_PDS_FirstRevision()
        ' Later steps rewrite fixture files in place, so each scenario calls NewWorkFolder again
        ' before it reads them.
        NewWorkFolder()
        Dim console As New StringWriter
        ' Console output is captured so that the commands the import issues can be checked,
        ' including their order. It is then handed back to a self-flushing standard output writer,
        ' so later output does not go into this StringWriter.
        System.Console.SetOut(console)
        Dim format As String = ""
        ' format is passed in and read back afterwards, and this PDS fixture yields "<unknown>".
        Dim saved As String = Import("IN/PDS/M1.DWG", "PDS", format)
        System.Console.SetOut(New StreamWriter(System.Console.OpenStandardOutput) With {.AutoFlush = True})

        ' The name is built from MRP-Nr. M1, Zeichn.-Nr. Z2, revision 01 for a first import, and
        ' the title "Pipe".
        Assert.Equal(Path.GetFullPath("OUT/M1_Z2_01_Pipe.dwg"), Path.GetFullPath(saved))
        Assert.Equal("<unknown>", format)
        Assert.True(File.Exists("OUT/M1_Z2_01_Pipe_ImportAll.log") AndAlso File.Exists("OUT/M1_Z2_01_Pipe_ImportErr.log"))
        Assert.Contains("_-LAYER _SET 0", console.ToString)
        ' Comparing the two indexes checks that layer 0 is set before the zoom, not only that both
        ' commands appear.
        Assert.True(console.ToString.IndexOf("_-LAYER _SET 0") < console.ToString.IndexOf("_ZOOM _EXTENTS"))

        Dim db As Database = Read(saved)
        ' Dimscale 50 follows from the 1:50 scale of the drawing.
        Assert.Equal(50.0, db.Dimscale)
        Assert.Equal(UnitsValue.Undefined, db.Insunits)
        Assert.Equal(LinearUnitFormat.Decimal, db.Lunits)
        Dim ents As List(Of Entity) = ModelSpace(db)

        ' config rows: ROH* wildcard, colour filter, the first matching row wins; scaled 1:50 and moved by View_1
        Dim pipes = ents.OfType(Of Line).Where(Function(l) l.Layer = "R_ROH_PDS").ToList
        Assert.Equal(2, pipes.Count)
        Assert.Contains(pipes, Function(l) l.StartPoint.IsEqualTo(New Point3d(10000, 17500, 0)) AndAlso l.EndPoint.IsEqualTo(New Point3d(25000, 17500, 0)))
        ' The colour and lineweight of the config row go onto the layer record, while the entities
        ' themselves stay ByLayer (colour 256).
        Assert.Equal(256, pipes(0).ColorIndex)
        Assert.Equal(LineWeight.ByLayer, pipes(0).LineWeight)
        Assert.Equal(3, Layer(db, "R_ROH_PDS").Color.ColorIndex)
        Assert.Equal(LineWeight.LineWeight050, Layer(db, "R_ROH_PDS").LineWeight)
        Assert.Single(ents.OfType(Of Line).Where(Function(l) l.Layer = "R_ACH_PDS"))
        Assert.Null(Layer(db, "R_NIE_PDS"))
        ' The line on XYZ keeps its own explicit colour 5 rather than ByLayer.
        Assert.Single(ents.OfType(Of Line).Where(Function(l) l.Layer = "XYZ" AndAlso l.ColorIndex = 5))
        Dim txt As DBText = ents.OfType(Of DBText).Single(Function(x) x.TextString = "Leitung 4711")
        Assert.Equal("T_BES_PDS", txt.Layer)
        Assert.Equal("ELVONIA_TXT", CType(txt.TextStyleId.GetObject(OpenMode.ForRead), TextStyleTableRecord).Name)
        Dim dimn As Dimension = ents.OfType(Of Dimension).Single
        Assert.Equal("B_BEM_PDS", dimn.Layer)
        Assert.Equal("ELVONIA_DIM", dimn.DimensionStyleName)
        ' The dimension carries the same Dimscale of 50 as the database.
        Assert.Equal(50.0, dimn.Dimscale)

        ' template layers and styles; block definitions on layer 0 / ByBlock
        Assert.NotNull(Layer(db, "X_BRA_GRA_ALG"))
        ' Every entity in the block definition is on layer 0 with colour 0 (ByBlock), so the
        ' insert's layer R_ARM_PDS decides how they show.
        Dim ventil As BlockReference = Inserts(db, "VENTIL").Single
        Assert.Equal("R_ARM_PDS", ventil.Layer)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            For Each id As ObjectId In CType(tr.GetObject(ventil.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                Dim e As Entity = tr.GetObject(id, OpenMode.ForRead)
                Assert.Equal("0", e.Layer)
                Assert.Equal(0, e.ColorIndex)
            Next
        End Using

        ' border by BoderLeftTopX..., title block at its lower right, revision and reference rows
        Dim border As BlockReference = Inserts(db, "A1_rahmen").Single
        Assert.Equal("X_BRA_GRA_ALG", border.Layer)
        Assert.True(border.GeometricExtents.MinPoint.IsEqualTo(New Point3d(5000, 2500, 0)))
        Assert.True(border.GeometricExtents.MaxPoint.IsEqualTo(New Point3d(47050, 32200, 0)))
        Dim title As BlockReference = Inserts(db, "sk-edms_elvonia-pk_standard*").Single
        ' The title block sits at the border's lower right corner: X from the border's MaxPoint
        ' (47050) and Y from its MinPoint (2500).
        Assert.True(title.Position.IsEqualTo(New Point3d(47050, 2500, 0)))
        Dim t = Atts(title)
        ' Each "TAG=value" pair is split on "=", and the value is compared with the attribute of
        ' that tag.
        For Each kv In {"MRP-NR=M1", "ZNR=Z2", "BEZEICHNUNG=Pipe", "M=1:50", "F=1", "U=123", "P=A", "ANLCODE=ANL1", "AE=01",
                        "OMV_ID=OMV-77", "ANL=Anlage 3", "AG=Betrieb 9", "DAT=01.02.26", "GEZ=AB", "GEPR=CD"}
            Assert.Equal(kv.Split("="c)(1), t(kv.Split("="c)(0)))
        Next
        ' Sorting by AENR makes index 0 revision 01, whatever order the inserts come in.
        Dim revs = Inserts(db, "sk-edms_aenderung_block").Select(Function(b) Atts(b)).OrderBy(Function(a) a("AENR")).ToList
        Assert.Equal({"01", "02", "03", "04"}, revs.Select(Function(a) a("AENR")))
        Assert.Equal("Leitung ergaenzt", revs(0)("AEND-TEXT"))
        Assert.Equal("EF", revs(0)("GEZ"))
        Assert.Equal("XXX", revs(1)("AEND-TEXT"))
        ' Revision 02 gets today's date in dd.MM.yy form, so the expected value is computed at run
        ' time.
        Assert.Equal(Microsoft.VisualBasic.Format(Now, "dd.MM.yy"), revs(1)("DAT"))
        Assert.Equal("", revs(2)("AEND-TEXT"))
        ' Each reference row is reduced to "ZNR|ZUG-ZCHNG" and sorted, so the comparison does not
        ' depend on insertion order.
        Dim refs = Inserts(db, "sk-edms_zug-zeichn_block").Select(Function(b) Atts(b)("ZNR") & "|" & Atts(b)("ZUG-ZCHNG")).OrderBy(Function(s) s)
        Assert.Equal({"Z100|Rohrplan", "Z101|Aufstellung"}, refs)

        ' X_EDM_TXT texts exchanged for the EDMS block with values from the EDMS table
        Assert.Empty(ents.OfType(Of DBText).Where(Function(e) e.Layer = "X_EDM_TXT"))
        Dim edms = Inserts(db, "ELVONIA_X_EDMSText").Select(Function(b) Atts(b)).OrderBy(Function(a) a("TAG_NUMMER_ELVONIA02")).ToList
        Assert.Equal(2, edms.Count)
        ' The tag list and the expected values are compared position by position.
        Assert.Equal({"A1_P1", "AB-CDEF", "GUID-A1", "ABCDE", "AB", "-"}, {"TAG_NUMMER_ELVONIA02", "TAG_NUMMER_NORM", "SAPGUID_ELVONIA", "PLANTCODE", "PLANTMEMBER", "BHG_MAINGROUP"}.Select(Function(k) edms(0)(k)))
        Assert.Equal({"B2_P2", "12X345", "GUID-B2", "12345", "12", "X"}, {"TAG_NUMMER_ELVONIA02", "TAG_NUMMER_NORM", "SAPGUID_ELVONIA", "PLANTCODE", "PLANTMEMBER", "BHG_MAINGROUP"}.Select(Function(k) edms(1)(k)))

        ' a dimension whose config row names no dimension style: Dimlfac 50000 at 1:50 gives 1
        NewWorkFolder()
        ' The fixture is text, so changing the colour filter of the BEMASS row from 4 to 1 makes
        ' the dimension match another config row.
        File.WriteAllText("IN/PDS/M1.DWG", File.ReadAllText("IN/PDS/M1.DWG").Replace("Layer=""BEMASS"" Color=""4""", "Layer=""BEMASS"" Color=""1"""))
        Assert.Equal(1.0, ModelSpace(Read(Import("IN/PDS/M1.DWG", "PDS"))).OfType(Of Dimension).Single.Dimlfac)
    End Sub

    <Fact>
    Public Sub Import_PDS_NextRevision()
        NewWorkFolder()
        ' The first import writes revision 01. The second finds that file and writes 02, with its
        ' dimensions erased.
        Dim first As String = Import("IN/PDS/M1.DWG", "PDS")
        Dim second As String = Import("IN/PDS/M1.DWG", "PDS", eraseDimensions:=True)

        Assert.Equal(Path.GetFullPath("OUT/M1_Z2_02_Pipe.dwg"), Path.GetFullPath(second))
        ' The file of the first revision is left as it was, still at AE 01.
        Assert.Equal("01", Atts(Inserts(Read(first), "sk-edms_elvonia-pk_standard*").Single)("AE"))
        Dim db As Database = Read(second)
        Assert.Equal("02", Atts(Inserts(db, "sk-edms_elvonia-pk_standard*").Single)("AE"))
        ' Merging into the earlier revision keeps a single border and still four revision rows.
        Assert.Single(Inserts(db, "A1_rahmen"))
        Assert.Equal(4, Inserts(db, "sk-edms_aenderung_block").Count)
        ' the earlier _PDS geometry is replaced, not doubled; dimensions are erased as asked
        Assert.Equal(2, ModelSpace(db).OfType(Of Line).Count(Function(l) l.Layer = "R_ROH_PDS"))
        Assert.Empty(ModelSpace(db).OfType(Of Dimension))

        ' the newest earlier revision is the last file by name, whatever order the folder lists
        For Each nn As String In {"05", "06", "07", "08", "09", "10", "11", "12", "13"}
            ' This adds revisions 05 to 13 next to 01 and 02. The highest by name is 13, so the
            ' next import must give 14.
            File.Copy(first, "OUT/M1_Z2_" & nn & "_Pipe.dwg")
        Next
        Dim third As String = Import("IN/PDS/M1.DWG", "PDS")
        Assert.Equal(Path.GetFullPath("OUT/M1_Z2_14_Pipe.dwg"), Path.GetFullPath(third))
        Assert.Equal("14", Atts(Inserts(Read(third), "sk-edms_elvonia-pk_standard*").Single)("AE"))

        ' a merge step that fails writes no file and returns no name
        db = Read(third)
        For Each b As BlockReference In Inserts(db, "sk-edms_aenderung_block")
            b.Erase()
        Next
        db.SaveAs(third, DwgVersion.Current)
        ' A failed merge returns "" and writes no file 15.
        Assert.Equal("", Import("IN/PDS/M1.DWG", "PDS"))
        Assert.False(File.Exists("OUT/M1_Z2_15_Pipe.dwg"))

        ' the NN follows the drawing's own prefix, even where "/" in Zeichn.-Nr. adds a "_"
        NewWorkFolder()
        ' Z/2 becomes Z_2 in the name, in the same way that M/1 becomes M_1 in the rules test.
        File.WriteAllText("IN/PDS/M1.INI", File.ReadAllText("IN/PDS/M1.INI").Replace("Zeichn.-Nr.=Z2", "Zeichn.-Nr.=Z/2"))
        Import("IN/PDS/M1.DWG", "PDS")
        ' The second import finds M1_Z_2_01 under the prefix with the added "_" and writes 02.
        Assert.Equal(Path.GetFullPath("OUT/M1_Z_2_02_Pipe.dwg"), Path.GetFullPath(Import("IN/PDS/M1.DWG", "PDS")))
    End Sub

    <Fact>
    Public Sub Import_PDS_WithoutAcadMappingBesideTheDrawing_ReturnsNothingSaved()
        NewWorkFolder()
        File.Delete("IN/PDS/AcadMapping_01.xls")
        ' Without AcadMapping_01.xls next to the drawing, the import returns "" and saves no DWG.
        Assert.Equal("", Import("IN/PDS/M1.DWG", "PDS"))
        Assert.Empty(Directory.GetFiles("OUT", "*.dwg"))
    End Sub

    ''' <summary>
    ''' Writes the lines, joined by CRLF, to T.INI in the work folder and parses that file by its
    ''' full path. The result is Nothing where the whole file fails.
    ''' </summary>
    Private Shared Function ReadIni(ByVal ParamArray lines As String()) As PDSImport.IniFileContent_PDS
        Dim file As String = Path.GetFullPath("T.INI")
        System.IO.File.WriteAllText(file, String.Join(vbCrLf, lines))
        Return PDSImport.IniFileContent_PDS.readFile(file)
    End Function

    <Fact>
    Public Sub IniFileContent_PDS_Rules()
        NewWorkFolder()
        ' For the duplicate MRP-Nr. key, the first value M/1 is kept. Datum_00 and Datum_03 give a
        ' last revision index of 3. The View_7 move "0,25" uses a decimal comma and gives 5000 at
        ' scale 20 (0.25 × 1000 × 20).
        Dim ini = ReadIni("[General]", "MRP-Nr.=M/1", "Zeichn.-Nr.=Z2", "Maßstab=1:20", "Benenung=A/B", "Datum_00=x", "Datum_03=y", "MRP-Nr.=dup",
                      "[View_7]", "X_Move=0,25", "Y_Move=0,5", "[View_2]", "X_Move=9",
                      "[EDMS_TEXT_HEADER]", "TAG;NORM_TAG;SAP_GUID", "[EDMS_TEXT]", "t1;N1;G1", "T1;N2;G2", "[/EDMS_TEXT]")
        Assert.Equal("M_1_Z2", ini.getSaveName_Part1)
        ' Without an index the revision part is 00, and "/" in Benenung also becomes "_".
        Assert.Equal("M_1_Z2_00_A_B.dwg", ini.getSaveName)
        Assert.Equal("M_1_Z2_04_A_B.dwg", ini.getSaveName(4))
        Assert.Equal(20.0, ini.getScale)
        Assert.Equal(3, ini.getLastRevIndex)
        Assert.Equal(New Vector3d(5000, 10000, 0), ini.getMoveVec(20))
        Assert.Null(ini.getBorderCoords)
        Assert.Equal("N1", ini.getEDMSText_NORMTAG("t1"))
        ' The EDMS lookup ignores case, and the first row wins: "T1" finds G1 from row t1, not G2.
        ' An unknown tag gives "".
        Assert.Equal("G1", ini.getEDMSText_SAPGUID("T1"))
        Assert.Equal("", ini.getEDMSText_NORMTAG("t2"))

        ' Here the move comes from the [General] section. The border values 0,25 / 0,5 / 1 / 0
        ' return as left, bottom, right, top times 1000, that is {250, 0, 1000, 500}. With no
        ' Maßstab the scale is 1, and with no Datum_ lines the index is -1.
        ini = ReadIni("[General]", "X_Move=1:0,5", "Y_Move=-0,25", "BoderLeftTopX=0,25", "BoderLeftTopY=0,5", "BoderRightBottomX=1", "BoderRightBottomY=0", "[View_1]", "X_Move=3", "Y_Move=3")
        Assert.Equal(New Vector3d(500, -250, 0), ini.getMoveVec(20))
        Assert.Equal({250.0, 0, 1000, 500}, ini.getBorderCoords)
        Assert.Equal(1.0, ini.getScale)
        Assert.Equal(-1, ini.getLastRevIndex)

        ' a value line of the EDMS table without a header fails the whole file
        Assert.Null(ReadIni("[EDMS_TEXT]", "t1;N1;G1"))
    End Sub
End Class
