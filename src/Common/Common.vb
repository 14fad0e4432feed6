Namespace Enums
    ''' <summary>
    ''' The values that ExcludeFromCodeCoverageAttribute takes as its Reason.
    ''' </summary>
    Public Enum ExcludeFromCodeCoverageReasons
        Instantiation
        Other
    End Enum

    ''' <summary>
    ''' GetCertificateInternalTypeForCertificateType turns the stored InternalType number into this
    ''' enum, so member order fixes the stored values: None is 0, CertificateOfTitle 1 and
    ''' CertificateOfPossessoryTitle 2. The tests store 2 and read back
    ''' CertificateOfPossessoryTitle.
    ''' </summary>
    Public Enum TorrensCertificateInternalTypes
        None
        CertificateOfTitle
        CertificateOfPossessoryTitle
    End Enum
End Namespace

Namespace Core.Attributes
    ''' <summary>Keeps out of coverage, with why.</summary>
    Public Class ExcludeFromCodeCoverageAttribute
        Inherits Attribute
        ''' <summary>
        ''' The constructor has no parameterless form, so every use of the attribute has to give a
        ''' reason.
        ''' </summary>
        Public Sub New(reason As Enums.ExcludeFromCodeCoverageReasons)
            Me.Reason = reason
        End Sub
        Public ReadOnly Property Reason As Enums.ExcludeFromCodeCoverageReasons
    End Class
End Namespace

Namespace Core
    ''' <summary>Argument checks.</summary>
    Public Class Argument
        Public Shared Sub IsNotNullOrWhiteSpace(value As String, name As String)
            ' Nothing, empty text and whitespace such as " " all throw, and the parameter name
            ' goes into both the message and ParamName.
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException(name & " is blank.", name)
        End Sub
    End Class
End Namespace

Namespace Arguments
    ''' <summary>An export's folder and scope.</summary>
    Public Class ExportHistoricalIndexArgs
        Public Property ExportPath As String
        Public Property IncludeRestricted As Boolean
    End Class

    ''' <summary>A document to queue.</summary>
    Public Class AddSyncQueueRecordArgs
        ''' <summary>
        ''' Each add inserts its own row, even for a document that is already queued, and
        ''' GetRecordSyncQueueProcessArgs later gathers those rows into one item.
        ''' </summary>
        Public Property DocumentId As Integer
    End Class

    ''' <summary>A queued document to sync.</summary>
    Public Class RecordSyncQueueProcessArgs
        Public Property CountyKey As String
        Public Property EnableLogging As Boolean
        ''' <summary>
        ''' Built from the document's unchecked row with the highest id.
        ''' </summary>
        Public Property QueueRecord As Entities.RecordSyncQueueEntity
        ''' <summary>
        ''' Ids of all the document's unchecked rows, in ascending order. Marking the item as
        ''' checked updates every id in this list.
        ''' </summary>
        Public Property QueueRecordIds As List(Of Integer)
    End Class

    ''' <summary>A queued listing to sync.</summary>
    Public Class HistoricalIndexSyncQueueProcessArgs
        Public Property CountyKey As String
        Public Property EnableLogging As Boolean
        Public Property QueueRecord As Entities.HistoricalIndexRecordSyncQueueEntity
        ''' <summary>
        ''' Ids of all of the listing's unchecked queue rows, in ascending order.
        ''' </summary>
        Public Property QueueRecordIds As List(Of Integer)
    End Class
End Namespace

Namespace Entities
    ''' <summary>A historical index listing.</summary>
    Public Class HistoricalIndexListingEntity
        ''' <summary>
        ''' 0 means not yet saved: SaveListing turns 0 into NULL so the database assigns the id, and
        ''' then writes that id back here.
        ''' </summary>
        Public Property HistoricalIndexId As Integer
        ''' <summary>
        ''' Nothing marks a top-level listing. IsNameUsed compares with SQL IS, so Nothing finds the
        ''' other top-level names.
        ''' </summary>
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property IsRemoved As Boolean
        Public Property IsRestricted As Boolean
    End Class

    ''' <summary>A page image of a listing.</summary>
    Public Class HistoricalIndexImageEntity
        Public Property HistoricalIndexImageId As Integer
        Public Property HistoricalIndexId As Integer
        Public Property FileName As String
        ''' <summary>
        ''' Sets the order of the images. FixFileNames numbers by this order, not by the value, so
        ''' pages 2 and 5 become -0001 and -0002.
        ''' </summary>
        Public Property PageNumber As Integer
    End Class

    ''' <summary>A document sync queue row.</summary>
    Public Class RecordSyncQueueEntity
        Public Property RecordSyncQueueId As Integer
        Public Property DocumentId As Integer
        Public Property Message As String
    End Class

    ''' <summary>A listing sync queue row.</summary>
    Public Class HistoricalIndexRecordSyncQueueEntity
        Public Property HistoricalIndexRecordSyncQueueId As Integer
        Public Property HistoricalIndexId As Integer
        Public Property Message As String
    End Class

    ''' <summary>A Torrens certificate.</summary>
    Public Class TorrensCertificateEntity
        ''' <summary>
        ''' Set by AddTorrensCertificateEntity from the row id the database assigns.
        ''' </summary>
        Public Property TorrensCertificateId As Integer
        Public Property CertificateNumber As String
        Public Property TorrensCertificateTypeId As Integer
    End Class
End Namespace

Namespace Criteria
    ''' <summary>Which types to offer.</summary>
    Public Class TorrensCertificateLookupItemCriteria
        Public Property IncludeInactive As Boolean
    End Class
End Namespace

Namespace iDocSync
    ''' <summary>The days to queue, both included.</summary>
    Public Class iDocExportCriteria
        ''' <summary>
        ''' Both dates pass through SQLite's date(), which keeps only the day. A start of 9:00 AM on
        ''' a day still takes in that whole day.
        ''' </summary>
        Public Property StartDate As Date
        Public Property EndDate As Date
    End Class
End Namespace

Namespace POCO.iDocCounty
    ''' <summary>What an export wrote.</summary>
    Public Class iDocHistoricalIndexExportResults
        ''' <summary>
        ''' The number of lines written to HistoricalIndex.txt.
        ''' </summary>
        Public Property ListingCount As Integer
        ''' <summary>
        ''' The number of lines written to HistoricalIndexImages.txt.
        ''' </summary>
        Public Property ImageCount As Integer
    End Class
End Namespace

Namespace POCO.Lookups
    ''' <summary>A selection list item.</summary>
    Public Class StandardComboBoxItem
        ''' <summary>
        ''' The type id.
        ''' </summary>
        Public Property Value As Integer
        ''' <summary>
        ''' The type's description.
        ''' </summary>
        Public Property Text As String
    End Class
End Namespace
