' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace Utilities.Classes.Core

    ''' <summary>A database the user can pick: display name, server, database and connection string.</summary>
    <Serializable>
    Public Class DatabaseConnectionInfo
        Public Property Name As String
        Public Property Server As String
        Public Property Database As String
        Public Property ConnectionString As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

End Namespace
