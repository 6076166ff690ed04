' Holds one document's record: where its current and original files live, optional in-memory bytes
' for each, sequencing and format flags, and per-run status messages. DocumentFullPath and
' OriginalDocumentFullPath build file paths from a share and a relative path. GetDocumentBytes
' returns the in-memory bytes if present and otherwise reads the file at DocumentFullPath. CopyTo
' copies every writable property onto another instance by reflection. Serialize produces JSON
' without the JsonIgnore properties, so image bytes, audit fields and status messages never appear
' in it. cDocuments adds nothing to List(Of cDocument).
Imports System.IO
Imports ImageConversionService.Common
Imports Newtonsoft.Json
Imports FENRIZA
Namespace Common
Public Class cDocuments
	Inherits List(Of cDocument)
End Class
Public Class cDocument
    Private _documentID As Integer
    Private _sourceTableName As String = String.Empty
    Private _sourceTableID As Integer
    Private _documentShare As String = String.Empty
    Private _documentPath As String = String.Empty
    Private _documentExtension As String = String.Empty
    ''' <summary>
    ''' When this is Nothing, GetDocumentBytes reads the bytes from DocumentFullPath instead.
    ''' </summary>
    Private _documentImage As Byte()
    Private _documentSequence As Integer
    Private _pageSequence As Integer
    Private _originalDocumentShare As String = String.Empty
    Private _originalDocumentPath As String = String.Empty
    Private _originalDocumentExtension As String = String.Empty
    Private _originalDocumentImage As Byte()
    Private _eRecordID As Integer
    Private _createByUserID As Integer
    Private _createDate As Date
    Private _modifyByUserID As Integer
    Private _modifyDate As Date
    ''' <summary>
    ''' These three fields hold per-run status; their properties are JsonIgnore'd, so Serialize
    ''' leaves them out.
    ''' </summary>
    Private _LockedMessage As String
    Private _SizeAtDiskMessage As String
    Private _ProcessingError As Boolean

    Private _Conformance As String
    Private _HidePage As Boolean
    Private _OCRed As Boolean

    Private _IsCitation As Boolean
    Private _IsPDF As Boolean
    <JsonIgnore()>
    Public Property LockedMessage As String
        Get
            Return _LockedMessage
        End Get
        Set(value As String)
            _LockedMessage = value
        End Set
    End Property
    <JsonIgnore()>
    Public Property SizeAtDiskMessage As String
        Get
            Return _SizeAtDiskMessage
        End Get
        Set(value As String)
            _SizeAtDiskMessage = value
        End Set
    End Property
    <JsonIgnore()>
    Public Property ProcessingError As Boolean
        Get
            Return _ProcessingError
        End Get
        Set(value As Boolean)
            _ProcessingError = value
        End Set
    End Property
    Public Property DocumentID As Integer
        Get
            Return _documentID
        End Get
        Set(value As Integer)
            _documentID = value
        End Set
    End Property
    Public Property SourceTableName As String
        Get
            Return _sourceTableName
        End Get
        Set(value As String)
            _sourceTableName = value
        End Set
    End Property
    Public Property SourceTableID As Integer
        Get
            Return _sourceTableID
        End Get
        Set(value As Integer)
            _sourceTableID = value
        End Set
    End Property
    Public Property DocumentShare As String
        Get
            Return _documentShare
        End Get
        Set(value As String)
            _documentShare = value
        End Set
    End Property
    Public Property DocumentPath As String
        Get
            Return _documentPath
        End Get
        Set(value As String)
            _documentPath = value
        End Set
    End Property
    <JsonIgnore()>
    Public ReadOnly Property DocumentFullPath As String
        Get
            ' Trailing backslashes are trimmed from the share and leading ones from the relative
            ' path because Path.Combine returns the second argument alone when it is rooted. For
            ' example, share "\\host\docs\" and path "\scans\a.pdf" become "\\host\docs" and
            ' "scans\a.pdf", giving "\\host\docs\scans\a.pdf". An empty share yields just the
            ' relative path. A share or path set to Nothing throws here, because EndsWith and
            ' StartsWith are called on it.
            Dim share As String = DocumentShare
            While share.EndsWith("\")
                share = share.Substring(0, share.Length - 1)
            End While
            Dim relativePath As String = DocumentPath
            While relativePath.StartsWith("\")
                relativePath = relativePath.Substring(1)
            End While
            Return Path.Combine(share, relativePath)
        End Get
    End Property
    <JsonIgnore()>
    Public ReadOnly Property OriginalDocumentFullPath As String
        Get
            ' Same trimming and combining as DocumentFullPath, applied to the original file's
            ' share and path.
            Dim share As String = OriginalDocumentShare
            While share.EndsWith("\")
                share = share.Substring(0, share.Length - 1)
            End While
            Dim relativePath As String = OriginalDocumentPath
            While relativePath.StartsWith("\")
                relativePath = relativePath.Substring(1)
            End While
            Return Path.Combine(share, relativePath)
        End Get
    End Property
    Public Property Conformance As String
        Get
            Return _Conformance
        End Get
        Set(value As String)
            _Conformance = value
        End Set
    End Property
    Public Property HidePage As Boolean
        Get
            Return _HidePage
        End Get
        Set(value As Boolean)
            _HidePage = value
        End Set
    End Property
    <JsonIgnore()>
    Public ReadOnly Property IsPDFA As Boolean
        Get
            ' The comparison ignores case under the current culture, so "pdfa" and "PdfA" both
            ' count. A Nothing Conformance gives False.
            Return "PDFA".Equals(Conformance, StringComparison.CurrentCultureIgnoreCase)
        End Get
    End Property
    Public Property OCRed As Boolean
        Get
            Return _OCRed
        End Get
        Set(value As Boolean)
            _OCRed = value
        End Set
    End Property
    Public Property DocumentExtension As String
        Get
            Return _documentExtension
        End Get
        Set(value As String)
            _documentExtension = value
        End Set
    End Property
    ''' <summary>
    ''' Excluded from JSON so Serialize never carries raw file bytes.
    ''' </summary>
    <JsonIgnore()>
    Public Property DocumentImage As Byte()
        Get
            Return _documentImage
        End Get
        Set(value As Byte())
            _documentImage = value
        End Set
    End Property
    Public Property DocumentSequence As Integer
        Get
            Return _documentSequence
        End Get
        Set(value As Integer)
            _documentSequence = value
        End Set
    End Property
    Public Property PageSequence As Integer
        Get
            Return _pageSequence
        End Get
        Set(value As Integer)
            _pageSequence = value
        End Set
    End Property
    Public Property OriginalDocumentShare As String
        Get
            Return _originalDocumentShare
        End Get
        Set(value As String)
            _originalDocumentShare = value
        End Set
    End Property
    Public Property OriginalDocumentPath As String
        Get
            Return _originalDocumentPath
        End Get
        Set(value As String)
            _originalDocumentPath = value
        End Set
    End Property
    Public Property OriginalDocumentExtension As String
        Get
            Return _originalDocumentExtension
        End Get
        Set(value As String)
            _originalDocumentExtension = value
        End Set
    End Property
    ''' <summary>
    ''' Also excluded from JSON, like DocumentImage.
    ''' </summary>
    <JsonIgnore()>
    Public Property OriginalDocumentImage As Byte()
        Get
            Return _originalDocumentImage
        End Get
        Set(value As Byte())
            _originalDocumentImage = value
        End Set
    End Property
    Public Property eRecordID As Integer
        Get
            Return _eRecordID
        End Get
        Set(value As Integer)
            _eRecordID = value
        End Set
    End Property
    Public Property IsCitation As Boolean
        Get
            Return _IsCitation
        End Get
        Set(value As Boolean)
            _IsCitation = value
        End Set
    End Property
    Public Property IsPDF As Boolean
        Get
            Return _IsPDF
        End Get
        Set(value As Boolean)
            _IsPDF = value
        End Set
    End Property
    ''' <summary>
    ''' The create and modify audit properties below are all JsonIgnore'd and are left out of
    ''' Serialize output.
    ''' </summary>
    <JsonIgnore()>
    Public Property CreateByUserID As Integer
        Get
            Return _createByUserID
        End Get
        Set(value As Integer)
            _createByUserID = value
        End Set
    End Property
    <JsonIgnore()>
    Public Property CreateDate As Date
        Get
            Return _createDate
        End Get
        Set(value As Date)
            _createDate = value
        End Set
    End Property
    <JsonIgnore()>
    Public Property ModifyByUserID As Integer
        Get
            Return _modifyByUserID
        End Get
        Set(value As Integer)
            _modifyByUserID = value
        End Set
    End Property
    <JsonIgnore()>
    Public Property ModifyDate As Date
        Get
            Return _modifyDate
        End Get
        Set(value As Date)
            _modifyDate = value
        End Set
    End Property
    ''' <summary>
    ''' err is written only when reading the file throws; it then holds the full exception text and
    ''' the result is Nothing. On success err is left unchanged, so callers should clear it
    ''' beforehand if they test it. Bytes read from disk are not stored in DocumentImage, so each
    ''' call without an in-memory image reads the file again.
    ''' </summary>
    Public Function GetDocumentBytes(ByRef err As String) As Byte()
        If DocumentImage Is Nothing Then
            Try
                Return ByteArray.FromFile(DocumentFullPath)
            Catch ex As Exception
                err = ex.ToString
                Return Nothing
            End Try

        End If
        Return DocumentImage
    End Function
#Region "Clone Methods"
    ''' <summary>
    ''' Copies all public properties that have a setter, including the JsonIgnore ones. The
    ''' read-only full-path and IsPDFA properties are skipped, but they are derived from copied
    ''' values. Byte arrays are assigned by reference, so both instances share the same image arrays
    ''' afterwards. The property list comes from the runtime type of Me, so the target must have
    ''' every one of those properties.
    ''' </summary>
    Public Overloads Sub CopyTo(ByVal document As cDocument)
        SetProperties(Me.GetType.GetProperties().Where(Function(p) p.CanWrite).ToArray, Me, document)
    End Sub
    ''' <summary>
    ''' Does nothing when fields is Nothing. The Nothing index arguments mean only non-indexed
    ''' properties are expected. Values are read from fromRecord and written to toRecord one
    ''' property at a time, in array order.
    ''' </summary>
    Private Sub SetProperties(ByVal fields As System.Reflection.PropertyInfo(), ByVal fromRecord As Object, ByVal toRecord As Object)
        If fields IsNot Nothing Then

            Dim field As Reflection.PropertyInfo
            For index As Integer = 0 To fields.Length - 1
                field = fields(index)
                field.SetValue(toRecord, field.GetValue(fromRecord, Nothing), Nothing)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Output holds only the properties not marked JsonIgnore: IDs, source table, share, path,
    ''' extension, sequences, original-file location, and the Conformance, HidePage, OCRed,
    ''' IsCitation and IsPDF flags.
    ''' </summary>
    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me)
    End Function

#End Region

End Class
End Namespace
