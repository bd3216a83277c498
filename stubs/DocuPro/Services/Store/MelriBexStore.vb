' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Entities

Namespace DocuPro.Services.Store

    ''' <summary>
    ''' Everything one database holds, one list per table. A whole store is one XML file
    ''' (XmlSerializer, root element MelriBexStore); see StoreFile for where that file lives.
    ''' Each list element is named after its row type, e.g. Documents/DocumentEntity.
    ''' DocumentEntity.AssessorNumbers and .DocumentInstruments are not written inside a document:
    ''' those rows live in the AssessorNumbers and DocumentInstruments lists, keyed by DocumentId.
    ''' </summary>
    Public Class MelriBexStore
        Public Property Options As New List(Of OptionRow)
        Public Property FieldMetadata As New List(Of FieldMetadataRow)
        Public Property Departments As New List(Of DepartmentEntity)
        Public Property Instruments As New List(Of InstrumentEntity)
        Public Property Cities As New List(Of CityEntity)
        Public Property Subdivisions As New List(Of SubdivisionEntity)
        Public Property TownshipRangeSections As New List(Of TownshipRangeSectionRow)
        Public Property Customers As New List(Of CustomerEntity)
        Public Property Documents As New List(Of DocumentEntity)
        Public Property DocumentInstruments As New List(Of DocumentInstrumentEntity)
        Public Property AssessorNumbers As New List(Of AssessorNumberEntity)
        Public Property Parties As New List(Of PartyEntity)
        Public Property PartyAddresses As New List(Of PartyAddressEntity)
        Public Property Pt55PartyNames As New List(Of Pt55PartyNameEntity)
        Public Property Pt55Records As New List(Of Pt55Entity)
        Public Property Legals As New List(Of LegalEntity)
        Public Property RelatedDocuments As New List(Of RelatedDocumentEntity)
        Public Property BirthsAndDeaths As New List(Of BirthAndDeathEntity)
        Public Property Images As New List(Of ImageEntity)
        Public Property Receipts As New List(Of ReceiptEntity)
        Public Property ReceiptItems As New List(Of ReceiptItemEntity)
        Public Property Transactions As New List(Of TransactionEntity)
    End Class

    ''' <summary>One row of the options table: a named setting such as resource_path.</summary>
    Public Class OptionRow
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' Column description for one table/entity property: the SQL type ("varchar", "char", "date",
    ''' "datetime", "int", "money", "bit") and its length ("n/a" or a number as text).
    ''' </summary>
    Public Class FieldMetadataRow
        Public Property TableName As String
        Public Property PropertyName As String
        Public Property ColumnName As String
        Public Property DataType As String
        Public Property MaxLength As String
    End Class

    ''' <summary>One row of the township/range/section table.</summary>
    Public Class TownshipRangeSectionRow
        Public Property TownshipRangeSectionID As Integer
        Public Property Township As String
        Public Property TownshipDirection As String
        Public Property Range As String
        Public Property RangeDirection As String
        Public Property Section As String
    End Class

End Namespace
