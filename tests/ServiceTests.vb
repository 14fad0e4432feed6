Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync
Imports Mono.Data.Sqlite
Imports Services
Imports Xunit

''' <summary>Each job through its service, on a new folder and database.</summary>
Public Class ServiceTests
    ''' <summary>
    ''' GetTempFileName creates an empty file, and adding "s" names a new folder beside it. xUnit
    ''' builds one instance per test, so each test gets its own folder.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.GetTempFileName() & "s").FullName
    ''' <summary>
    ''' The database sits beside the folder, not inside it, so listing the folder shows only image
    ''' files.
    ''' </summary>
    Private ReadOnly ConnectionString As String = $"Data Source={Folder}.db"
    Private ReadOnly Index As New HistoricalIndexService(ConnectionString)
    Private ReadOnly Queue As New RecordSyncQueueService(ConnectionString)
    Private ReadOnly Torrens As New TorrensCertificateService(ConnectionString)

    Private Function Sql(text As String, Optional value As Object = Nothing) As Object
        Using connection As New SqliteConnection(ConnectionString), command As New SqliteCommand(text, connection)
            connection.Open()
            command.Parameters.AddWithValue("@p0", value)
            Return command.ExecuteScalar()
        End Using
    End Function

    Private Function Listing(name As String, Optional parentId As Integer? = Nothing) As Integer
        Dim entity As New HistoricalIndexListingEntity With {.Name = name, .ParentId = parentId}
        Index.SaveListing(entity)
        Return entity.HistoricalIndexId
    End Function

    ''' <summary>
    ''' Writes a real empty file, so renames and deletes act on disk.
    ''' </summary>
    Private Sub Image(listingId As Integer, fileName As String, Optional page As Integer = 1)
        File.WriteAllText(Path.Combine(Folder, fileName), "")
        Index.SaveImage(New HistoricalIndexImageEntity With {.HistoricalIndexId = listingId, .FileName = fileName, .PageNumber = page})
    End Sub

    <Fact>
    Public Sub BlankExportPathIsRefusedFirstAndAFailedConnectionFailsAgain()
        ' The path points to a folder that does not exist, so no connection can open.
        Dim service As New HistoricalIndexService("Data Source=/no/such/folder/Records.db")
        Assert.Throws(Of ArgumentException)(Function() service.ExportHistoricalIndexInformation(" "))
        ' Assert.Same requires both calls to throw the very same exception object.
        Assert.Same(Assert.ThrowsAny(Of Exception)(Function() service.GetListingsCount()), Assert.ThrowsAny(Of Exception)(Function() service.GetImagesCount()))
    End Sub

    <Fact>
    Public Sub KeepsTheTree()
        ' Deeds gets id 1 and Book gets id 2 under it.
        Dim deeds = Listing("Deeds"), book = Listing("Book", deeds)
        ' Saving with Book's id replaces its row, so the count stays at 2.
        Index.SaveListing(New HistoricalIndexListingEntity With {.HistoricalIndexId = book, .ParentId = deeds, .Name = "Old"})
        Assert.Equal({2, deeds, Nothing}, {Index.GetListingsCount(), Index.GetParentId(book), Index.GetParentId(deeds)})
        Index.UpdateHistoricalIndexItemName(deeds, "New")
        ' "OLD" matches "Old" under Deeds. Leaving out Book's own id finds nothing. There is no
        ' top-level "Old". "new" matches the renamed top-level "New".
        Assert.Equal({True, False, False, True}, {Index.IsNameUsed(deeds, 0, "OLD"), Index.IsNameUsed(deeds, book, "Old"), Index.IsNameUsed(Nothing, 0, "Old"), Index.IsNameUsed(Nothing, 0, "new")})
        Index.TruncateTables()
        Assert.Equal(0, Index.GetListingsCount())
    End Sub

    <Fact>
    Public Sub KeepsAListingsImages()
        Dim book = Listing("Book")
        ' The service calls below take no folder. The test stores Folder under resource_path
        ' before them.
        Sql("INSERT INTO GlobalOption VALUES ('resource_path', @p0)", Folder)
        ' b.tif becomes image 1 at page 2, a.jpg image 2 at page 1, and c.tif image 3 on listing
        ' 9, which does not exist.
        Image(book, "b.tif", 2)
        Image(book, "a.jpg")
        Image(9, "c.tif")
        ' Gives the image row count followed by the sorted file names in the folder.
        Dim state = Function() $"{Index.GetImagesCount()} {String.Join(" ", Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))}"
        ' By page order, a.jpg becomes 1-0001.jpg and b.tif becomes 1-0002.tif. c.tif belongs to
        ' another listing and stays as it is.
        Index.FixFileNames(book)
        ' Image 2 is the renamed a.jpg, so both its file and its row go.
        Index.DeleteImage(New HistoricalIndexImageEntity With {.HistoricalIndexImageId = 2, .FileName = "1-0001.jpg"})
        Assert.Equal("2 1-0002.tif c.tif", state())
        Index.DeleteListingImages(book)
        ' Only listing 9's c.tif is left.
        Assert.Equal("1 c.tif", state())
    End Sub

    <Fact>
    Public Sub ExportsTheIndex()
        ' Deeds gets id 1 and Secret gets id 2 under it. Gone, created next, gets id 3.
        Dim secret = Listing("Secret", Listing("Deeds"))
        Index.UpdateRestrictedFlag(secret, True)
        Index.UpdateRemovedFlag(Listing("Gone"), True)
        Image(1, "a.tif")
        ' Listing 3 is removed, so its image must stay out of every export.
        Image(3, "b.tif")
        ' Without restricted listings only Deeds counts; with them, Deeds and Secret do. Gone is
        ' out either way.
        Assert.Equal({1, 2}, {False, True}.Select(Function(r) Index.GetExportMax(New ExportHistoricalIndexArgs With {.IncludeRestricted = r})))
        Index.ExportHistoricalIndex(New ExportHistoricalIndexArgs With {.ExportPath = Folder, .IncludeRestricted = True})
        ' Deeds has an empty parent field, and only listing 1's image is written.
        Assert.Equal("1||Deeds 2|1|Secret 1|a.tif|1", String.Join(" ", {"", "Images"}.SelectMany(Function(f) File.ReadAllLines($"{Folder}/HistoricalIndex{f}.txt"))).Replace(vbTab, "|"))
        Dim results = Index.ExportHistoricalIndexInformation(Folder)
        ' The second export overwrites the files with restricted listings left out: one listing
        ' and one image.
        Assert.Equal((1, 1), (results.ListingCount, results.ImageCount))
    End Sub

    <Fact>
    Public Sub QueuesDocuments()
        Queue.AddQueueRecord(New AddSyncQueueRecordArgs With {.DocumentId = 7})
        ' The Document rows are id and recorded date. Document 8 falls the day after the range.
        Sql("INSERT INTO Document VALUES (7, '2026-01-31'), (8, '2026-02-01')")
        ' The start is 9:00 AM and the end is midnight of the same day. date() drops the time, so
        ' document 7 is queued again as row 2.
        Queue.PopulateRecordSyncQueue(New iDocExportCriteria With {.StartDate = #1/31/2026 9:00 AM#, .EndDate = #1/31/2026#})
        Dim queued = Queue.GetRecordSyncQueueProcessArgs("county", True).Single()
        ' Both rows of document 7 form one item, whose QueueRecord is row 2.
        Assert.Equal((7, "1 2", 2, "county", True), (queued.QueueRecord.DocumentId, String.Join(" ", queued.QueueRecordIds), queued.QueueRecord.RecordSyncQueueId, queued.CountyKey, queued.EnableLogging))
        Queue.MarkDocumentSyncQueueItemAsChecked(queued.QueueRecord, queued.QueueRecordIds, "Synced")
        Assert.Equal("Synced", queued.QueueRecord.Message)
        ' Checked rows are no longer returned.
        Assert.Empty(Queue.GetRecordSyncQueueProcessArgs("county", True))
        Queue.DeleteQueueRecord(queued.QueueRecord)
        Queue.RemoveDocumentSyncQueueRecords({1}.ToList())
        ' Deleting row 2 and removing id 1 empties the table, so the query finds no row.
        Assert.Null(Sql("SELECT 1 FROM RecordSyncQueue"))
    End Sub

    <Fact>
    Public Sub QueuesHistoricalIndexListings()
        Listing("Old")
        Listing("New")
        ' Both listings are stamped just before the start day.
        Sql("UPDATE HistoricalIndex SET LastModified = '2020-04-30 23:59'")
        ' Only listing 2 is restamped, to now.
        Index.UpdateHistoricalIndexLastModified(2)
        ' 23:59 on April 30 falls a day before the start, so only listing 2 is queued, as row 1.
        Queue.PopulateHistoricalIndexSyncQueue(New iDocExportCriteria With {.StartDate = #5/1/2020#, .EndDate = Date.Today})
        Dim queued = Queue.GetHistoricalIndexSyncQueueProcessArgs("county", False).Single()
        Assert.Equal((2, 1, "county", False), (queued.QueueRecord.HistoricalIndexId, queued.QueueRecordIds.Single(), queued.CountyKey, queued.EnableLogging))
        Queue.MarkHistoricalIndexSyncQueueItemAsChecked(queued.QueueRecord, queued.QueueRecordIds, "Synced")
        Assert.Empty(Queue.GetHistoricalIndexSyncQueueProcessArgs("county", False))
        Assert.Equal("Synced", Sql("SELECT Message FROM HistoricalIndexRecordSyncQueue"))
        Queue.RemoveHistoricalIndexSyncQueueRecords(queued.QueueRecordIds)
        Assert.Null(Sql("SELECT 1 FROM HistoricalIndexRecordSyncQueue"))
    End Sub

    <Fact>
    Public Sub WritesTheEventLogOnlyWhenLoggingIsEnabled()
        ' Mono reads this variable to keep the event log in files under the folder, not in the
        ' system log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder)
        Queue.WriteEventLog("Not logged", EventLogEntryType.Error, False)
        Queue.WriteEventLog("Synced", EventLogEntryType.Warning, True)
        ' Only the call with logging enabled leaves an entry.
        Dim entry = Assert.Single(New EventLog("Application").Entries.Cast(Of EventLogEntry)())
        Assert.Equal(("RecordSyncQueue", "Synced", EventLogEntryType.Warning), (entry.Source, entry.Message, entry.EntryType))
    End Sub

    <Fact>
    Public Sub AddsAndFindsTorrensCertificates()
        Dim certificate As New TorrensCertificateEntity With {.CertificateNumber = "T-2"}
        Torrens.AddTorrensCertificateEntity(New TorrensCertificateEntity With {.CertificateNumber = "T-1"})
        Torrens.AddTorrensCertificateEntity(certificate)
        ' T-1 gets id 1 and T-2 gets id 2. The unknown T-3 gives 0.
        Assert.Equal({2, 2, 0}, {certificate.TorrensCertificateId, Torrens.GetCertificateID("T-2"), Torrens.GetCertificateID("T-3")})
    End Sub

    <Fact>
    Public Sub ReadsTorrensCertificateTypesAndOptions()
        ' The option is not stored yet, so it reads as False.
        Assert.False(Torrens.GetAutoDocumentIndexingOption())
        ' TorrensCertificateType rows are id, description, internal type and active flag. Abstract
        ' is inactive, with internal type 2.
        Sql("INSERT INTO GlobalOption VALUES ('auto_document_indexing', '1'); INSERT INTO TorrensCertificateType VALUES (1, 'Title', 1, 1), (2, 'Abstract', 2, 0)")
        Assert.True(Torrens.GetAutoDocumentIndexingOption())
        Dim types = Function(inactive As Boolean) String.Join(" ", Torrens.GetCertificateTypesForSelection(New TorrensCertificateLookupItemCriteria With {.IncludeInactive = inactive}).Select(Function(i) i.Value & i.Text))
        ' Active only gives Title. Including inactive types sorts Abstract before Title.
        Assert.Equal(("1Title", "2Abstract 1Title"), (types(False), types(True)))
        ' Type 2 holds internal type 2, which is CertificateOfPossessoryTitle. Unknown type 9
        ' gives None.
        Assert.Equal("CertificateOfPossessoryTitle None", String.Join(" ", {2, 9}.Select(Function(id) Torrens.GetCertificateInternalTypeForCertificateType(id))))
    End Sub
End Class
