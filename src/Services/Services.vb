' Thin service classes that expose historical index, record sync queue and Torrens certificate
' operations by forwarding each call to a processor object. Each class holds its processors in
' Lazy(Of T) wrappers, so a processor is built only on the first call that reads .Value and is
' then reused by later calls on the same service instance. Both constructors end in
' _InitializeProcessors, and the optional connection string they store decides which processor
' constructor the factories use. HistoricalIndexService is the only class with two processors: its
' image and file-name operations first fetch the resource_path global option from the utilities
' processor and hand it to the historical index processor.
Imports Processors
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.iDocCounty
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core
Imports DocuProCommon.POCO.Lookups

''' <summary>
''' Forwards historical index listing, image, export and flag operations to a lazily created
''' HistoricalIndexProcessor, and uses a UtilitiesProcessor only to read the resource path for the
''' delete and file-name calls.
''' </summary>
Public Class HistoricalIndexService

    ''' <summary>
    ''' Assigned once by _InitializeProcessors from either constructor; by default Lazy(Of T) lets
    ''' only one thread run the factory, so concurrent first callers share one processor instance.
    ''' </summary>
    Private _historicalIndexProcessor As Lazy(Of HistoricalIndexProcessor)
    Private _utilitiesProcessor As Lazy(Of UtilitiesProcessor)
    ''' <summary>
    ''' Stays empty when the parameterless constructor is used; empty, Nothing and whitespace-only
    ''' values all make the loaders fall back to the processors' parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New(connectionString As String)
        ' Must be assigned inside the constructor because the field is ReadOnly; the lazy
        ' factories read it later, at the first .Value access, not when they are created.
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Sub _InitializeProcessors()
        ' The lambdas call the loaders through Me, so constructing the service creates no
        ' processor; that work waits for the first public method that reads .Value.
        _historicalIndexProcessor = New Lazy(Of HistoricalIndexProcessor)(Function() _LoadHistoricalIndexProcessor())
        _utilitiesProcessor = New Lazy(Of UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Function _LoadHistoricalIndexProcessor() As HistoricalIndexProcessor
        ' Example: New HistoricalIndexService("  ") stores a whitespace string, which
        ' IsNullOrWhiteSpace treats like an empty one, so this branch uses the parameterless
        ' processor constructor instead of passing the blank string on.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New HistoricalIndexProcessor()
        End If
        Return New HistoricalIndexProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Function _LoadUtilitiesProcessor() As UtilitiesProcessor
        ' Same fallback rule as the historical index loader, applied to the utilities processor.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New UtilitiesProcessor()
        End If
        Return New UtilitiesProcessor(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        _historicalIndexProcessor.Value.ExportHistoricalIndex(args)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        ' The path is checked before .Value is read, so a rejected path never triggers creation of
        ' the processor.
        Argument.IsNotNullOrWhiteSpace(exportPath, "Export Path")
        Return _historicalIndexProcessor.Value.ExportHistoricalIndexInformation(exportPath)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetParentId(historicalIndexId As Integer) As Integer?
        Return _historicalIndexProcessor.Value.GetParentId(historicalIndexId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub SaveListing(ByRef listingEntity As HistoricalIndexListingEntity)
        _historicalIndexProcessor.Value.SaveListing(listingEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub SaveImage(ByRef imageEntity As HistoricalIndexImageEntity)
        _historicalIndexProcessor.Value.SaveImage(imageEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub DeleteImage(ByRef imageEntity As HistoricalIndexImageEntity)
        ' This service does not cache the path; it asks the utilities processor on every call, and
        ' the first such call also creates that processor.
        Dim resourcePath = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        _historicalIndexProcessor.Value.DeleteImage(imageEntity, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub DeleteListingImages(historicalIndexListingId As Integer)
        Dim resourcePath = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        ' Same two-step order as DeleteImage: the resource path is resolved first, then passed
        ' with the listing id to the historical index processor.
        _historicalIndexProcessor.Value.DeleteListingImages(historicalIndexListingId, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub FixFileNames(historicalIndexListingId As Integer)
        Dim resourcePath = _utilitiesProcessor.Value.GetGlobalOption("resource_path")
        ' Follows the same order again; only the listing id and the looked-up path reach the
        ' processor.
        _historicalIndexProcessor.Value.FixFileNames(historicalIndexListingId, resourcePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetListingsCount() As Integer
        Return _historicalIndexProcessor.Value.GetListingsCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetExportMax(exportHistoricalIndexArgs As ExportHistoricalIndexArgs) As Integer
        ' The args object is passed through as received, just as ExportHistoricalIndex passes its
        ' args.
        Return _historicalIndexProcessor.Value.GetExportMax(exportHistoricalIndexArgs)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetImagesCount() As Integer
        Return _historicalIndexProcessor.Value.GetImagesCount()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function IsNameUsed(parentID As Integer?, historicalIndexId As Integer, nameToCheck As String) As Boolean
        ' parentID is nullable and forwarded as is, so the processor receives Nothing when the
        ' caller supplies no parent.
        Return _historicalIndexProcessor.Value.IsNameUsed(parentID, historicalIndexId, nameToCheck)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub TruncateTables()
        ' No guard or confirmation exists in this service; the call goes straight to the
        ' processor.
        _historicalIndexProcessor.Value.TruncateTables()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
        _historicalIndexProcessor.Value.UpdateRemovedFlag(historicalIndexId, removed)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, isPrivate As Boolean)
        _historicalIndexProcessor.Value.UpdateRestrictedFlag(historicalIndexId, isPrivate)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
        _historicalIndexProcessor.Value.UpdateHistoricalIndexItemName(historicalIndexId, name)
    End Sub

    Public Sub UpdateHistoricalIndexLastModified(historicalIndexId As Integer)
        ' Only the id is forwarded; this service supplies no time value of its own.
        _historicalIndexProcessor.Value.UpdateHistoricalIndexLastModified(historicalIndexId)
    End Sub

End Class

''' <summary>
''' Forwards sync queue population, retrieval, marking, removal and logging calls to a single lazily
''' created RecordSyncQueueProcessor, with the same connection-string fallback as
''' HistoricalIndexService.
''' </summary>
Public Class RecordSyncQueueService

    Private _recordSyncQueueProcessor As Lazy(Of RecordSyncQueueProcessor)
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Sub _InitializeProcessors()
        _recordSyncQueueProcessor = New Lazy(Of RecordSyncQueueProcessor)(Function() _LoadRecordSyncQueueProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Function _LoadRecordSyncQueueProcessor() As RecordSyncQueueProcessor
        ' A blank or Nothing connection string selects the parameterless processor constructor;
        ' any other value is handed to the processor unchanged.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New RecordSyncQueueProcessor()
        Else
            Return New RecordSyncQueueProcessor(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub AddQueueRecord(addSyncQueueRecordArgs As AddSyncQueueRecordArgs)
        _recordSyncQueueProcessor.Value.AddQueueRecord(addSyncQueueRecordArgs)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetHistoricalIndexSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of HistoricalIndexSyncQueueProcessArgs)
        ' countyKey and enableLogging pass straight through; the service neither validates the key
        ' nor filters the returned list.
        Return _recordSyncQueueProcessor.Value.GetHistoricalIndexSyncQueueProcessArgs(countyKey, enableLogging)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetRecordSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of RecordSyncQueueProcessArgs)
        Return _recordSyncQueueProcessor.Value.GetRecordSyncQueueProcessArgs(countyKey, enableLogging)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub DeleteQueueRecord(queueRecord As RecordSyncQueueEntity)
        _recordSyncQueueProcessor.Value.DeleteQueueRecord(queueRecord)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub PopulateRecordSyncQueue(iDocExportCriteria As iDocExportCriteria)
        ' Population and retrieval calls on one service instance all share the processor created
        ' by whichever of them runs first.
        _recordSyncQueueProcessor.Value.PopulateRecordSyncQueue(iDocExportCriteria)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub PopulateHistoricalIndexSyncQueue(iDocExportCriteria As iDocExportCriteria)
        _recordSyncQueueProcessor.Value.PopulateHistoricalIndexSyncQueue(iDocExportCriteria)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub RemoveDocumentSyncQueueRecords(queueRecordIds As List(Of Integer))
        ' The id list is forwarded as the same reference, with no null or empty check in this
        ' layer.
        _recordSyncQueueProcessor.Value.RemoveDocumentSyncQueueRecords(queueRecordIds)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub RemoveHistoricalIndexSyncQueueRecords(queueRecordIds As List(Of Integer))
        _recordSyncQueueProcessor.Value.RemoveHistoricalIndexSyncQueueRecords(queueRecordIds)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub MarkDocumentSyncQueueItemAsChecked(recordSyncQueueEntity As RecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)
        ' The entity, the id list and the message are all passed on together; how they are
        ' combined is left to the processor.
        _recordSyncQueueProcessor.Value.MarkDocumentSyncQueueItemAsChecked(recordSyncQueueEntity, queueRecordIds, message)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub MarkHistoricalIndexSyncQueueItemAsChecked(syncQueueEntity As HistoricalIndexRecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)
        _recordSyncQueueProcessor.Value.MarkHistoricalIndexSyncQueueItemAsChecked(syncQueueEntity, queueRecordIds, message)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        ' isLoggingEnabled is passed on rather than checked here, so every call reaches the
        ' processor even when logging is off.
        _recordSyncQueueProcessor.Value.WriteEventLog(message, entryType, isLoggingEnabled)
    End Sub
End Class

''' <summary>
''' Forwards Torrens certificate lookups and inserts to a lazily created
''' TorrensCertificateProcessor, using the same constructor and fallback scheme as the other
''' services.
''' </summary>
Public Class TorrensCertificateService

    Private _torrensCertificateProcessor As Lazy(Of TorrensCertificateProcessor)
    Private ReadOnly _connectionString As String = String.Empty

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New()
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Sub _InitializeProcessors()
        _torrensCertificateProcessor = New Lazy(Of TorrensCertificateProcessor)(Function() _LoadTorrensCertificateProcessor())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Instantiation)>
    Private Function _LoadTorrensCertificateProcessor() As TorrensCertificateProcessor
        ' Whitespace-only and Nothing connection strings both take this branch, exactly as in the
        ' other two services.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New TorrensCertificateProcessor()
        Else
            Return New TorrensCertificateProcessor(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Sub AddTorrensCertificateEntity(certificateToAdd As TorrensCertificateEntity)
        _torrensCertificateProcessor.Value.AddTorrensCertificateEntity(certificateToAdd)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetAutoDocumentIndexingOption() As Boolean
        Return _torrensCertificateProcessor.Value.GetAutoDocumentIndexingOption()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetCertificateTypesForSelection(criteria As TorrensCertificateLookupItemCriteria) As List(Of StandardComboBoxItem)
        ' The criteria object goes through unchanged, and the StandardComboBoxItem list comes back
        ' from the processor without further filtering here.
        Return _torrensCertificateProcessor.Value.GetCertificateTypesForSelection(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetCertificateID(certificateNumber As String) As Integer
        ' The certificate number is passed through unchecked; the result for a number with no
        ' matching certificate is decided by the processor.
        Return _torrensCertificateProcessor.Value.GetCertificateID(certificateNumber)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Other)>
    Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes
        ' Maps a certificate type id to a TorrensCertificateInternalTypes value purely by
        ' delegation; this service keeps no lookup table of its own.
        Return _torrensCertificateProcessor.Value.GetCertificateInternalTypeForCertificateType(certificateTypeId)
    End Function

End Class
