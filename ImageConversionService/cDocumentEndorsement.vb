Imports ImageConversionService.Common
Imports Newtonsoft.Json

''' <summary>
''' Describes one piece of text stamped on a page: where it goes, its font and colour, and how it is
''' placed.
''' </summary>
Public Class cDocumentEndorsement
    ''' <summary>
    ''' DocumentEndorsementID, DocumentID, EndorsementID and the four create and modify fields are
    ''' only stored here. None of them is copied into EndorsementSettings, so a consumer that reads
    ''' only that list never sees them.
    ''' </summary>
    Private _DocumentEndorsementID As Integer
    Private _DocumentID As Integer
    Private _EndorsementID As Integer
    Private _EndorsementText As String
    Private _CreateByUserID As Integer
    Private _CreateDate As Date
    Private _ModifyByUserID As Integer
    Private _ModifyDate As Date

    ''' <summary>
    ''' These fields hold the placement and styling of the stamp. All of them except SequenceNumber
    ''' and Page end up as entries in EndorsementSettings.
    ''' </summary>
    Private _XLoc As Integer
    Private _YLoc As Integer
    Private _FontSize As Integer
    Private _FontName As String
    Private _TextColor As String
    Private _AnnotationTextDirection As String
    Private _AddWhiteSpace As Boolean
    Private _PreserveOriginalImageDimensions As Boolean
    Private _PageSideToApplyAnnotation As String
    Private _SequenceNumber As Integer
    Private _Page As Integer

    ''' <summary>
    ''' Strings start empty and dates start at Date.MinValue. This way EndorsementSettings holds no
    ''' Nothing values unless a caller later assigns one.
    ''' </summary>
    Public Sub New()
        ' Each assignment goes through its property setter, which only stores the value. The zero,
        ' False and Date.MinValue lines repeat the values the fields already hold. Only the
        ' String.Empty lines change the starting state.
        DocumentEndorsementID = 0
        DocumentID = 0
        EndorsementID = 0
        ' With EndorsementText starting empty, a fresh object gives "" under the "Text" key of
        ' EndorsementSettings rather than Nothing.
        EndorsementText = String.Empty
        CreateByUserID = 0
        CreateDate = Date.MinValue
        ModifyByUserID = 0
        ModifyDate = Date.MinValue

        XLoc = 0
        YLoc = 0
        FontSize = 0
        FontName = String.Empty
        TextColor = String.Empty
        AnnotationTextDirection = String.Empty
        AddWhiteSpace = False
        PreserveOriginalImageDimensions = False
        PageSideToApplyAnnotation = String.Empty
        SequenceNumber = 0
        Page = 0
    End Sub

    Public Property DocumentEndorsementID As Integer
        Get
            Return _DocumentEndorsementID
        End Get
        Set
            _DocumentEndorsementID = Value
        End Set
    End Property

    Public Property DocumentID As Integer
        Get
            Return _DocumentID
        End Get
        Set
            _DocumentID = Value
        End Set
    End Property

    Public Property EndorsementID As Integer
        Get
            Return _EndorsementID
        End Get
        Set
            _EndorsementID = Value
        End Set
    End Property

    Public Property EndorsementText As String
        Get
            Return _EndorsementText
        End Get
        Set
            _EndorsementText = Value
        End Set
    End Property


    Public Property CreateByUserID As Integer
        Get
            Return _CreateByUserID
        End Get
        Set
            _CreateByUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is typed DateTime while its field is Date. In Visual Basic these are the same
    ''' type, so no conversion happens between them.
    ''' </summary>
    Public Property CreateDate As DateTime
        Get
            Return _CreateDate
        End Get
        Set
            _CreateDate = Value
        End Set
    End Property

    Public Property ModifyByUserID As Integer
        Get
            Return _ModifyByUserID
        End Get
        Set
            _ModifyByUserID = Value
        End Set
    End Property

    Public Property ModifyDate As DateTime
        Get
            Return _ModifyDate
        End Get
        Set
            _ModifyDate = Value
        End Set
    End Property

    ''' <summary>
    ''' XLoc and YLoc reach EndorsementSettings as decimal text through Integer.ToString. For
    ''' example, an XLoc of 150 becomes the entry "XLoc" = "150".
    ''' </summary>
    Public Property XLoc As Integer
        Get
            Return _XLoc
        End Get
        Set
            _XLoc = Value
        End Set
    End Property

    Public Property YLoc As Integer
        Get
            Return _YLoc
        End Get
        Set
            _YLoc = Value
        End Set
    End Property

    Public Property FontSize As Integer
        Get
            Return _FontSize
        End Get
        Set
            _FontSize = Value
        End Set
    End Property

    ''' <summary>
    ''' FontName and TextColor are passed through as given and are not checked here. If a caller
    ''' sets one to Nothing, the list holds a Nothing value under that key rather than throwing.
    ''' </summary>
    Public Property FontName As String
        Get
            Return _FontName
        End Get
        Set
            _FontName = Value
        End Set
    End Property

    Public Property TextColor As String
        Get
            Return _TextColor
        End Get
        Set
            _TextColor = Value
        End Set
    End Property
    Public Property AnnotationTextDirection As String
        Get
            Return _AnnotationTextDirection
        End Get
        Set
            _AnnotationTextDirection = Value
        End Set
    End Property
    Public Property AddWhiteSpace As Boolean
        Get
            Return _AddWhiteSpace
        End Get
        Set
            _AddWhiteSpace = Value
        End Set
    End Property
    ''' <summary>
    ''' These two properties spell out parentheses and a ByVal value parameter, unlike the rest of
    ''' the class. This makes no difference to callers.
    ''' </summary>
    Public Property PreserveOriginalImageDimensions() As Boolean
        Get
            Return _PreserveOriginalImageDimensions
        End Get
        Set(ByVal value As Boolean)
            _PreserveOriginalImageDimensions = value
        End Set
    End Property
    Public Property PageSideToApplyAnnotation() As String
        Get
            Return _PageSideToApplyAnnotation
        End Get
        Set(ByVal value As String)
            _PageSideToApplyAnnotation = value
        End Set
    End Property
    ''' <summary>
    ''' SequenceNumber and Page are not written into EndorsementSettings. Any ordering or page
    ''' choice must be read from these properties directly.
    ''' </summary>
    Public Property SequenceNumber As Integer
        Get
            Return _SequenceNumber
        End Get
        Set
            _SequenceNumber = Value
        End Set
    End Property

    Public Property Page As Integer
        Get
            Return _Page
        End Get
        Set
            _Page = Value
        End Set
    End Property

    ''' <summary>
    ''' A new list is built on each read, so changes to it never flow back into the properties. Add
    ''' a key only once: a repeated key in the initializer throws when the list is built. Booleans
    ''' appear as "True" or "False".
    ''' </summary>
    Public ReadOnly Property EndorsementSettings As SortedList(Of String, String)
        Get
            ' SortedList orders entries by key through the default string comparer, not by the
            ' order written here. So enumeration starts with "AddWhiteSpace",
            ' "AnnotationImagePosition", "AnnotationTextDirection". "AnnotationImagePosition" and
            ' "RetainReceivedImageFormat" are constants, the same for every instance. "Text" is
            ' the one key whose name differs from the property it reads.
            Return New SortedList(Of String, String) From {{"XLoc", XLoc.ToString},
                                                           {"YLoc", YLoc.ToString},
                                                           {"Text", EndorsementText},
                                                           {"FontSize", FontSize.ToString},
                                                           {"FontName", FontName},
                                                           {"TextColor", TextColor},
                                                           {"AddWhiteSpace", AddWhiteSpace.ToString()},
                                                           {"PreserveOriginalImageDimensions", PreserveOriginalImageDimensions.ToString()},
                                                           {"PageSideToApplyAnnotation", PageSideToApplyAnnotation},
                                                           {"AnnotationTextDirection", AnnotationTextDirection},
                                                           {"AnnotationImagePosition", "BEFORETEXT"},
                                                           {"RetainReceivedImageFormat", "True"}}

        End Get
    End Property
End Class
''' <summary>
''' Pairs a document with the outcome of processing it. Exception is left Nothing unless something
''' sets it.
''' </summary>
Public Class ProcessDocument
    ''' <summary>
    ''' Nothing here sets Document or Result. A new ProcessDocument has Document as Nothing and
    ''' Result as 0 until a caller assigns them.
    ''' </summary>
    Public Property Document As cDocument
    Public Property Result As Integer
    Public Property Exception As Exception
End Class
