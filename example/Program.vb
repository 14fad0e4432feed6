Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports Services

''' <summary>Uses the three services on the database file named on the command line.</summary>
Module Program
    Sub Main(args As String())
        ' With no argument, FirstOrDefault gives Nothing and If falls back to Records.db in the
        ' working folder; an argument is taken as the database path as it stands.
        Dim connectionString = "Data Source=" & If(args.FirstOrDefault(), "Records.db")
        Dim index As New HistoricalIndexService(connectionString)
        ' Now.Ticks gives each run a different listing name, so repeated runs on one database add
        ' rows instead of matching an earlier name.
        index.SaveListing(New HistoricalIndexListingEntity With {.Name = "Plat Book " & Now.Ticks})
        Console.WriteLine($"Listings: {index.GetListingsCount()}")
        Dim queue As New RecordSyncQueueService(connectionString)
        queue.AddQueueRecord(New AddSyncQueueRecordArgs With {.DocumentId = 42})
        ' Single throws unless exactly one item comes back, so this line expects document 42 to be
        ' the only document with unchecked queue rows.
        Console.WriteLine($"Queue rows of document 42: {String.Join(", ", queue.GetRecordSyncQueueProcessArgs("county", True).Single().QueueRecordIds)}")
        queue.WriteEventLog("Example run", EventLogEntryType.Information, True)
        Dim torrens As New TorrensCertificateService(connectionString)
        Dim certificate As New TorrensCertificateEntity With {.CertificateNumber = "T-" & Now.Ticks}
        torrens.AddTorrensCertificateEntity(certificate)
        Console.WriteLine($"Certificate {certificate.CertificateNumber}: id {torrens.GetCertificateID(certificate.CertificateNumber)}")
    End Sub
End Module
