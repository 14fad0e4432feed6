Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync

''' <summary>Keeps the sync queues of documents and listings, and writes the sync's event log.</summary>
Public Class RecordSyncQueueProcessor
    Inherits ProcessorBase

    Public Sub New(Optional connectionString As String = DefaultConnectionString)
        MyBase.New(connectionString)
    End Sub

    Public Sub AddQueueRecord(args As AddSyncQueueRecordArgs)
        Execute("INSERT INTO RecordSyncQueue (DocumentId) VALUES (@p0)", args.DocumentId)
    End Sub

    Public Sub PopulateRecordSyncQueue(criteria As iDocExportCriteria)
        ' BETWEEN includes both days. A document that is already queued gets another row.
        Execute("INSERT INTO RecordSyncQueue (DocumentId) SELECT DocumentId FROM Document WHERE RecordedDate BETWEEN date(@p0) AND date(@p1)", criteria.StartDate, criteria.EndDate)
    End Sub

    Public Sub PopulateHistoricalIndexSyncQueue(criteria As iDocExportCriteria)
        ' Listings are picked by the day of LastModified, which SaveListing and
        ' UpdateHistoricalIndexLastModified stamp.
        Execute("INSERT INTO HistoricalIndexRecordSyncQueue (HistoricalIndexId) SELECT HistoricalIndexId FROM HistoricalIndex WHERE date(LastModified) BETWEEN date(@p0) AND date(@p1)", criteria.StartDate, criteria.EndDate)
    End Sub

    Public Function GetRecordSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of RecordSyncQueueProcessArgs)
        Return Unchecked("RecordSyncQueue", "DocumentId", Function(row, ids) New RecordSyncQueueProcessArgs With {.CountyKey = countyKey, .EnableLogging = enableLogging,
            .QueueRecordIds = ids, .QueueRecord = New RecordSyncQueueEntity With {.RecordSyncQueueId = row(0), .DocumentId = row(1), .Message = row(2)}})
    End Function

    Public Function GetHistoricalIndexSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of HistoricalIndexSyncQueueProcessArgs)
        Return Unchecked("HistoricalIndexRecordSyncQueue", "HistoricalIndexId", Function(row, ids) New HistoricalIndexSyncQueueProcessArgs With {.CountyKey = countyKey, .EnableLogging = enableLogging,
            .QueueRecordIds = ids, .QueueRecord = New HistoricalIndexRecordSyncQueueEntity With {.HistoricalIndexRecordSyncQueueId = row(0), .HistoricalIndexId = row(1), .Message = row(2)}})
    End Function

    ''' <summary>
    ''' Rows come in id order and GroupBy keeps first-seen order. Each item is built from its
    ''' group's last, highest-id row and carries all the group's ids. Rows 1 and 2 both for document
    ''' 7 give one item with QueueRecord id 2 and ids 1, 2. Only the constant table names above are
    ''' spliced into the SQL.
    ''' </summary>
    Private Function Unchecked(Of T)(table As String, itemColumn As String, args As Func(Of Object(), List(Of Integer), T)) As List(Of T)
        Return Rows($"SELECT {table}Id, {itemColumn}, Message FROM {table} WHERE IsChecked = 0 ORDER BY {table}Id").GroupBy(Function(row) row(1)).
            Select(Function(rows) args(rows.Last(), rows.Select(Function(row) CInt(row(0))).ToList())).ToList()
    End Function

    Public Sub RemoveDocumentSyncQueueRecords(ids As List(Of Integer))
        ' Each id runs its own statement on its own connection. An id with no row is ignored.
        ForEachId("DELETE FROM RecordSyncQueue WHERE RecordSyncQueueId = @p0", ids)
    End Sub

    Public Sub RemoveHistoricalIndexSyncQueueRecords(ids As List(Of Integer))
        ForEachId("DELETE FROM HistoricalIndexRecordSyncQueue WHERE HistoricalIndexRecordSyncQueueId = @p0", ids)
    End Sub

    Public Sub DeleteQueueRecord(e As RecordSyncQueueEntity)
        ' This deletes only this one row; the document's other queue ids stay.
        Execute("DELETE FROM RecordSyncQueue WHERE RecordSyncQueueId = @p0", e.RecordSyncQueueId)
    End Sub

    Public Sub MarkDocumentSyncQueueItemAsChecked(e As RecordSyncQueueEntity, ids As List(Of Integer), message As String)
        ' Every id is marked, so the whole group drops out of GetRecordSyncQueueProcessArgs. The
        ' message is stored on each row and on the entity.
        ForEachId("UPDATE RecordSyncQueue SET IsChecked = 1, Message = @p1 WHERE RecordSyncQueueId = @p0", ids, message)
        e.Message = message
    End Sub

    Public Sub MarkHistoricalIndexSyncQueueItemAsChecked(e As HistoricalIndexRecordSyncQueueEntity, ids As List(Of Integer), message As String)
        ForEachId("UPDATE HistoricalIndexRecordSyncQueue SET IsChecked = 1, Message = @p1 WHERE HistoricalIndexRecordSyncQueueId = @p0", ids, message)
        e.Message = message
    End Sub

    Private Sub ForEachId(sql As String, ids As List(Of Integer), Optional message As String = Nothing)
        ' Deletes pass the default Nothing as @p1, which their statements never use.
        ids.ForEach(Sub(id) Execute(sql, id, message))
    End Sub

    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        ' Entries use the source "RecordSyncQueue". Nothing is written when logging is off.
        If isLoggingEnabled Then EventLog.WriteEntry("RecordSyncQueue", message, entryType)
    End Sub

End Class
