' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Departments.</summary>
    Public Class DepartmentService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>
        ''' Departments as combo items (value DepartmentId, text Name) sorted by name, after an
        ''' item (value 0, text AdditionalFirstItemText) when the criteria ask for one.
        ''' </summary>
        Public Function GetDepartmentsForSelection(criteria As DepartmentCriteria) As List(Of StandardComboBoxItem)
            Dim items = _store.Read(Function(s) s.Departments.
                                        OrderBy(Function(d) If(d.Name, String.Empty), StringComparer.OrdinalIgnoreCase).
                                        Select(Function(d) New StandardComboBoxItem(d.DepartmentId, d.Name)).ToList())
            If criteria IsNot Nothing AndAlso criteria.IncludeAdditionalItemFirst Then
                items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalFirstItemText, String.Empty)))
            End If
            Return items
        End Function

    End Class

End Namespace
