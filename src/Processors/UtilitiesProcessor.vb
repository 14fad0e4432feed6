''' <summary>Reads the global options that the rest of the system keeps in GlobalOption.</summary>
Public Class UtilitiesProcessor
    Inherits ProcessorBase

    Public Sub New(Optional connectionString As String = DefaultConnectionString)
        MyBase.New(connectionString)
    End Sub

    Public Function GetGlobalOption(name As String) As String
        Return Scalar("SELECT Value FROM GlobalOption WHERE Name = @p0", name)
    End Function

End Class
