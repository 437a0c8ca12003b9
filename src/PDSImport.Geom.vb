Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools

Partial Public Class PDSImport

    ''' <summary>
    ''' Model-space extents as {minX, minY, maxX, maxY}, the order of getBorderCoords; all 0 when
    ''' nothing has extents. The flag changes nothing here (its one caller passes False).
    ''' </summary>
    Private Shared Function getExtents(ByRef AcadDocDB As Database, ByVal UpdateExt As Boolean) As Double()
        Dim objReturn() As Double = {0, 0, 0, 0}
        Dim TrAct As Transaction = Nothing
        Try
            TrAct = AcadDocDB.TransactionManager.StartTransaction()
            Dim objFound As Boolean = False
            For Each objID As ObjectId In getModelSpace(TrAct, AcadDocDB, OpenMode.ForRead)
                Dim ext1 As Point3d
                Dim ext2 As Point3d
                If objID.IsValid AndAlso Not objID.IsErased AndAlso getObjectExtents(getObjectByObjectID(TrAct, objID, OpenMode.ForRead), ext1, ext2) Then
                    If Not objFound Then objReturn = {ext1.X, ext1.Y, ext2.X, ext2.Y}
                    objFound = True
                    objReturn = {Math.Min(objReturn(0), ext1.X), Math.Min(objReturn(1), ext1.Y), Math.Max(objReturn(2), ext2.X), Math.Max(objReturn(3), ext2.Y)}
                End If
            Next
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error getting extents of model-space", "TORTERIO.Beltanor.PDSExchange.PDSImport.getExtents", ex)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' SmartSketch 3D object ids (upper-cased, the first one kept) with layer and extents centre.
    ''' </summary>
    Friend Class S3DIDitem
        Friend Shared S3DItems As New SortedList(Of String, S3DIDitem)
        Friend LayerName As String
        Friend midPnt As Point3d

        Friend Shared Sub clearItems()
            S3DItems.Clear()
        End Sub

        Friend Shared Sub addItem(ByVal ID As String, ByVal LayerName As String, ByVal Ext As Extents3d)
            If Not S3DItems.ContainsKey(ID.ToUpper) Then
                S3DItems.Add(ID.ToUpper, New S3DIDitem With {.LayerName = LayerName, .midPnt = New Point3d((Ext.MinPoint.X + Ext.MaxPoint.X) / 2, (Ext.MinPoint.Y + Ext.MaxPoint.Y) / 2, (Ext.MinPoint.Z + Ext.MaxPoint.Z) / 2)})
            End If
        End Sub

        Friend Shared Function count() As Integer
            Return S3DItems.Count
        End Function
    End Class

    ''' <summary>
    ''' A text or an attribute with the centre of its extents, for getBlockAttributesFromText2.
    ''' </summary>
    Friend Class TextObj
        Friend ObjID As ObjectId
        Friend TextContent As String
        Friend isValid As Boolean
        Private pCenter As Point3d

        Friend Sub New(ByVal Txt As DBText)
            ObjID = Txt.ObjectId
            TextContent = Txt.TextString.Trim
            isValid = Txt.Rotation = 0 AndAlso TextContent.Length > 0
            pCenter = getCenter(Txt, Txt.Position)
        End Sub

        Friend Sub New(ByVal Txt As MText)
            ObjID = Txt.ObjectId
            TextContent = Txt.Contents
            isValid = Txt.Rotation = 0 AndAlso Txt.Text.Trim.Length > 0
            pCenter = getCenter(Txt, Txt.Location)
        End Sub

        ''' <summary>
        ''' An attribute that already holds text is valid only with Overwrite. An empty one has no
        ''' extents; its position stands for the centre.
        ''' </summary>
        Friend Sub New(ByVal Att As AttributeReference, ByVal Overwrite As Boolean)
            ObjID = Att.ObjectId
            TextContent = Att.TextString
            isValid = Att.TextString.Trim.Length = 0 OrElse Overwrite
            pCenter = getCenter(Att, Att.Position)
        End Sub

        Private Shared Function getCenter(ByVal Ent As Entity, ByVal NoExtPnt As Point3d) As Point3d
            Dim ext1 As Point3d
            Dim ext2 As Point3d
            If Not getObjectExtents(Ent, ext1, ext2) Then Return NoExtPnt
            Return New Point3d((ext1.X + ext2.X) / 2, (ext1.Y + ext2.Y) / 2, 0)
        End Function

        ''' <summary>
        ''' {|dx|, |dy|, distance} between the two centres.
        ''' </summary>
        Friend Function getDist(ByVal Other As TextObj) As Double()
            Return {Math.Abs(Other.pCenter.X - pCenter.X), Math.Abs(Other.pCenter.Y - pCenter.Y), pCenter.DistanceTo(Other.pCenter)}
        End Function
    End Class

End Class
