' Stand-in for the CAD host's .NET API (Teigha.DatabaseServices database, transactions and ids; Teigha.Runtime.RXClass).
' A Database keeps its objects in memory (handle -> object) and GetObject gives the live object, so every change takes
' effect at once: there is no undo, Commit only ends a transaction and Dispose without Commit keeps the changes.
' ReadDwgFile and SaveAs read and write the stand-in's XML drawing format under the given file name (the example's
' drawings show it): <Drawing Dimscale Insunits Lunits> holds <Layer Name Color LineWeight Frozen/>, <TextStyle Name/>,
' <DimStyle Name/> and <Block Name> (model space is the block "*Model_Space") with <Line Start End/>, <Text>, <MText>,
' <AttDef>, <Insert Name Position Scale Rotation> with its <Attrib>s, and <Dimension XLine1 XLine2 DimLine TextPosition
' Dimscale Dimlfac Style/>; each entity has Layer, Color (ACI, 256 ByLayer), LineWeight and <XData><V Code Value/></XData>,
' each text Text, Position, AlignmentPoint, HorizontalMode, VerticalMode, Height, WidthFactor, Rotation, Style (and
' Tag, Invisible). Points are "x,y[,z]"; a value left out takes its default. XData values 1040-1042 are kept as Double, 1070 as Short,
' 1071 as Integer, others as String. The dimension blocks "*D<n>" are not written; reading makes them anew.
' Copies into another database (Insert, Wblock, WblockCloneObjects) bring the layers, styles and block definitions
' their entities name; a record of that name already there is kept (DuplicateRecordCloning.Ignore).
Imports System.Globalization
Imports System.IO
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
    End Enum

    Public Enum DwgVersion
        AC3200 = 33
        Current = 33
    End Enum

    Public Enum UnitsValue
        Undefined = 0
        Millimeters = 4
    End Enum

    Public Enum LinearUnitFormat
        [Decimal] = 2
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Friend Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Private ReadOnly mDb As Database
        Private ReadOnly mH As Long
        Public Shared ReadOnly Null As ObjectId

        Friend Sub New(db As Database, h As Long)
            mDb = db : mH = h
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return mDb IsNot Nothing AndAlso mDb.Objs.ContainsKey(mH)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return IsValid AndAlso mDb.Objs(mH).IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mH)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDb
            End Get
        End Property

        Public ReadOnly Property ObjectClass As Runtime.RXClass
            Get
                Return If(IsValid, New Runtime.RXClass(GetObj.DxfName), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the host, this works without an open transaction. It builds a transaction that is
        ''' never added to the manager's open list, so TopTransaction does not see it. The host
        ''' instead opens the object through the top transaction and fails when there is none.
        ''' </summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            Return New Transaction(Database.TransactionManager).GetObject(Me, mode)
        End Function

        Friend Function GetObj() As DBObject
            If Not IsValid Then Throw New InvalidOperationException("eInvalidObjectId")
            Return mDb.Objs(mH)
        End Function
    End Structure

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    ' The stand-in records no id pairs: nothing reads them.
    Public Class IdMapping
    End Class

    Public Class TransactionManager
        Friend ReadOnly Open As New List(Of Transaction)

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Open.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault
            End Get
        End Property
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly mManager As TransactionManager

        Friend Sub New(manager As TransactionManager)
            mManager = manager
        End Sub

        ''' <summary>
        ''' The mode is ignored and the live object is always returned. A change made to an object
        ''' opened ForRead therefore succeeds here, where the host throws eNotOpenForWrite.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Dim o As DBObject = id.GetObj
            If o.IsErased Then Throw New InvalidOperationException("eWasErased")
            Return o
        End Function

        ' AppendEntity, Add and AppendAttribute have already made the object resident.
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub

        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mManager.Open.Remove(Me)
        End Sub
    End Class

    Public MustInherit Class HostApplicationServices
        Private Shared mWorking As Database

        ' Until set, the active document's database.
        Public Shared Property WorkingDatabase As Database
            Get
                Return If(mWorking, Global.Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database)
            End Get
            Set(value As Database)
                mWorking = value
            End Set
        End Property
    End Class

    Public Class Database
        Implements IDisposable
        Friend ReadOnly Objs As New Dictionary(Of Long, DBObject)
        Private mNext As Long
        Friend NextDim As Integer
        Friend ReadOnly BT As New BlockTable, LT As New LayerTable, ST As New TextStyleTable, DT As New DimStyleTable
        Private mFilename As String = ""
        Public Property Dimscale As Double = 1
        Public Property Insunits As UnitsValue
        Public Property Lunits As Integer = 2
        Public ReadOnly Property TransactionManager As New TransactionManager

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            For Each t As SymbolTable In New SymbolTable() {BT, LT, ST, DT}
                Register(t)
            Next
            If buildDefaultDrawing Then Defaults()
        End Sub

        Private Sub Defaults()
            Need(Of BlockTableRecord)(BT, BlockTableRecord.ModelSpace)
            Need(Of BlockTableRecord)(BT, BlockTableRecord.PaperSpace)
            Need(Of LayerTableRecord)(LT, "0")
            Need(Of TextStyleTableRecord)(ST, "Standard")
            Need(Of DimStyleTableRecord)(DT, "Standard")
        End Sub

        Public ReadOnly Property Filename As String
            Get
                Return mFilename
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BT.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LT.ObjectId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return ST.ObjectId
            End Get
        End Property

        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return DT.ObjectId
            End Get
        End Property

        ' Nothing sets another current layer: it is "0".
        Public ReadOnly Property Clayer As ObjectId
            Get
                Return LT.Find("0")
            End Get
        End Property

        Friend Function Ms() As BlockTableRecord
            Return DirectCast(BT.Rec(BlockTableRecord.ModelSpace), BlockTableRecord)
        End Function

        ' The file was read whole by ReadDwgFile.
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        ''' <summary>
        ''' This is empty here, so the database's objects and ids stay usable after a Using block
        ''' ends. In the host, disposing a database releases its objects.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Function Register(o As DBObject) As ObjectId
            If o.H = 0 Then
                mNext += 1 : o.H = mNext : o.Db = Me : Objs.Add(mNext, o)
                If TypeOf o Is BlockTableRecord Then
                    Dim b As BlockTableRecord = DirectCast(o, BlockTableRecord)
                    b.mBegin = New BlockBegin : b.mEnd = New BlockEnd
                    Register(b.mBegin) : Register(b.mEnd)
                ElseIf TypeOf o Is BlockReference Then
                    For Each a As AttributeReference In DirectCast(o, BlockReference).mAtts.List
                        Adopt(a)
                    Next
                ElseIf TypeOf o Is Dimension Then
                    DirectCast(o, Dimension).mBlock = ""
                    DirectCast(o, Dimension).GenerateLayout()
                End If
            End If
            Return o.ObjectId
        End Function

        ' Makes e resident here, first bringing what it names from the database it came from.
        Friend Function Adopt(e As Entity) As ObjectId
            If e.H = 0 Then
                Dim s As Database = e.Db
                Need(Of LayerTableRecord)(LT, e.mLayer, s?.LT)
                If TypeOf e Is DBText Then Need(Of TextStyleTableRecord)(ST, DirectCast(e, DBText).mStyle, s?.ST)
                If TypeOf e Is MText Then Need(Of TextStyleTableRecord)(ST, DirectCast(e, MText).mStyle, s?.ST)
                If TypeOf e Is Dimension Then Need(Of DimStyleTableRecord)(DT, DirectCast(e, Dimension).mStyle, s?.DT)
                If TypeOf e Is BlockReference Then Need(Of BlockTableRecord)(BT, DirectCast(e, BlockReference).mBlock, s?.BT)
            End If
            Return Register(e)
        End Function

        ' The record of that name in table t; a missing one is copied from the source table (a block with copies of
        ' its entities) or else made new.
        Friend Function Need(Of T As {SymbolTableRecord, New})(table As SymbolTable, name As String, Optional source As SymbolTable = Nothing) As T
            Dim r As SymbolTableRecord = table.Rec(name)
            If r Is Nothing Then
                Dim o As SymbolTableRecord = source?.Rec(name)
                If TypeOf o Is BlockTableRecord Then
                    r = New BlockTableRecord With {.Name = o.Name}
                    table.Add(r)
                    DirectCast(r, BlockTableRecord).AppendCopies(DirectCast(o, BlockTableRecord).Live)
                Else
                    r = If(o IsNot Nothing, DirectCast(o.Copy(), SymbolTableRecord), New T With {.Name = name})
                    table.Add(r)
                End If
            End If
            Return DirectCast(r, T)
        End Function

        ' A block definition blockName (redefined if there is one) holding copies of sourceDb's model space; the
        ' source's layers, styles and named block definitions come along.
        Public Function Insert(blockName As String, sourceDb As Database, preserveSourceDatabase As Boolean) As ObjectId
            For Each r As SymbolTableRecord In sourceDb.LT.Live
                Need(Of LayerTableRecord)(LT, r.Name, sourceDb.LT)
            Next
            For Each r As SymbolTableRecord In sourceDb.ST.Live
                Need(Of TextStyleTableRecord)(ST, r.Name, sourceDb.ST)
            Next
            For Each r As SymbolTableRecord In sourceDb.DT.Live
                Need(Of DimStyleTableRecord)(DT, r.Name, sourceDb.DT)
            Next
            For Each r As SymbolTableRecord In sourceDb.BT.Live
                If Not r.Name.StartsWith("*") Then Need(Of BlockTableRecord)(BT, r.Name, sourceDb.BT)
            Next
            Dim blk As BlockTableRecord = Need(Of BlockTableRecord)(BT, blockName)
            blk.Clear()
            blk.AppendCopies(sourceDb.Ms.Live)
            Return blk.ObjectId
        End Function

        ' Like the host's wblock, the output takes this drawing's header values; basePoint (the output's insertion
        ' base) is not kept: the format has no place for it.
        Public Sub Wblock(outputDatabase As Database, outObjIds As ObjectIdCollection, basePoint As Point3d, cloning As DuplicateRecordCloning)
            outputDatabase.Dimscale = Dimscale : outputDatabase.Insunits = Insunits : outputDatabase.Lunits = Lunits
            outputDatabase.Ms.AppendCopies(outObjIds.Select(Function(id) DirectCast(id.GetObj, Entity)))
        End Sub

        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            DirectCast(id.GetObj, BlockTableRecord).AppendCopies(identifiers.Select(Function(i) DirectCast(i.GetObj, Entity)))
        End Sub

#Region "File"

        ''' <summary>
        ''' The fileSharing, allowCPConversion and password arguments have no effect here. This also
        ''' works on a database built with buildDefaultDrawing True, which the host does not accept.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, fileSharing As FileShare, allowCPConversion As Boolean, password As String)
            Dim x As XElement = XDocument.Parse(File.ReadAllText(fileName)).Root
            mFilename = fileName
            Dimscale = Num(x, "Dimscale", 1) : Insunits = CType(Num(x, "Insunits", 0), UnitsValue) : Lunits = CInt(Num(x, "Lunits", 2))
            For Each l As XElement In x.Elements("Layer")
                Dim r As LayerTableRecord = Need(Of LayerTableRecord)(LT, Str(l, "Name", "0"))
                r.Color = Global.Teigha.Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, CShort(Num(l, "Color", 7)))
                r.LineWeight = CType(Num(l, "LineWeight", -3), LineWeight) : r.IsFrozen = Num(l, "Frozen", 0) <> 0
            Next
            For Each s As XElement In x.Elements("TextStyle")
                Need(Of TextStyleTableRecord)(ST, Str(s, "Name", "Standard"))
            Next
            For Each s As XElement In x.Elements("DimStyle")
                Need(Of DimStyleTableRecord)(DT, Str(s, "Name", "Standard"))
            Next
            For Each b As XElement In x.Elements("Block")
                Need(Of BlockTableRecord)(BT, Str(b, "Name", ""))
            Next
            For Each b As XElement In x.Elements("Block")
                Dim blk As BlockTableRecord = Need(Of BlockTableRecord)(BT, Str(b, "Name", ""))
                For Each el As XElement In b.Elements
                    blk.AppendEntity(ReadEnt(el))
                Next
            Next
            Defaults()
        End Sub

        Private Function ReadEnt(x As XElement) As Entity
            Dim e As Entity
            Select Case x.Name.LocalName
                Case "Line"
                    e = New Line(Pt(x, "Start"), Pt(x, "End"))
                Case "Text", "Attrib", "AttDef"
                    Dim t As DBText = If(x.Name = "Text", New DBText, If(x.Name = "Attrib", New AttributeReference, CType(New AttributeDefinition, DBText)))
                    t.TextString = Str(x, "Text", "") : t.Position = Pt(x, "Position")
                    t.AlignmentPoint = If(x.Attribute("AlignmentPoint") Is Nothing, t.Position, Pt(x, "AlignmentPoint"))
                    t.HorizontalMode = CType(Num(x, "HorizontalMode", 0), TextHorizontalMode) : t.VerticalMode = CType(Num(x, "VerticalMode", 0), TextVerticalMode)
                    t.Height = Num(x, "Height", 2.5) : t.WidthFactor = Num(x, "WidthFactor", 1) : t.Rotation = Num(x, "Rotation", 0) : t.mStyle = Str(x, "Style", "Standard")
                    If TypeOf t Is AttributeReference Then
                        DirectCast(t, AttributeReference).Tag = Str(x, "Tag", "") : DirectCast(t, AttributeReference).Invisible = Num(x, "Invisible", 0) <> 0
                    ElseIf TypeOf t Is AttributeDefinition Then
                        DirectCast(t, AttributeDefinition).Tag = Str(x, "Tag", "") : DirectCast(t, AttributeDefinition).Invisible = Num(x, "Invisible", 0) <> 0
                    End If
                    e = t
                Case "MText"
                    e = New MText With {.Contents = Str(x, "Contents", ""), .Location = Pt(x, "Location"), .TextHeight = Num(x, "Height", 2.5),
                                        .Rotation = Num(x, "Rotation", 0), .mStyle = Str(x, "Style", "Standard")}
                Case "Insert"
                    Dim c As Double() = Nums(Str(x, "Scale", "1"))
                    Dim r As New BlockReference(Pt(x, "Position"), Need(Of BlockTableRecord)(BT, Str(x, "Name", "")).ObjectId) With {
                        .ScaleFactors = New Scale3d(c(0), c(Math.Min(1, c.Length - 1)), c(Math.Min(2, c.Length - 1))), .Rotation = Num(x, "Rotation", 0)}
                    For Each a As XElement In x.Elements("Attrib")
                        r.AttributeCollection.AppendAttribute(DirectCast(ReadEnt(a), AttributeReference))
                    Next
                    e = r
                Case "Dimension"
                    e = New RotatedDimension With {.XLine1Point = Pt(x, "XLine1"), .XLine2Point = Pt(x, "XLine2"), .DimLinePoint = Pt(x, "DimLine"),
                        .TextPosition = Pt(x, "TextPosition"), .Rotation = Num(x, "Rotation", 0), .Dimscale = Num(x, "Dimscale", 1),
                        .Dimlfac = Num(x, "Dimlfac", 1), .Dimtmove = CInt(Num(x, "Dimtmove", 0)), .mStyle = Str(x, "Style", "Standard")}
                Case Else
                    Throw New InvalidDataException("Unknown drawing element <" & x.Name.LocalName & ">")
            End Select
            e.mLayer = Str(x, "Layer", "0") : e.ColorIndex = CInt(Num(x, "Color", 256)) : e.LineWeight = CType(Num(x, "LineWeight", -1), LineWeight)
            If x.Element("XData") IsNot Nothing Then e.XData = New ResultBuffer(x.Element("XData").Elements("V").Select(AddressOf ReadValue).ToArray)
            Return e
        End Function

        Private Shared Function ReadValue(v As XElement) As TypedValue
            Dim c As Integer = CInt(Num(v, "Code", 1000)), s As String = Str(v, "Value", "")
            Return New TypedValue(c, If(c >= 1040 AndAlso c <= 1042, CObj(Num(v, "Value", 0)), If(c = 1070, CObj(CShort(s)), If(c = 1071, CObj(CInt(s)), s))))
        End Function

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Dim x As New XElement("Drawing", A("Dimscale", Dimscale, 1), A("Insunits", CInt(Insunits), 0), A("Lunits", Lunits, 2))
            For Each r As LayerTableRecord In LT.Live
                x.Add(New XElement("Layer", A("Name", r.Name, Nothing), A("Color", r.Color.ColorIndex, 7), A("LineWeight", CInt(r.LineWeight), -3), A("Frozen", If(r.IsFrozen, 1, 0), 0)))
            Next
            For Each r As SymbolTableRecord In ST.Live
                x.Add(New XElement("TextStyle", A("Name", r.Name, Nothing)))
            Next
            For Each r As SymbolTableRecord In DT.Live
                x.Add(New XElement("DimStyle", A("Name", r.Name, Nothing)))
            Next
            For Each b As BlockTableRecord In BT.Live
                If Not b.Name.StartsWith("*D") Then x.Add(New XElement("Block", A("Name", b.Name, Nothing), b.Live.Select(AddressOf WriteEnt)))
            Next
            Call New XDocument(x).Save(fileName)
            mFilename = fileName
        End Sub

        Private Shared Function WriteEnt(e As Entity) As XElement
            Dim x As New XElement("E", A("Layer", e.Layer, "0"), A("Color", e.ColorIndex, 256), A("LineWeight", CInt(e.LineWeight), -1))
            If TypeOf e Is Line Then
                Dim l As Line = DirectCast(e, Line)
                x.Name = "Line" : x.Add(A("Start", l.StartPoint, Nothing), A("End", l.EndPoint, Nothing))
            ElseIf TypeOf e Is DBText Then
                Dim t As DBText = DirectCast(e, DBText)
                x.Name = If(TypeOf e Is AttributeReference, "Attrib", If(TypeOf e Is AttributeDefinition, "AttDef", "Text"))
                Dim aligned As Boolean = t.HorizontalMode <> TextHorizontalMode.TextLeft OrElse t.VerticalMode <> TextVerticalMode.TextBase
                x.Add(A("Text", t.TextString, ""), A("Position", t.Position, Nothing), If(aligned, A("AlignmentPoint", t.AlignmentPoint, Nothing), Nothing),
                      A("HorizontalMode", CInt(t.HorizontalMode), 0), A("VerticalMode", CInt(t.VerticalMode), 0), A("Height", t.Height, 2.5),
                      A("WidthFactor", t.WidthFactor, 1), A("Rotation", t.Rotation, 0), A("Style", t.mStyle, "Standard"))
                If TypeOf e Is AttributeReference Then x.Add(A("Tag", DirectCast(e, AttributeReference).Tag, Nothing), A("Invisible", If(DirectCast(e, AttributeReference).Invisible, 1, 0), 0))
                If TypeOf e Is AttributeDefinition Then x.Add(A("Tag", DirectCast(e, AttributeDefinition).Tag, Nothing), A("Invisible", If(DirectCast(e, AttributeDefinition).Invisible, 1, 0), 0))
            ElseIf TypeOf e Is MText Then
                Dim m As MText = DirectCast(e, MText)
                x.Name = "MText" : x.Add(A("Contents", m.Contents, Nothing), A("Location", m.Location, Nothing), A("Height", m.TextHeight, 2.5), A("Rotation", m.Rotation, 0), A("Style", m.mStyle, "Standard"))
            ElseIf TypeOf e Is BlockReference Then
                Dim r As BlockReference = DirectCast(e, BlockReference)
                x.Name = "Insert" : x.Add(A("Name", r.Name, Nothing), A("Position", r.Position, Nothing), A("Scale", r.ScaleFactors, "1,1,1"), A("Rotation", r.Rotation, 0))
                x.Add(r.mAtts.List.Where(Function(a) Not a.IsErased).Select(AddressOf WriteEnt))
            ElseIf TypeOf e Is RotatedDimension Then
                Dim d As RotatedDimension = DirectCast(e, RotatedDimension)
                x.Name = "Dimension"
                x.Add(A("XLine1", d.XLine1Point, Nothing), A("XLine2", d.XLine2Point, Nothing), A("DimLine", d.DimLinePoint, Nothing), A("TextPosition", d.TextPosition, Nothing),
                      A("Rotation", d.Rotation, 0), A("Dimscale", d.Dimscale, 1), A("Dimlfac", d.Dimlfac, 1), A("Dimtmove", d.Dimtmove, 0), A("Style", d.mStyle, "Standard"))
            End If
            If e.XData IsNot Nothing Then x.Add(New XElement("XData", e.XData.AsArray.Select(Function(v) New XElement("V", A("Code", v.TypeCode, Nothing), A("Value", v.Value, Nothing)))))
            Return x
        End Function

        ' The attribute, or Nothing when the value is written as its default would be.
        Private Shared Function A(name As String, value As Object, def As Object) As XAttribute
            Return If(F(value) = F(def) AndAlso def IsNot Nothing, Nothing, New XAttribute(name, F(value)))
        End Function

        Private Shared Function F(v As Object) As String
            If TypeOf v Is Point3d Then
                Dim p As Point3d = DirectCast(v, Point3d)
                Return F(p.X) & "," & F(p.Y) & If(p.Z = 0, "", "," & F(p.Z))
            ElseIf TypeOf v Is Scale3d Then
                Dim s As Scale3d = DirectCast(v, Scale3d)
                Return F(s.X) & "," & F(s.Y) & "," & F(s.Z)
            ElseIf TypeOf v Is Double Then
                Return DirectCast(v, Double).ToString("R", CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Str(x As XElement, name As String, def As String) As String
            Return If(x.Attribute(name)?.Value, def)
        End Function

        Private Shared Function Num(x As XElement, name As String, def As Double) As Double
            Dim s As String = Str(x, name, Nothing)
            Return If(s Is Nothing, def, Double.Parse(s, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function Nums(s As String) As Double()
            Return s.Split(","c).Select(Function(c) Double.Parse(c, CultureInfo.InvariantCulture)).ToArray
        End Function

        Private Shared Function Pt(x As XElement, name As String) As Point3d
            Dim c As Double() = Nums(Str(x, name, "0,0"))
            Return New Point3d(c(0), c(1), If(c.Length > 2, c(2), 0))
        End Function

#End Region

    End Class

End Namespace

Namespace Teigha.Runtime

    Public Class RXClass
        Public ReadOnly Property DxfName As String

        Friend Sub New(dxfName As String)
            Me.DxfName = dxfName
        End Sub
    End Class

End Namespace
