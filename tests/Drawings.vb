Imports System.IO
Imports Teigha.DatabaseServices
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each test in a fresh folder holding a copy of the example's input drawings, so that
''' inputs are reached by relative, upper-case paths as the library needs, and reads saved
''' drawings back through the host stand-in.
''' </summary>
Public Module Drawings
    Public ReadOnly ExampleDir As String = Path.GetFullPath(Path.Combine(My.Application.Info.DirectoryPath, "..", ".."))
    Public ReadOnly Config As String = Path.Combine(ExampleDir, "CONFIG.SQLITE")
    Public ReadOnly Template As String = Path.Combine(ExampleDir, "TEMPLATE.DWG")

    Public Sub NewWorkFolder()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pdsx_" & Guid.NewGuid.ToString("N"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(ExampleDir, "IN"), Path.Combine(dir, "IN"))
        Directory.SetCurrentDirectory(dir)
        TORTERIO.Beltanor.PDSExchange.PDSImport.SymbolDirectory = Path.Combine(ExampleDir, "SYMBOLS", "ELVONIA")
    End Sub

    ''' <summary>Opens the input as the active document, as the host does, and imports it into OUT.</summary>
    Public Function Import(ByVal input As String, ByVal importType As String, Optional ByRef format As String = "", Optional ByVal eraseDimensions As Boolean = False) As String
        Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.Open(input, False)
        Return TORTERIO.Beltanor.PDSExchange.PDSImport.Import(Config, Template, doc.Database, "OUT", importType, eraseDimensions, format)
    End Function

    Public Function Read(ByVal fileName As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(fileName, FileShare.Read, False, "")
        Return db
    End Function

    ''' <summary>The model-space entities of a drawing, live objects of its database.</summary>
    Public Function ModelSpace(ByVal db As Database) As List(Of Entity)
        Dim list As New List(Of Entity)
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each id As ObjectId In CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
                If Not id.IsErased Then list.Add(tr.GetObject(id, OpenMode.ForRead))
            Next
        End Using
        Return list
    End Function

    Public Function Inserts(ByVal db As Database, ByVal namePattern As String) As List(Of BlockReference)
        Return ModelSpace(db).OfType(Of BlockReference).Where(Function(b) b.Name.ToUpper Like namePattern.ToUpper).ToList
    End Function

    ''' <summary>Tag -> value of a block reference's attributes.</summary>
    Public Function Atts(ByVal blRef As BlockReference) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using tr As Transaction = blRef.Database.TransactionManager.StartTransaction
            For Each id As ObjectId In blRef.AttributeCollection
                Dim a As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                d(a.Tag) = a.TextString
            Next
        End Using
        Return d
    End Function

    Public Function Layer(ByVal db As Database, ByVal name As String) As LayerTableRecord
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            If Not lt.Has(name) Then Return Nothing
            Return tr.GetObject(lt(name), OpenMode.ForRead)
        End Using
    End Function
End Module
