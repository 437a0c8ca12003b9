Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Partial Public Class PDSImport

    ''' <summary>
    ''' Attribute values of one revision-row block (as setAenderungBlrefs writes them).
    ''' </summary>
    Friend Class doSave_AenderungAttributes
        Friend pAendIndex As String
        Friend pAenderung As String
        Friend pDate As String
        Friend pBearbeiter As String
        Friend pPruef As String
        ''' <summary>
        ''' Only the block's ObjectId is kept, so saveValues can reopen the block for write in
        ''' whatever transaction it is later given.
        ''' </summary>
        Private pBlockRefID As ObjectId

        Friend Sub New(ByRef TrAct As Transaction, ByRef BlRef As BlockReference)
            pBlockRefID = BlRef.ObjectId
            ' Only the index is trimmed, because it serves as Key and is converted with CInt in
            ' getFirstIndex and getLastIndex. A value that CInt cannot convert makes those methods
            ' throw.
            pAendIndex = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "AENR").Trim
            pAenderung = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "AEND-TEXT")
            pDate = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "DAT")
            pBearbeiter = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "GEZ")
            pPruef = BlockRefGetAttValue(TrAct, BlRef.AttributeCollection, "GEPR")
        End Sub

        Friend ReadOnly Property Key As String
            Get
                Return pAendIndex
            End Get
        End Property

        ''' <summary>
        ''' Lowest revision index in the collection. For example, indices "2", "5" and "3" give 2.
        ''' An empty collection returns Integer.MaxValue. Every item must be a
        ''' doSave_AenderungAttributes, or the For Each cast throws.
        ''' </summary>
        Friend Shared Function getFirstIndex(ByVal AenderungColl As Collection) As Integer
            Dim objReturn As Integer = Integer.MaxValue
            For Each objItem As doSave_AenderungAttributes In AenderungColl
                objReturn = Math.Min(objReturn, CInt(objItem.pAendIndex))
            Next
            Return objReturn
        End Function

        ''' <summary>
        ''' Highest revision index. With "2", "5" and "3" this gives 5. An empty collection returns
        ''' -1, so a caller adding 1 gets 0.
        ''' </summary>
        Friend Shared Function getLastIndex(ByVal AenderungColl As Collection) As Integer
            Dim objReturn As Integer = -1
            For Each objItem As doSave_AenderungAttributes In AenderungColl
                objReturn = Math.Max(objReturn, CInt(objItem.pAendIndex))
            Next
            Return objReturn
        End Function

        ''' <summary>
        ''' Writes the row into the block. The fields keep the values read, because
        ''' doSave_createNextRevision copies them on into the next row afterwards.
        ''' </summary>
        Friend Sub saveValues(ByRef TrAct As Transaction, ByVal AendIndex As String, ByVal Aenderung As String, ByVal AendDate As String, ByVal Bearbeiter As String, ByVal Pruef As String)
            ' The block is reopened through the stored id in the caller's transaction. The writes
            ' therefore take effect only when that transaction is committed.
            Dim objBlockRef As BlockReference = getObjectByObjectID(TrAct, pBlockRefID, OpenMode.ForWrite)
            Call BlockRefSetAttValue(TrAct, objBlockRef.AttributeCollection, "AENR", AendIndex)
            Call BlockRefSetAttValue(TrAct, objBlockRef.AttributeCollection, "AEND-TEXT", Aenderung, True)
            Call BlockRefSetAttValue(TrAct, objBlockRef.AttributeCollection, "DAT", AendDate)
            Call BlockRefSetAttValue(TrAct, objBlockRef.AttributeCollection, "GEZ", Bearbeiter)
            Call BlockRefSetAttValue(TrAct, objBlockRef.AttributeCollection, "GEPR", Pruef)
            ' This is called once, after all five values are written, so it sees the final texts.
            Call BlockRefUpdateAttPositions(TrAct, objBlockRef)
        End Sub
    End Class

End Class
