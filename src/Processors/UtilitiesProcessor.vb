''' <summary>Reads the global options that the rest of the system keeps in GlobalOption.</summary>
Public Class UtilitiesProcessor
    Inherits ProcessorBase

    Public Sub New(Optional connectionString As String = DefaultConnectionString)
        MyBase.New(connectionString)
    End Sub

End Class
