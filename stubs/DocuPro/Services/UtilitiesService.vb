' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.POCO
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Database options and column descriptions.</summary>
    Public Class UtilitiesService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>The value of the named option (name case-insensitive); "" when the option is not set.</summary>
        Public Function GetOption(criteria As OptionCriteria) As String
            If criteria Is Nothing OrElse String.IsNullOrWhiteSpace(criteria.Name) Then Return String.Empty
            Return _store.Read(Function(s)
                                   Dim found = s.Options.FirstOrDefault(Function(o) SameText(o.Name, criteria.Name))
                                   Return If(found Is Nothing OrElse found.Value Is Nothing, String.Empty, found.Value)
                               End Function)
        End Function

        ''' <summary>
        ''' Fills DataType and MaxLength of the field from the field-metadata row for its
        ''' TableName and PropertyFieldName (case-insensitive; a field without a property name is
        ''' matched by its MelriBexFieldName column instead) and returns the same field. A column
        ''' with no metadata row is described as "varchar" with MaxLength "n/a" unless the field
        ''' already carries a type.
        ''' </summary>
        Public Function LoadMelriBexField(field As MelriBexField) As MelriBexField
            If field Is Nothing Then Return Nothing
            Dim row = _store.Read(
                Function(s)
                    If Not String.IsNullOrWhiteSpace(field.PropertyFieldName) Then
                        Return s.FieldMetadata.FirstOrDefault(Function(m) SameText(m.TableName, field.TableName) AndAlso SameText(m.PropertyName, field.PropertyFieldName))
                    End If
                    If Not String.IsNullOrWhiteSpace(field.MelriBexFieldName) Then
                        Return s.FieldMetadata.FirstOrDefault(Function(m) SameText(m.TableName, field.TableName) AndAlso SameText(m.ColumnName, field.MelriBexFieldName))
                    End If
                    Return Nothing
                End Function)
            If row IsNot Nothing Then
                field.DataType = row.DataType
                field.MaxLength = If(String.IsNullOrWhiteSpace(row.MaxLength), "n/a", row.MaxLength)
            ElseIf String.IsNullOrWhiteSpace(field.DataType) Then
                field.DataType = "varchar"
                field.MaxLength = "n/a"
            End If
            Return field
        End Function

    End Class

End Namespace
