Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO.iDocCounty

''' <summary>Keeps the historical index tree and its image files, and exports them.</summary>
Public Class HistoricalIndexProcessor
    Inherits ProcessorBase

    ' @p0: whether restricted listings go too.
    Private Const Exported = "FROM HistoricalIndex WHERE IsRemoved = 0 AND (IsRestricted = 0 OR @p0)"
    ''' <summary>
    ''' This is SQL text spliced into statements, not a bound value, so the database clock sets
    ''' LastModified. Sync queueing later compares it by day.
    ''' </summary>
    Private Const Stamp = "datetime('now', 'localtime')"

    Public Sub New(Optional connectionString As String = DefaultConnectionString)
        MyBase.New(connectionString)
    End Sub

    ' Id 0 becomes NULL: a new row.
    Public Sub SaveListing(ByRef e As HistoricalIndexListingEntity)
        ' INSERT OR REPLACE with positional VALUES expects the table's columns in this order, with
        ' LastModified last. An existing id replaces the whole row, which restamps LastModified.
        ' Id 0 becomes NULL, so SQLite assigns a new rowid. last_insert_rowid returns the id in
        ' both cases, and that id is written back to the entity: saving a new listing into an
        ' empty table gives 1.
        e.HistoricalIndexId = Scalar($"INSERT OR REPLACE INTO HistoricalIndex VALUES (NULLIF(@p0, 0), @p1, @p2, @p3, @p4, {Stamp}); SELECT last_insert_rowid()",
            e.HistoricalIndexId, e.ParentId, e.Name, e.IsRemoved, e.IsRestricted)
    End Sub

    Public Sub SaveImage(ByRef e As HistoricalIndexImageEntity)
        ' This works like SaveListing. Because an existing id replaces its row, FixFileNames can
        ' use it to store a new file name under the same image id.
        e.HistoricalIndexImageId = Scalar("INSERT OR REPLACE INTO HistoricalIndexImage VALUES (NULLIF(@p0, 0), @p1, @p2, @p3); SELECT last_insert_rowid()",
            e.HistoricalIndexImageId, e.HistoricalIndexId, e.FileName, e.PageNumber)
    End Sub

    Public Function GetParentId(historicalIndexId As Integer) As Integer?
        Dim parentId = Scalar("SELECT ParentId FROM HistoricalIndex WHERE HistoricalIndexId = @p0", historicalIndexId)
        ' Scalar gives Nothing both for a NULL ParentId and for an unknown id, so a top-level
        ' listing and a missing one look the same.
        Return If(parentId Is Nothing, New Integer?, CInt(parentId))
    End Function

    Public Function IsNameUsed(parentId As Integer?, historicalIndexId As Integer, name As String) As Boolean
        ' IS matches NULL to NULL, so top-level siblings are compared too. Leaving out the
        ' listing's own id lets it keep its name; pass 0 for an unsaved listing. NOCASE makes
        ' "OLD" match "Old".
        Return Scalar("SELECT COUNT(*) FROM HistoricalIndex WHERE ParentId IS @p0 AND HistoricalIndexId <> @p1 AND Name = @p2 COLLATE NOCASE",
            parentId, historicalIndexId, name) > 0
    End Function

    Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
        ' None of these single-field updates touch LastModified. Only SaveListing and
        ' UpdateHistoricalIndexLastModified do, and the sync queue selects listings by that
        ' column.
        Execute("UPDATE HistoricalIndex SET IsRemoved = @p1 WHERE HistoricalIndexId = @p0", historicalIndexId, removed)
    End Sub

    Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, restricted As Boolean)
        Execute("UPDATE HistoricalIndex SET IsRestricted = @p1 WHERE HistoricalIndexId = @p0", historicalIndexId, restricted)
    End Sub

    Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
        Execute("UPDATE HistoricalIndex SET Name = @p1 WHERE HistoricalIndexId = @p0", historicalIndexId, name)
    End Sub

    Public Sub UpdateHistoricalIndexLastModified(historicalIndexId As Integer)
        Execute($"UPDATE HistoricalIndex SET LastModified = {Stamp} WHERE HistoricalIndexId = @p0", historicalIndexId)
    End Sub

    Public Function GetListingsCount() As Integer
        ' The count includes removed and restricted listings.
        Return Scalar("SELECT COUNT(*) FROM HistoricalIndex")
    End Function

    Public Function GetImagesCount() As Integer
        Return Scalar("SELECT COUNT(*) FROM HistoricalIndexImage")
    End Function

    Public Sub TruncateTables()
        ' Only rows are deleted. Image files on disk stay where they are.
        Execute("DELETE FROM HistoricalIndexImage; DELETE FROM HistoricalIndex")
    End Sub

    Public Sub DeleteImage(e As HistoricalIndexImageEntity, resourcePath As String)
        ' The file goes first, then the row. File.Delete raises no error for a file that is
        ' already gone, so such a row is still removed.
        File.Delete(Path.Combine(resourcePath, e.FileName))
        Execute("DELETE FROM HistoricalIndexImage WHERE HistoricalIndexImageId = @p0", e.HistoricalIndexImageId)
    End Sub

    Public Sub DeleteListingImages(listingId As Integer, resourcePath As String)
        ' The image list is read once, before any deletion starts.
        Images(listingId).ForEach(Sub(image) DeleteImage(image, resourcePath))
    End Sub

    Public Sub FixFileNames(listingId As Integer, resourcePath As String)
        Dim position = 0
        For Each image In Images(listingId)
            position += 1
            ' Position counts from 1 in page order, is padded to four digits and keeps the old
            ' extension. A listing 1 with a.jpg at page 1 and b.tif at page 2 gets 1-0001.jpg and
            ' 1-0002.tif.
            Dim name = $"{listingId}-{position:0000}{Path.GetExtension(image.FileName)}"
            ' Files that already have the right name are neither moved nor saved.
            If name <> image.FileName Then
                File.Move(Path.Combine(resourcePath, image.FileName), Path.Combine(resourcePath, name))
                image.FileName = name
                SaveImage(image)
            End If
        Next
    End Sub

    Private Function Images(listingId As Integer) As List(Of HistoricalIndexImageEntity)
        ' The column positions assume the table's order: image id, listing id, file name, page.
        Return Rows("SELECT * FROM HistoricalIndexImage WHERE HistoricalIndexId = @p0 ORDER BY PageNumber", listingId).
            Select(Function(row) New HistoricalIndexImageEntity With {.HistoricalIndexImageId = row(0), .HistoricalIndexId = row(1), .FileName = row(2), .PageNumber = row(3)}).ToList()
    End Function

    Public Function GetExportMax(args As ExportHistoricalIndexArgs) As Integer
        ' The count covers listings only; exported images are not counted.
        Return Scalar("SELECT COUNT(*) " & Exported, args.IncludeRestricted)
    End Function

    Public Sub ExportHistoricalIndex(args As ExportHistoricalIndexArgs)
        Export(args.ExportPath, args.IncludeRestricted)
    End Sub

    Public Function ExportHistoricalIndexInformation(exportPath As String) As iDocHistoricalIndexExportResults
        ' This export always leaves restricted listings out.
        Return Export(exportPath, False)
    End Function

    Private Function Export(exportPath As String, includeRestricted As Boolean) As iDocHistoricalIndexExportResults
        ' CreateDirectory also succeeds when the folder already exists.
        Directory.CreateDirectory(exportPath)
        Dim write = Function(fileName As String, sql As String)
                        ' The lambda binds includeRestricted as @p0 for both queries. Values are
                        ' joined with tabs, and Nothing becomes an empty field, so a top-level
                        ' listing writes as "1", tab, tab, "Deeds".
                        Dim lines = Rows(sql, includeRestricted).Select(Function(row) String.Join(vbTab, row)).ToArray()
                        File.WriteAllLines(Path.Combine(exportPath, fileName), lines)
                        Return lines.Length
                    End Function
        ' Images go out only for listings that pass the same filter, through the subquery.
        ' WriteAllLines overwrites files left by an earlier export.
        Return New iDocHistoricalIndexExportResults With {
            .ListingCount = write("HistoricalIndex.txt", $"SELECT HistoricalIndexId, ParentId, Name {Exported} ORDER BY HistoricalIndexId"),
            .ImageCount = write("HistoricalIndexImages.txt", $"SELECT HistoricalIndexId, FileName, PageNumber FROM HistoricalIndexImage WHERE HistoricalIndexId IN (SELECT HistoricalIndexId {Exported}) ORDER BY HistoricalIndexId, PageNumber")}
    End Function

End Class
