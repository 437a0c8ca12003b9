' Stand-in for the CAD host's .NET API (Teigha.DatabaseServices objects and entities, Teigha.Colors): drawing objects in memory.
' GeometricExtents of a text estimates each character as 0.6 x height x width factor wide and the text one height tall
' (MText: its longest line, lines 1.667 x height apart, hanging down from Location); an empty text has none and throws
' InvalidOperationException, as the host does. Layers, styles and block definitions are referred to by name.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' Only three of the host's lineweight values are defined; the host's enum also has ByBlock and
    ''' one value for each fixed weight.
    ''' </summary>
    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByLayer = -1
        LineWeight050 = 50
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly mValues As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            mValues.AddRange(values)
        End Sub

        Public Function AsArray() As TypedValue()
            Return mValues.ToArray
        End Function
    End Class

    Public MustInherit Class DBObject
        Friend Db As Database   ' owning database; for a copy not (yet) added, the one it came from
        Friend H As Long        ' handle, 0 while not database-resident
        Private mErased As Boolean

        Private Shared ReadOnly DxfNames As New Dictionary(Of Type, String) From {
            {GetType(Line), "LINE"}, {GetType(DBText), "TEXT"}, {GetType(MText), "MTEXT"}, {GetType(AttributeDefinition), "ATTDEF"},
            {GetType(AttributeReference), "ATTRIB"}, {GetType(BlockReference), "INSERT"}, {GetType(RotatedDimension), "DIMENSION"},
            {GetType(BlockBegin), "BLOCK"}, {GetType(BlockEnd), "ENDBLK"}}

        Friend ReadOnly Property DxfName As String
            Get
                Dim n As String = ""
                DxfNames.TryGetValue(Me.GetType, n)
                Return n
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(H = 0, ObjectId.Null, New ObjectId(Db, H))
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return If(H = 0, Nothing, Db)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(H)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mErased
            End Get
        End Property

        ' Objects are always open for write here.
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Empty body, so nothing changes, unlike the host, where it switches an object opened for
        ''' read to write mode.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        Public Overridable Sub [Erase](erasing As Boolean)
            mErased = erasing
        End Sub

        ' A deep copy that is not database-resident.
        Friend Overridable Function Copy() As DBObject
            Dim c As DBObject = DirectCast(MemberwiseClone(), DBObject)
            c.H = 0
            c.mErased = False
            Return c
        End Function

        Friend Function RecName(id As ObjectId) As String
            If Db Is Nothing Then Db = id.Database
            Return DirectCast(id.GetObj, SymbolTableRecord).Name
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Friend Const CharWidth As Double = 0.6
        Friend mLayer As String = "0"
        Public Property ColorIndex As Integer = 256
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property XData As ResultBuffer

        Public Property Layer As String
            Get
                Return mLayer
            End Get
            Set(value As String)
                ' Stores any name without checking, unlike the host, which rejects a layer name
                ' that the drawing's layer table does not hold.
                mLayer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, Db.LT.Find(mLayer))
            End Get
            Set(value As ObjectId)
                mLayer = RecName(value)
            End Set
        End Property

        Public Property Color As Global.Teigha.Colors.Color
            Get
                Dim m As Colors.ColorMethod = If(ColorIndex = 256, Colors.ColorMethod.ByLayer, If(ColorIndex = 0, Colors.ColorMethod.ByBlock, Colors.ColorMethod.ByAci))
                Return Global.Teigha.Colors.Color.FromColorIndex(m, CShort(ColorIndex))
            End Get
            Set(value As Global.Teigha.Colors.Color)
                ColorIndex = value.ColorIndex
            End Set
        End Property

        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New InvalidOperationException("eInvalidExtents")
            End Get
        End Property

        Public Overridable Sub TransformBy(transform As Matrix3d)
        End Sub

        ''' <summary>
        ''' Empty body, so nothing is redrawn, unlike the host's Entity.Draw, which updates the
        ''' entity's graphics.
        ''' </summary>
        Public Sub Draw()
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim c As Entity = DirectCast(MyBase.Copy(), Entity)
            If XData IsNot Nothing Then c.XData = New ResultBuffer(XData.AsArray)
            Return c
        End Function

        ' Angle of v in the XY plane, 0 to 2 pi.
        Friend Shared Function Ang(v As Vector3d) As Double
            Dim a As Double = Math.Atan2(v.Y, v.X)
            Return If(a < 0, a + 2 * Math.PI, a)
        End Function

        ' Extents of a w x h rectangle with lower-left corner o, turned by rot about o.
        Friend Shared Function Rect(o As Point3d, rot As Double, w As Double, h As Double) As Extents3d
            Dim u As New Vector3d(Math.Cos(rot) * w, Math.Sin(rot) * w, 0), v As New Vector3d(-Math.Sin(rot) * h, Math.Cos(rot) * h, 0)
            Return Extents3d.Bound({o, o + u, o + v, o + u + v})
        End Function

        ' Adds the extents of e after transform m, if it has any.
        Friend Shared Sub AddExtents(e As Entity, m As Matrix3d, pts As List(Of Point3d))
            Dim c As Entity = DirectCast(e.Copy(), Entity)
            c.TransformBy(m)
            Try
                Dim x As Extents3d = c.GeometricExtents
                pts.Add(x.MinPoint) : pts.Add(x.MaxPoint)
            Catch ex As InvalidOperationException
            End Try
        End Sub
    End Class

    Public Class BlockBegin
        Inherits Entity
    End Class

    Public Class BlockEnd
        Inherits Entity
    End Class

    Public Class Line
        Inherits Entity
        Public Property StartPoint As Point3d
        Public Property EndPoint As Point3d

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Bound({StartPoint, EndPoint})
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            StartPoint = StartPoint.TransformBy(transform) : EndPoint = EndPoint.TransformBy(transform)
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Friend mStyle As String = "Standard"
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property HorizontalMode As TextHorizontalMode
        Public Property VerticalMode As TextVerticalMode
        Public Property Height As Double = 2.5
        Public Property WidthFactor As Double = 1
        Public Property Rotation As Double

        Public Property TextStyleId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, Db.ST.Find(mStyle))
            End Get
            Set(value As ObjectId)
                mStyle = RecName(value)
            End Set
        End Property

        ' Lower-left corner of the text box; w gets its width. Left/base, aligned and fitted texts start at Position,
        ' all others are placed around AlignmentPoint.
        Private Function Box(ByRef w As Double) As Point3d
            w = CharWidth * Height * WidthFactor * TextString.Length
            If HorizontalMode = TextHorizontalMode.TextAlign OrElse HorizontalMode = TextHorizontalMode.TextFit Then
                w = Position.DistanceTo(AlignmentPoint)
                Return Position
            End If
            If HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase Then Return Position
            Dim dx As Double = If(HorizontalMode = TextHorizontalMode.TextLeft, 0, If(HorizontalMode = TextHorizontalMode.TextRight, -w, -w / 2))
            Dim dy As Double = If(VerticalMode = TextVerticalMode.TextTop, -Height, If(VerticalMode = TextVerticalMode.TextVerticalMid OrElse HorizontalMode = TextHorizontalMode.TextMid, -Height / 2, 0))
            Return AlignmentPoint + New Vector3d(dx * Math.Cos(Rotation) - dy * Math.Sin(Rotation), dx * Math.Sin(Rotation) + dy * Math.Cos(Rotation), 0)
        End Function

        ''' <summary>
        ''' The database argument is ignored. Position comes from Box's fixed 0.6-per-character
        ''' width estimate rather than from the text style's font, so it only approximates where the
        ''' host would put it.
        ''' </summary>
        Public Sub AdjustAlignment(alignmentDb As Database)
            Dim w As Double
            Position = Box(w)
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If TextString.Length = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Dim w As Double
                Dim o As Point3d = Box(w)
                Return Rect(o, Rotation, w, Height)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim u As Vector3d = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Dim v As Vector3d = New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0).TransformBy(transform)
            Position = Position.TransformBy(transform) : AlignmentPoint = AlignmentPoint.TransformBy(transform)
            Rotation = Ang(u) : Height *= v.Length : WidthFactor *= u.Length / v.Length
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Invisible As Boolean
        Public Property Constant As Boolean
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String = ""
        Public Property Invisible As Boolean

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            Me.Position = position : TextString = text : Me.Tag = tag : TextStyleId = style
        End Sub

        Public Sub SetAttributeFromBlock(attributeDefinition As AttributeDefinition, blockTransform As Matrix3d)
            Dim d As AttributeDefinition = attributeDefinition
            Tag = d.Tag : Invisible = d.Invisible : TextString = d.TextString : Position = d.Position : AlignmentPoint = d.AlignmentPoint
            HorizontalMode = d.HorizontalMode : VerticalMode = d.VerticalMode : Height = d.Height : WidthFactor = d.WidthFactor
            Rotation = d.Rotation : mStyle = d.mStyle : mLayer = d.mLayer : ColorIndex = d.ColorIndex : LineWeight = d.LineWeight
            If Db Is Nothing Then Db = d.Db
            TransformBy(blockTransform)
        End Sub
    End Class

    Public Class MText
        Inherits Entity
        Friend mStyle As String = "Standard"
        Public Property Contents As String = ""
        Public Property Location As Point3d
        Public Property TextHeight As Double = 2.5
        Public Property Rotation As Double

        Public Property TextStyleId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, Db.ST.Find(mStyle))
            End Get
            Set(value As ObjectId)
                mStyle = RecName(value)
            End Set
        End Property

        ' Contents without format codes; paragraph breaks become CR LF.
        Public ReadOnly Property Text As String
            Get
                Return Regex.Replace(Contents, "\\[ACcFfHhQqTtWp][^;]*;|\\S([^;]*);|\\[LlOoKkP~\\{}]|[{}]", AddressOf Plain)
            End Get
        End Property

        Private Shared Function Plain(m As Match) As String
            If m.Groups(1).Success Then Return m.Groups(1).Value
            Select Case m.Value
                Case "\P" : Return vbCrLf
                Case "\~" : Return " "
                Case "\\", "\{", "\}" : Return m.Value.Substring(1)
            End Select
            Return ""
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim lines As String() = Text.Split({vbCrLf, vbLf}, StringSplitOptions.None)
                Dim n As Integer = lines.Max(Function(s) s.Length)
                If n = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Dim h As Double = TextHeight * (1 + (lines.Length - 1) * 1.667)
                Return Rect(Location + New Vector3d(Math.Sin(Rotation) * h, -Math.Cos(Rotation) * h, 0), Rotation, CharWidth * TextHeight * n, h)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim u As Vector3d = New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform)
            Dim v As Vector3d = New Vector3d(-Math.Sin(Rotation), Math.Cos(Rotation), 0).TransformBy(transform)
            Location = Location.TransformBy(transform) : Rotation = Ang(u) : TextHeight *= v.Length
        End Sub
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Owner As BlockReference
        Friend ReadOnly List As New List(Of AttributeReference)

        Friend Sub New(owner As BlockReference)
            Me.Owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return List.Where(Function(a) Not a.IsErased).Count
            End Get
        End Property

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            List.Add(attribute)
            If Owner.H <> 0 Then Owner.Db.Adopt(attribute)
            Return attribute.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return List.Where(Function(a) Not a.IsErased).Select(Function(a) a.ObjectId).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend mBlock As String
        Friend mAtts As AttributeCollection
        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Rotation As Double

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            mBlock = RecName(blockTableRecord)
            mAtts = New AttributeCollection(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mBlock
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return mAtts
            End Get
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return Definition.ObjectId
            End Get
        End Property

        ' The last definition of that name, even if erased (as the host's id link would still reach it).
        Friend Function Definition() As Global.Teigha.DatabaseServices.BlockTableRecord
            Return DirectCast(Db.BT.Recs.Last(Function(r) String.Equals(r.Name, mBlock, StringComparison.OrdinalIgnoreCase)), Global.Teigha.DatabaseServices.BlockTableRecord)
        End Function

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return Matrix3d.Displacement(Position - Point3d.Origin) * Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) * Matrix3d.Diag(ScaleFactors.X, ScaleFactors.Y, ScaleFactors.Z)
            End Get
        End Property

        ' Transformed, non-resident copies of the definition's entities (without its attribute definitions).
        Public Sub Explode(entitySet As DBObjectCollection)
            For Each e As Entity In Definition.Live
                If Not TypeOf e Is AttributeDefinition Then
                    Dim c As Entity = DirectCast(e.Copy(), Entity)
                    c.TransformBy(BlockTransform)
                    entitySet.Add(c)
                End If
            Next
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As New List(Of Point3d)
                For Each e As Entity In Definition.Live
                    If Not TypeOf e Is AttributeDefinition Then AddExtents(e, BlockTransform, pts)
                Next
                For Each a As AttributeReference In mAtts.List
                    If Not a.IsErased AndAlso Not a.Invisible Then AddExtents(a, Nothing, pts)
                Next
                If pts.Count = 0 Then Throw New InvalidOperationException("eInvalidExtents")
                Return Extents3d.Bound(pts)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim n As Matrix3d = transform * BlockTransform
            Dim x As Vector3d = New Vector3d(1, 0, 0).TransformBy(n), y As Vector3d = New Vector3d(0, 1, 0).TransformBy(n), z As Vector3d = New Vector3d(0, 0, 1).TransformBy(n)
            Position = Point3d.Origin.TransformBy(n) : Rotation = Ang(x) : ScaleFactors = New Scale3d(x.Length, y.Length, z.Length)
            For Each a As AttributeReference In mAtts.List
                a.TransformBy(transform)
            Next
        End Sub

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each a As AttributeReference In mAtts.List
                a.Erase(erasing)
            Next
        End Sub

        Friend Overrides Function Copy() As DBObject
            Dim c As BlockReference = DirectCast(MyBase.Copy(), BlockReference)
            c.mAtts = New AttributeCollection(c)
            For Each a As AttributeReference In mAtts.List
                If Not a.IsErased Then c.mAtts.List.Add(DirectCast(a.Copy(), AttributeReference))
            Next
            Return c
        End Function
    End Class

    ' A dimension style carries only its name here: SetDimstyleData sets the dimension's own values back to the
    ' defaults (Dimscale 1, Dimlfac 1, Dimtmove 0).
    Public MustInherit Class Dimension
        Inherits Entity
        Friend mStyle As String = "Standard"
        Friend mBlock As String = ""
        Public Property Dimscale As Double = 1
        Public Property Dimlfac As Double = 1
        Public Property Dimtmove As Integer
        Public Property TextPosition As Point3d

        Friend MustOverride ReadOnly Property Measurement As Double
        Friend MustOverride ReadOnly Property TextRotation As Double

        Public ReadOnly Property DimensionStyleName As String
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property DimBlockId As ObjectId
            Get
                Return If(Db Is Nothing, ObjectId.Null, Db.BT.Find(mBlock))
            End Get
        End Property

        Public Sub SetDimstyleData(styleData As DimStyleTableRecord)
            mStyle = styleData.Name : Dimscale = 1 : Dimlfac = 1 : Dimtmove = 0
        End Sub

        ' (Re)builds the anonymous block "*D<n>" holding the measured length x Dimlfac as MText at TextPosition.
        Public Sub GenerateLayout()
            If H = 0 Then Return
            Dim blk As BlockTableRecord = TryCast(Db.BT.Rec(mBlock), BlockTableRecord)
            If blk Is Nothing Then
                Do
                    Db.NextDim += 1
                Loop While Db.BT.Has("*D" & Db.NextDim)
                blk = New BlockTableRecord With {.Name = "*D" & Db.NextDim}
                Db.BT.Add(blk)
                mBlock = blk.Name
            End If
            blk.Clear()
            ' Only the measurement text is generated: no dimension line, extension lines or
            ' arrowheads, which the host's dimension block also contains.
            blk.AppendEntity(New MText With {.Contents = (Measurement * Dimlfac).ToString("0.####", CultureInfo.InvariantCulture),
                                             .Location = TextPosition, .TextHeight = 2.5 * Dimscale, .Rotation = TextRotation})
        End Sub
    End Class

    Public Class RotatedDimension
        Inherits Dimension
        Public Property XLine1Point As Point3d
        Public Property XLine2Point As Point3d
        Public Property DimLinePoint As Point3d
        Public Property Rotation As Double

        Friend Overrides ReadOnly Property Measurement As Double
            Get
                Dim d As Vector3d = XLine2Point - XLine1Point
                Return Math.Abs(d.X * Math.Cos(Rotation) + d.Y * Math.Sin(Rotation))
            End Get
        End Property

        Friend Overrides ReadOnly Property TextRotation As Double
            Get
                Return Rotation
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Bound({XLine1Point, XLine2Point, DimLinePoint, TextPosition})
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            XLine1Point = XLine1Point.TransformBy(transform) : XLine2Point = XLine2Point.TransformBy(transform)
            DimLinePoint = DimLinePoint.TransformBy(transform) : TextPosition = TextPosition.TransformBy(transform)
            Rotation = Ang(New Vector3d(Math.Cos(Rotation), Math.Sin(Rotation), 0).TransformBy(transform))
            GenerateLayout()
        End Sub
    End Class

End Namespace

Namespace Teigha.Colors

    ''' <summary>
    ''' Only three colour methods are defined; the host's enum also has ByColor, ByPen, Foreground
    ''' and None, so a true-colour value cannot be expressed in this stub.
    ''' </summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    Public NotInheritable Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short

        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method : ColorIndex = index
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(method, If(method = ColorMethod.ByLayer, 256S, If(method = ColorMethod.ByBlock, 0S, index)))
        End Function
    End Class

End Namespace
