' Provides two containers. IterateMappedFieldArgs bundles the entity objects for one document and
' its related records, and IterateMappedFieldsResults carries flags saying which of those related
' records should be added and whether the document should be updated. By default the flags add
' nothing and update the document.
Imports DocuPro.Common.Entities

Namespace POCO
   Public Class IterateMappedFieldArgs
      ''' <summary>
      ''' Only Document and DocInstrument are created here, and every other entity property starts
      ''' as Nothing until assigned.
      ''' </summary>
      Public Sub New()

         Document = New DocumentEntity
         DocInstrument = New DocumentInstrumentEntity
      End Sub
      Public Property Document As DocumentEntity
      Public Property Grantee As PartyEntity
      Public Property Grantor As PartyEntity
      Public Property Image As ImageEntity
      Public Property AssessorNumber As AssessorNumberEntity
      Public Property RelatedDoc As RelatedDocumentEntity
      Public Property Legal As Legal
      Public Property DocInstrument As DocumentInstrumentEntity
      Public Property GrantorAddress As PartyAddressEntity
      Public Property GranteeAddress As PartyAddressEntity
      Public Property BirthDeathEntity As BirthAndDeathEntity
      Public Property PT55Entity As Pt55Entity
   End Class

   Public Class IterateMappedFieldsResults
      ''' <summary>
      ''' ShouldUpdateDocument is the only flag set True. ShouldAddBirth, ShouldAddDeath and
      ''' ShouldAddPT55 are not assigned here and keep the Boolean default of False.
      ''' </summary>
      Public Sub New()
         ShouldAddGrantor = False
         ShouldAddGrantee = False
         ShouldAddLegal = False
         ShouldAddAssessorNumber = False
         ShouldAddRelated = False
         ShouldAddGrantorAddress = False
         ShouldAddGranteeAddress = False
         ShouldUpdateDocument = True
      End Sub
      Public Property ShouldAddGrantor As Boolean
      Public Property ShouldAddGrantee As Boolean
      Public Property ShouldAddLegal As Boolean
      Public Property ShouldAddAssessorNumber As Boolean
      Public Property ShouldAddRelated As Boolean
      Public Property ShouldAddGrantorAddress As Boolean
      Public Property ShouldAddGranteeAddress As Boolean
      Public Property ShouldUpdateDocument As Boolean
      Public Property ShouldAddBirth As Boolean
      Public Property ShouldAddDeath As Boolean
      Public Property ShouldAddPT55 As Boolean
   End Class
End Namespace
