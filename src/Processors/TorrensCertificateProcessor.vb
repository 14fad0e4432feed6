Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups

''' <summary>Keeps Torrens certificates and reads their types and options.</summary>
Public Class TorrensCertificateProcessor
    Inherits ProcessorBase

    Public Sub New(Optional connectionString As String = DefaultConnectionString)
        MyBase.New(connectionString)
    End Sub

    Public Sub AddTorrensCertificateEntity(e As TorrensCertificateEntity)
        ' The id column gets NULL, so the database assigns it, and the new id is written back to
        ' the entity. The values go in by position: number, then type id.
        e.TorrensCertificateId = Scalar("INSERT INTO TorrensCertificate VALUES (NULL, @p0, @p1); SELECT last_insert_rowid()", e.CertificateNumber, e.TorrensCertificateTypeId)
    End Sub

    Public Function GetCertificateID(certificateNumber As String) As Integer
        ' Gives 0 when no certificate has the number.
        Return If(Scalar("SELECT TorrensCertificateId FROM TorrensCertificate WHERE CertificateNumber = @p0", certificateNumber), 0)
    End Function

    Public Function GetCertificateTypesForSelection(criteria As TorrensCertificateLookupItemCriteria) As List(Of StandardComboBoxItem)
        Return Rows("SELECT TorrensCertificateTypeId, Description FROM TorrensCertificateType WHERE IsActive = 1 OR @p0 ORDER BY Description", criteria.IncludeInactive).
            Select(Function(row) New StandardComboBoxItem With {.Value = row(0), .Text = row(1)}).ToList()
    End Function

    Public Function GetCertificateInternalTypeForCertificateType(certificateTypeId As Integer) As TorrensCertificateInternalTypes
        ' A type id that is not found gives None, which is 0.
        Return If(Scalar("SELECT InternalType FROM TorrensCertificateType WHERE TorrensCertificateTypeId = @p0", certificateTypeId), TorrensCertificateInternalTypes.None)
    End Function

    Public Function GetAutoDocumentIndexingOption() As Boolean
        ' Only the exact text "1" counts. A missing option is Nothing, which VB compares as empty
        ' text, so it reads as False.
        Return GetGlobalOption("auto_document_indexing") = "1"
    End Function

End Class
