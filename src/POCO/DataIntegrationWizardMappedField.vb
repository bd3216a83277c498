' Describes one column of the data file and the MelriBex field it is mapped to. FieldIndex is the
' column's position in a split line, and it is the value the validators use to pick a line part.
' The class is marked Serializable.
Imports System.ComponentModel
Imports DevExpress.XtraEditors.Mask.Design
Imports DocuPro.Common.Core
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO

Namespace POCO
    <Serializable>
    Public Class DataIntegrationWizardMappedField
        Public Sub New()
        End Sub

        Public Sub New(fieldName As String)
            Me.FileFieldName = fieldName
        End Sub

        Public Property FileFieldName As String
        Public Property MappedMelriBexField As MelriBexField
        Public Property FieldIndex As Integer

        ''' <summary>
        ''' Returns the mapped field's enum description, or an empty string when nothing is mapped
        ''' or the mapping is None.
        ''' </summary>
        Public ReadOnly Property FieldName As String
            Get
                Dim result As String = String.Empty
                If Me.MappedMelriBexField IsNot Nothing AndAlso Me.MappedMelriBexField.Field <> Enums.DataIntegrationWizardMelriBexFields.None Then
                    result = EnumHelpers.GetEnumDescription(CType(Me.MappedMelriBexField.Field, Enums.DataIntegrationWizardMelriBexFields))
                End If
                Return result
            End Get
        End Property
    End Class
End Namespace
