' Stand-in for the CAD host's .NET API (symbol tables of Teigha.DatabaseServices): records found by name without regard
' to case; enumerating a table or block gives the ids of its records or entities that are not erased.
Namespace Teigha.DatabaseServices

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly Recs As New List(Of SymbolTableRecord)

        Friend Function Live() As List(Of SymbolTableRecord)
            Return Recs.Where(Function(r) Not r.IsErased).ToList
        End Function

        Friend Function Rec(name As String) As SymbolTableRecord
            Return Recs.FirstOrDefault(Function(r) Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function Find(name As String) As ObjectId
            Dim r As SymbolTableRecord = Rec(name)
            Return If(r Is Nothing, ObjectId.Null, r.ObjectId)
        End Function

        Public Function Has(key As String) As Boolean
            Return Rec(key) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                ' A missing name throws KeyNotFoundException in this stub, whereas the host throws
                ' its own runtime exception with the status eKeyNotFound.
                If Not Has(key) Then Throw New KeyNotFoundException("eKeyNotFound: " & key)
                Return Find(key)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the host, this stub does not require the table to be opened for write, and a
        ''' duplicate name throws ArgumentException here rather than the host's runtime exception.
        ''' </summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Has(value.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & value.Name)
            Recs.Add(value)
            Return Db.Register(value)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.Select(Function(r) r.ObjectId).GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        ' A layer is used when an entity of any block (or an attribute) is on it; "0" (the current layer) always is.
        Public Sub GenerateUsageData()
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"0"}
            For Each b As BlockTableRecord In Db.BT.Live
                For Each e As Entity In b.Live
                    used.Add(e.Layer)
                    If TypeOf e Is BlockReference Then used.UnionWith(DirectCast(e, BlockReference).mAtts.List.Where(Function(a) Not a.IsErased).Select(Function(a) a.Layer))
                Next
            Next
            For Each r As LayerTableRecord In Recs
                r.mUsed = used.Contains(r.Name)
            Next
        End Sub
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend mUsed As Boolean
        Public Property Color As Global.Teigha.Colors.Color = Global.Teigha.Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Public Property IsFrozen As Boolean

        Public ReadOnly Property IsUsed As Boolean
            Get
                Return mUsed
            End Get
        End Property
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Shared ReadOnly Property ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly Property PaperSpace As String = "*Paper_Space"
        Friend ReadOnly Ents As New List(Of Entity)
        Friend mBegin As BlockBegin, mEnd As BlockEnd
        ''' <summary>
        ''' These three flags are always False in this stub and cannot be set, whereas the host
        ''' reports them from the block's definition.
        ''' </summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
        Public ReadOnly Property IsFromOverlayReference As Boolean
        Public ReadOnly Property IsAProxy As Boolean

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name.Equals(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse Name.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property BlockBeginId As ObjectId
            Get
                Return mBegin.ObjectId
            End Get
        End Property

        Public ReadOnly Property BlockEndId As ObjectId
            Get
                Return mEnd.ObjectId
            End Get
        End Property

        Friend Function Live() As List(Of Entity)
            Return Ents.Where(Function(e) Not e.IsErased).ToList
        End Function

        Public Function AppendEntity(entity As Entity) As ObjectId
            Ents.Add(entity)
            Return Db.Adopt(entity)
        End Function

        Friend Sub AppendCopies(entities As IEnumerable(Of Entity))
            For Each e As Entity In entities.ToList
                AppendEntity(DirectCast(e.Copy(), Entity))
            Next
        End Sub

        ' Erases all entities (to redefine the block).
        Friend Sub Clear()
            For Each e As Entity In Ents
                e.Erase()
            Next
            Ents.Clear()
        End Sub

        ''' <summary>
        ''' This stub ignores both arguments and matches references by block name across all live
        ''' blocks, whereas the host uses directOnly to decide whether nested references are
        ''' included.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each b As BlockTableRecord In Db.BT.Live
                For Each e As Entity In b.Live
                    If TypeOf e Is BlockReference AndAlso String.Equals(DirectCast(e, BlockReference).Name, Name, StringComparison.OrdinalIgnoreCase) Then ids.Add(e.ObjectId)
                Next
            Next
            Return ids
        End Function

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each e As Entity In Ents
                e.Erase(erasing)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.Select(Function(e) e.ObjectId).GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
