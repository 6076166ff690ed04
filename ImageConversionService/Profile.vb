' Holds process-wide settings as public shared fields with built-in defaults that any code can
' read or overwrite. dDocuments reads _CustomSelectStatementForQry: when it is empty, GetDocuments
' uses its fixed query, and GetDocuments(ids) needs an {EXCLUDE} token in the text.
Imports System.Collections.Specialized

Public Class Profile

    Public Shared _CustomSelectStatementForQry As String = String.Empty
    Public Shared _PrioritySetHigh As Boolean = False
    Public Shared _DebugDeleteLogAfterMinutes As Integer = 5
    Public Shared _CPU_CoresToUse As Integer = 4
    Public Shared _convertWordInSeperateThread As Boolean = True
    Public Shared _tempFolder As String

    Public Shared _UseStoreProcedureForNaming As Boolean = True
    ''' <summary>
    ''' Default stored procedure name. ModifyFileOutputPath takes the name as an argument rather
    ''' than reading this field.
    ''' </summary>
    Public Shared _UseStoreProcedureForName As String = "SetImagePath"

    Public Shared _FENRIZA_Test_Only_DeleteTifAfterTestCycle As Boolean = False
    Public Shared _FENRIZA_TestOnly_SleepSeconds_DbUpdate As Integer = 0
    Public Shared _FENRIZA_Test_Tifs_To_Delete As New StringCollection()
    Public Shared _pdtToTiffEngine As String = String.Empty
    Public Shared _UseAsposeNotMsWordToConvert_Docf_to_Pdf As Boolean = False
    Public Shared _UseAsposeNotAbcPdfToConvert_PDF_to_Tif As Boolean = False
    Public Shared _UseAcrobatToConvert_PDF_to_Tif As Boolean = False
    Public Shared _FileNamingRules As String = "Standard"
    Public Shared _IncreasePdfContrast As Boolean = False
    Public Shared _ColorBitsPerChannel As Integer = 1
    Public Shared _StopProcess As Boolean = False
    Public Shared _MarkCorruptFileWith_ErrCorrupt As Boolean = False
    Public Shared _OCRTiff As Boolean = False
End Class
