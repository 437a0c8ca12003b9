Imports System.Data.SQLite
Imports TORTERIO.TORTERIOTools

Partial Public Class PDSImport

    ''' <summary>
    ''' Reads T_Import and T_Scripts of the config database for this mapping file. Nothing on error.
    ''' </summary>
    Friend Shared Function getCfgData_SQLITE(ByVal DBConfigFileName As String, ByVal XLSConfig_Filename As String, ByVal ImportType As String) As DataSet
        ' Nothing is also the result when the connection cannot even be constructed, because the
        ' Catch resets it after logging.
        Dim objReturn As DataSet = Nothing
        Dim objConn As SQLiteConnection = Nothing
        Try
            objConn = New SQLiteConnection("Data Source=" & DBConfigFileName)
            objReturn = getCfgData(objConn, New SQLiteDataAdapter, SqlString_SQLITE, XLSConfig_Filename)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error reading config-data from '" & DBConfigFileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.getCfgData_SQLITE", ex)
            objReturn = Nothing
        Finally
            ' Close runs in Finally even when getCfgData threw after opening, so the config file
            ' is released on every path; getCfgData itself never closes the connection.
            If objConn IsNot Nothing Then
                objConn.Close()
                objConn = Nothing
            End If
        End Try
        Return objReturn
    End Function

    Friend Shared Function getCfgData_MDB(ByVal DBConfigFileName As String, ByVal XLSConfig_Filename As String, ByVal ImportType As String) As DataSet
        Dim objReturn As DataSet = Nothing
        Dim objConn As Common.DbConnection = Nothing
        Try
            ' Through the factory: where OleDb is missing (Mono), GetFactory throws, while a
            ' constructed OleDbConnection there would end the process in its finalizer.
            Dim objFactory As Common.DbProviderFactory = Common.DbProviderFactories.GetFactory("System.Data.OleDb")
            objConn = objFactory.CreateConnection()
            ' The ACE OLE DB provider must be installed for Access files; if it is absent, the
            ' failure is caught and logged like any other read error.
            objConn.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & DBConfigFileName
            objReturn = getCfgData(objConn, objFactory.CreateDataAdapter(), SqlString_MDB, XLSConfig_Filename)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error reading config-data from '" & DBConfigFileName & "'", "TORTERIO.Beltanor.PDSExchange.PDSImport.getCfgData_MDB", ex)
            objReturn = Nothing
        Finally
            If objConn IsNot Nothing Then
                objConn.Close()
                objConn = Nothing
            End If
        End Try
        Return objReturn
    End Function

    ''' <summary>
    ''' Fills one DataTable per configured table into a single DataSet, each named after its source
    ''' table, so callers can look up T_Import and T_Scripts by name. Exceptions are not caught
    ''' here; they reach the public wrapper, which logs them and returns Nothing.
    ''' </summary>
    Private Shared Function getCfgData(ByVal Conn As Common.DbConnection, ByVal Adapter As Common.DbDataAdapter, ByVal SqlString As String, ByVal XLSConfig_Filename As String) As DataSet
        Dim objReturn As New DataSet
        Dim objTblNames() As String = {SqlTblName_Import, SqlTblName_Scripts}
        Conn.Open()
        ' SqlTblCount must match the length of objTblNames, or the loop either skips a table or
        ' indexes past the array.
        For i As Integer = 0 To SqlTblCount - 1
            Adapter.SelectCommand = Conn.CreateCommand()
            ' The file name is upper-cased to match the upper-cased column. For example,
            ' AcadMapping_01.xls becomes ACADMAPPING_01.XLS.
            Adapter.SelectCommand.CommandText = SqlString.Replace("%TABNAME%", objTblNames(i)).Replace("%FILTERVALUE%", XLSConfig_Filename.ToUpper)
            Adapter.Fill(objReturn, objTblNames(i))
        Next
        Return objReturn
    End Function

    ''' <summary>
    ''' The Script lines of the T_Scripts rows for this import type and phase, in table order.
    ''' </summary>
    Friend Shared Function getCfgScripts(ByVal ScrTable As DataTable, ByVal beforeGeomConversion As Boolean, ByVal ImportType As String) As String
        Dim objLines As New List(Of String)
        If ScrTable IsNot Nothing Then
            For Each objRow As DataRow In ScrTable.Rows
                ' The import type is compared without regard to case. A DBNull in ImportType,
                ' BeforeGeomConversion or Script makes CStr or CBool throw.
                If CStr(objRow("ImportType")).ToUpper = ImportType.ToUpper AndAlso CBool(objRow("BeforeGeomConversion")) = beforeGeomConversion Then
                    objLines.Add(CStr(objRow("Script")))
                End If
            Next
        End If
        ' With no matching rows, or no table, the result is an empty string. doScripts treats that
        ' as nothing to send and adds the final newline itself.
        Return String.Join(vbNewLine, objLines)
    End Function

End Class
