' Fixed settings for PDSImport: query templates for MDB and SQLite sources, two table names, a
' spreadsheet name pattern, drawing block paths, text-to-attribute distance limits and a shared
' symbol directory.
Imports System.Data.SQLite

Imports Microsoft.Win32

Partial Public Class PDSImport

    ''' <summary>
    ''' The filter compares against the upper-cased file name column, so the value put in for
    ''' %FILTERVALUE% must itself be upper case to match.
    ''' </summary>
    Const SqlString_MDB As String = "SELECT * FROM %TABNAME% WHERE ucase(AcadMapping_FileName) = '%FILTERVALUE%' ORDER BY SortChar"
    Const SqlString_SQLITE As String = "SELECT * FROM %TABNAME% WHERE upper(AcadMapping_FileName) = '%FILTERVALUE%' ORDER BY SortChar"
    Const SqlTblName_Import As String = "T_Import"
    Const SqlTblName_Scripts As String = "T_Scripts"
    Const SqlTblCount As Integer = 2

    ''' <summary>
    ''' Each "?" wildcard stands for exactly one character.
    ''' </summary>
    Const XLSConfigSearchStr As String = "AcadMapping_??.xls"

    Const OutputMessagesAnyway As Boolean = True

    Const SymbName_TitleVerweis  As String = "TITLE_and_BORDERS\sk-edms_zug-zeichn_block.dwg"
    Const DrawAenderungsbloeckeAnyway As Boolean = True

    Const TextToAtt_MaxDistX As Double = 25
    Const TextToAtt_MaxDistY As Double = 3

    Const EDMSText_BlockName As String = "ELVONIA_X_EDMSText.dwg"

    Public Shared SymbolDirectory As String = ""

End Class
