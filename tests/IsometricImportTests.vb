Imports System.IO
Imports Teigha.DatabaseServices
Imports Xunit

Public Class IsometricImportTests

    Private Shared Sub AssertSketchLayersMoved(ByVal db As Database)
        Dim ents As List(Of Entity) = ModelSpace(db)
        Assert.Empty(ents.Where(Function(e) e.Layer Like "*ISK0?"))
        Assert.Equal(2, ents.OfType(Of Line).Count(Function(l) l.Layer = "P_ROH_ALG_____" AndAlso l.ColorIndex = 3))
        Dim blk As BlockReference = Inserts(db, "BLOCK1").Single
        Assert.Equal("X_SYM_ALG_____", blk.Layer)
        Assert.Equal(5, blk.ColorIndex)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            ' Colors are ACI indexes, where 0 means ByBlock and 256 means ByLayer, so the first
            ' two definition entities follow the insert's color 5 and the third stays ByLayer on
            ' A_BCD_EFG_HIJ. The expected array is compared in the definition's enumeration order.
            Dim defLayers = CType(tr.GetObject(blk.BlockTableRecord, OpenMode.ForRead), BlockTableRecord).Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).Select(Function(e) e.Layer & "/" & e.ColorIndex)
            Assert.Equal({"X_SYM_ALG_____/0", "X_SYM_ALG_____/0", "A_BCD_EFG_HIJ/256"}, defLayers)
        End Using
    End Sub

    <Fact>
    Public Sub Import_ISketch()
        NewWorkFolder()
        Dim format As String = ""
        ' format goes ByRef, so the sheet format Import finds comes back in this variable.
        Dim saved As String = Import("IN/ISK/I1.DWG", "SMARTPLANT ISOMETRICS (ISKETCH)", format)

        ' Both sides go through GetFullPath, so a relative path returned by Import still matches.
        ' The name joins MRP-NR, ZNR, AE and BEZEICHNUNG from the title block, with BL01 from
        ' BLATTNR 1.
        Assert.Equal(Path.GetFullPath("OUT/M7_Z8_02_BL01v02_Rohrleitung 12.dwg"), Path.GetFullPath(saved))
        Assert.Equal("A3Q", format)
        Dim db As Database = Read(saved)
        Dim t = Atts(Inserts(db, "sk-edms_elvonia-pk_standard*").Single)
        For Each kv In {"MRP-NR=M7", "ZNR=Z8", "AE=02", "BEZEICHNUNG=Rohrleitung 12", "F=3", "BLATTNR=1", "BLATTGES=2",
                        "AUSFUEHRUNGSQUALITAET=AQ2", "ELVONIA_NORMTAG=AB-CDEF", "SP_OBJECTID=SP-0815"}
            ' Each pair is split at "=" into a tag and its expected value, and a tag missing from
            ' the title block makes the dictionary lookup throw, which fails the test.
            Assert.Equal(kv.Split("="c)(1), t(kv.Split("="c)(0)))
        Next
        Assert.Empty(ModelSpace(db).OfType(Of DBText))
        AssertSketchLayersMoved(db)
    End Sub

    <Fact>
    Public Sub Import_IsoApparate()
        NewWorkFolder()
        Dim format As String = ""
        Dim saved As String = Import("IN/APP/A1.DWG", "ISO-APPARATE", format)

        Assert.Equal(Path.GetFullPath("OUT/M11_Z12_05_BL01v02_Behaelter B1.dwg"), Path.GetFullPath(saved))
        Assert.Equal("A2Q", format)
        Dim db As Database = Read(saved)
        Dim t = Atts(Inserts(db, "sk-edms_elvonia-pk_standard*").Single)
        Assert.Equal("AQ1", t("AUSFUEHRUNGSQUALITAET"))
        Assert.Equal("SP-0001", t("SP_OBJECTID"))
        Assert.Equal({"Erweiterung", "AB123"}, {t("PROJEKTNAME"), t("PLANTCODE")})
        AssertSketchLayersMoved(db)
    End Sub

    <Fact>
    Public Sub FileName_TakesAEFromRevisionBlocks_WhenItIsNoNumber()
        NewWorkFolder()
        Dim saved As String = Import("IN/PROJ/P1.DWG", "SMARTPLANT ISOMETRICS PROJECTS (PDF ONLY)")
        Assert.Equal(Path.GetFullPath("OUT/M9_Z10_03_BL01v02_Rohrleitung 13.dwg"), Path.GetFullPath(saved))
    End Sub

    <Fact>
    Public Sub TitleBlockWithoutMrpNr_ReturnsNothingSaved()
        NewWorkFolder()
        ' This edits only the copy that NewWorkFolder made. Dropping the M7 text leaves MRP-NR
        ' without a value, so Import must return an empty string and save nothing to OUT.
        File.WriteAllText("IN/ISK/I1.DWG", File.ReadAllText("IN/ISK/I1.DWG").Replace("<Text Text=""M7"" Position=""225,50""/>", ""))
        Assert.Equal("", Import("IN/ISK/I1.DWG", "SMARTPLANT ISOMETRICS (ISKETCH)"))
        Assert.Empty(Directory.GetFiles("OUT", "*.dwg"))
    End Sub

    ''' <summary>
    ''' An empty attribute takes the text over it before one beside it; a short text further off than its
    ''' shortened range is not taken; a filled attribute keeps its value and its text stays.
    ''' </summary>
    <Fact>
    Public Sub Attribute_TakesTheFittingText()
        NewWorkFolder()
        Dim dwg As String = File.ReadAllText("IN/ISK/I1.DWG")
        ' These edits add Z99 five units right of Z8, move the sheet-number text 1 from x 280 to
        ' 284, and give attribute F the value 4 in advance.
        dwg = dwg.Replace("<Text Text=""Z8"" Position=""280,50""/>", "<Text Text=""Z8"" Position=""280,50""/><Text Text=""Z99"" Position=""285,50""/>")
        dwg = dwg.Replace("<Text Text=""1"" Position=""280,30""/>", "<Text Text=""1"" Position=""284,30""/>")
        dwg = dwg.Replace("<Attrib Tag=""F"" Position=""225,30""/>", "<Attrib Tag=""F"" Text=""4"" Position=""225,30""/>")
        File.WriteAllText("IN/ISK/I1.DWG", dwg)
        Dim format As String = ""
        Dim saved As String = Import("IN/ISK/I1.DWG", "SMARTPLANT ISOMETRICS (ISKETCH)", format)

        ' Z8 still wins over Z99, while the moved 1 is no longer taken, which gives BL00 instead
        ' of BL01. The format is A4Q, where the unchanged drawing gives A3Q.
        Assert.Equal(Path.GetFullPath("OUT/M7_Z8_02_BL00v02_Rohrleitung 12.dwg"), Path.GetFullPath(saved))
        Assert.Equal("A4Q", format)
        ' Sorting keeps the check independent of entity order, and the text 3 stays because F
        ' already held 4.
        Dim left = ModelSpace(Read(saved)).OfType(Of DBText).Select(Function(x) x.TextString).OrderBy(Function(s) s)
        Assert.Equal({"1", "3", "Z99"}, left)
    End Sub
End Class
