' Stand-in for the maker's data library (DocuPro), written for this project.
Namespace DocuPro.Common.Criteria

    ''' <summary>Options for listing instruments for selection.</summary>
    Public Class InstrumentCriteria
        ''' <summary>Put an extra item (value 0, text AdditionalItemFirstText) before the instruments.</summary>
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalItemFirstText As String
    End Class

End Namespace
