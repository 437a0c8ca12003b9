Imports System.IO
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.Beltanor.PDSExchange
Imports Xunit

''' <summary>
''' Runs the SmartSketch 3D import end to end, plus the rule that picks the border and title block
''' name.
''' </summary>
Public Class SmartSketch3DImportTests

    <Fact>
    Public Sub Import_SmartSketch3D()
        NewWorkFolder()
        Dim format As String = ""
        ' For this drawing, format comes back as "A3Q".
        Dim saved As String = Import("IN/S3D/S1.DWG", "SMARTSKETCH_3D", format)

        ' The name and title attributes come from M5, Z6, revision 04 and the title Pumpenraum.
        Assert.Equal(Path.GetFullPath("OUT/M5_Z6_04_Pumpenraum.dwg"), Path.GetFullPath(saved))
        Assert.Equal("A3Q", format)
        Dim db As Database = Read(saved)
        Assert.Equal(UnitsValue.Millimeters, db.Insunits)
        Dim t = Atts(Inserts(db, "sk-edms_elvonia-pk_standard*").Single)
        Assert.Equal({"M5", "Z6", "04", "Pumpenraum"}, {"MRP-NR", "ZNR", "AE", "BEZEICHNUNG"}.Select(Function(k) t(k)))
        ' the old view block and the pump block are gone, the pump's line is exploded into model space
        Assert.Empty(Inserts(db, "VIEW1").Concat(Inserts(db, "PUMP")))
        ' The block definitions are removed from the block table as well, not only their
        ' references.
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Assert.False(bt.Has("VIEW1") OrElse bt.Has("PUMP"))
        End Using
        Dim ents As List(Of Entity) = ModelSpace(db)
        ' The exploded pump line keeps its position in the world (190,150) on the pump's layer.
        Assert.Single(ents.OfType(Of Line).Where(Function(l) l.Layer = "M_PUM_XYZWV_G" AndAlso l.StartPoint.IsEqualTo(New Point3d(190, 150, 0))))
        Assert.Empty(ents.OfType(Of DBText))

        ' one EDMS block for each object id that the CSV knows, at the centre of its entity, on a frozen layer
        Dim edms = Inserts(db, "ELVONIA_X_EDMSText").OrderBy(Function(b) b.Position.X).ToList
        Assert.Equal(2, edms.Count)
        Assert.True(edms(0).Position.IsEqualTo(New Point3d(100, 150, 0)))
        Assert.Equal("P_ROH_TXT_E_FH", edms(0).Layer)
        ' The layer that takes the EDMS block is frozen.
        Assert.True(Layer(db, "P_ROH_TXT_E_FH").IsFrozen)
        Dim a = Atts(edms(0))
        Assert.Equal({"P-100", "GUID-0001", "AB-CDEF", "P", "P"}, {"TAG_NUMMER_ELVONIA02", "SAPGUID_ELVONIA", "TAG_NUMMER_NORM", "BAUHAUPTGRUPPE_ELVONIA01", "BHG_MAINGROUP"}.Select(Function(k) a(k)))
        Assert.Equal("PU-200", Atts(edms(1))("TAG_NUMMER_ELVONIA02"))
        Assert.Equal("M_PUM_TXT_V_GH", edms(1).Layer)

        ' a drawing that is not the current document
        NewWorkFolder()
        ' Opening M1 makes another drawing the active document, and the S1 database is then passed
        ' to PDSImport.Import directly. It must still be saved under the same name as before.
        Bricscad.ApplicationServices.Application.DocumentManager.Open("IN/PDS/M1.DWG", False)
        Assert.Equal(Path.GetFullPath(saved), Path.GetFullPath(PDSImport.Import(Config, Template, Read("IN/S3D/S1.DWG"), "OUT", "SMARTSKETCH_3D", False, format)))

        ' two references to one block: both are exploded
        NewWorkFolder()
        ' Because the fixture is text, a second PUMP insert at 300,150 is added, and both
        ' references must be exploded into lines.
        File.WriteAllText("IN/S3D/S1.DWG", File.ReadAllText("IN/S3D/S1.DWG").Replace("<Insert Name=""PUMP"" Position=""200,150""/>", "<Insert Name=""PUMP"" Position=""200,150""/><Insert Name=""PUMP"" Position=""300,150""/>"))
        Assert.Equal(2, ModelSpace(Read(Import("IN/S3D/S1.DWG", "SMARTSKETCH_3D"))).OfType(Of Line).Count(Function(l) l.Layer = "M_PUM_XYZWV_G"))
    End Sub

    <Fact>
    Public Sub CsvLineWithFewerThanSevenFields_ReturnsNothingSaved()
        NewWorkFolder()
        ' One CSV row with six fields makes the whole import fail: "" is returned and no DWG is
        ' written.
        File.AppendAllText("IN/S3D/S1.CSV", "ID3;View1;Pipe;P-300;AB;GUID-3" & vbCrLf)
        Assert.Equal("", Import("IN/S3D/S1.DWG", "SMARTSKETCH_3D"))
        Assert.Empty(Directory.GetFiles("OUT", "*.dwg"))
    End Sub

    <Fact>
    Public Sub BorderName_IsTheTextAtTheOrigin()
        NewWorkFolder()
        ' a text at the origin of model space wins over the texts in the block there
        File.WriteAllText("IN/S3D/S2.DWG", File.ReadAllText("IN/S3D/S1.DWG").Replace("<Insert Name=""PUMP""", "<Text Text="" A4_s3d "" Position=""0.005,0""/><Insert Name=""PUMP"""))
        Dim db As Database = Read("IN/S3D/S2.DWG")
        ' BorderAndTitleblock_Filename is shared state that each call sets, so it is read straight
        ' after the call.
        Assert.True(PDSImport.IniSettingsContent_SmartSketch3D.getBorderAndTitleName(db, True, 0.01))
        Assert.Equal("A4_s3d", PDSImport.IniSettingsContent_SmartSketch3D.BorderAndTitleblock_Filename)

        db = Read("IN/S3D/S1.DWG")
        ' With no text at the origin, the name comes from what S1 holds there, which is
        ' A3_s3d_rahmen.
        Assert.True(PDSImport.IniSettingsContent_SmartSketch3D.getBorderAndTitleName(db, True, 0.01))
        Assert.Equal("A3_s3d_rahmen", PDSImport.IniSettingsContent_SmartSketch3D.BorderAndTitleblock_Filename)

        ' two block references at the origin: no border can be told
        File.WriteAllText("IN/S3D/S3.DWG", File.ReadAllText("IN/S3D/S1.DWG").Replace("<Insert Name=""PUMP"" Position=""200,150""/>", "<Insert Name=""PUMP""/>"))
        Assert.False(PDSImport.IniSettingsContent_SmartSketch3D.getBorderAndTitleName(Read("IN/S3D/S3.DWG"), True, 0.01))
        Assert.Equal("", PDSImport.IniSettingsContent_SmartSketch3D.BorderAndTitleblock_Filename)
    End Sub
End Class
