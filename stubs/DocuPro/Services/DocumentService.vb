' Stand-in for the maker's data library (DocuPro), written for this project.
Imports System.Data.SqlTypes
Imports System.IO
Imports DocuPro.Common.Entities
Imports DocuPro.Common.Enums
Imports DocuPro.Common.POCO
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Documents and everything hanging off them: instruments, parties, legals, images...</summary>
    Public Class DocumentService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

#Region "Look-ups"

        ''' <summary>True when the department holds a document with this number (case-insensitive).</summary>
        Public Function DoesDocumentExist(documentNumber As String, departmentId As Integer) As Boolean
            Return _store.Read(Function(s) _FindDocument(s, documentNumber, departmentId) IsNot Nothing)
        End Function

        ''' <summary>The id of the document with this number in the department, or 0 when there is none.</summary>
        Public Function GetDocumentIdByNumberAndDepartment(documentNumber As String, departmentId As Integer) As Integer
            Return _store.Read(Function(s)
                                   Dim found = _FindDocument(s, documentNumber, departmentId)
                                   Return If(found Is Nothing, 0, found.DocumentId)
                               End Function)
        End Function

        ''' <summary>
        ''' The document with this number in the department, with its document instruments
        ''' (primary first) and assessor numbers filled; Nothing when there is none.
        ''' </summary>
        Public Function GetDocument(documentNumber As String, departmentId As Integer) As DocumentEntity
            Return _store.Read(Function(s) _ReadDocument(s, _FindDocument(s, documentNumber, departmentId)))
        End Function

        ''' <summary>
        ''' The primary document instrument of a document. When no row is flagged primary, Nothing,
        ''' or with firstWhenNoPrimary the document's first instrument row.
        ''' </summary>
        Public Function GetPrimaryDocumentInstrumentEntity(documentId As Integer, firstWhenNoPrimary As Boolean) As DocumentInstrumentEntity
            Return _store.Read(Function(s)
                                   Dim rows = s.DocumentInstruments.Where(Function(di) di.DocumentId = documentId).OrderBy(Function(di) di.DocumentInstrumentId).ToList()
                                   Dim primary = rows.FirstOrDefault(Function(di) di.IsPrimary)
                                   If primary Is Nothing AndAlso firstWhenNoPrimary Then primary = rows.FirstOrDefault()
                                   Return Copy(primary)
                               End Function)
        End Function

        ''' <summary>
        ''' The instruments of a document with their names, primary first. applicationName names
        ''' the calling product and does not change the result.
        ''' </summary>
        Public Function GetDocumentInstruments(documentId As Integer, applicationName As String) As List(Of DocumentInstrument)
            Return _store.Read(Function(s)
                                   Return (From di In s.DocumentInstruments
                                           Where di.DocumentId = documentId
                                           Order By di.IsPrimary Descending, di.DocumentInstrumentId
                                           Let instrument = s.Instruments.FirstOrDefault(Function(i) i.InstrumentId = di.InstrumentId)
                                           Select New DocumentInstrument() With {
                                               .DocumentId = di.DocumentId,
                                               .InstrumentId = di.InstrumentId,
                                               .InstrumentName = If(instrument Is Nothing, Nothing, instrument.Name),
                                               .IsPrimary = di.IsPrimary
                                           }).ToList()
                               End Function)
        End Function

        ''' <summary>True when the document has an image row for this page number.</summary>
        Public Function DoesPageExist(documentId As Integer, pageNumber As Integer?) As Boolean
            Return _store.Read(Function(s) s.Images.Any(Function(i) i.DocumentId = documentId AndAlso Nullable.Equals(i.PageNumber, pageNumber)))
        End Function

        ''' <summary>
        ''' How many image rows the documents have together; with distinctPagesOnly a page number
        ''' stored twice for one document counts once.
        ''' </summary>
        Public Function GetTotalImageCountForDocuments(documentIds As List(Of Integer), distinctPagesOnly As Boolean) As Integer
            Return _store.Read(Function(s)
                                   Dim rows = s.Images.Where(Function(i) documentIds.Contains(i.DocumentId))
                                   If distinctPagesOnly Then
                                       Return rows.Select(Function(i) New With {Key i.DocumentId, Key i.PageNumber}).Distinct().Count()
                                   End If
                                   Return rows.Count()
                               End Function)
        End Function

#End Region

#Region "Saving documents"

        ''' <summary>
        ''' Inserts the document (DocumentId 0 and no document with its number in its department)
        ''' or updates the existing one (found by DocumentId, else by number and department; only
        ''' the values set on the given entity are written). Its document instruments and assessor
        ''' numbers and the given parties (with address and PT55 name), legals, related document,
        ''' PT55 record and birth/death record are saved as child rows: with removeChildRecords the
        ''' document's existing child rows are deleted first, otherwise the new ones are added to
        ''' them (a document instrument or assessor number already on the document is not added
        ''' twice). The ids handed out are written back onto the given entities. Returns "" on
        ''' success, otherwise the reason nothing was saved.
        ''' </summary>
        Public Function SaveDataIntegrationWizardDocument(document As DocumentEntity,
                                                          parties As List(Of PartyWithAddressAndPt55Party),
                                                          legals As List(Of LegalEntity),
                                                          relatedDocument As RelatedDocumentEntity,
                                                          pt55 As Pt55Entity,
                                                          birthAndDeath As BirthAndDeathEntity,
                                                          removeChildRecords As Boolean) As String
            Try
                Return _store.Change(Function(s) _SaveDocument(s, document, parties, legals, relatedDocument, pt55, birthAndDeath, removeChildRecords))
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>Saves a document and its child records, adding to any child records it already has.</summary>
        Public Function SaveDataIntegrationWizardDocumentAndChildRecords(document As DocumentEntity,
                                                                         parties As List(Of PartyWithAddressAndPt55Party),
                                                                         legals As List(Of LegalEntity),
                                                                         relatedDocument As RelatedDocumentEntity,
                                                                         pt55 As Pt55Entity,
                                                                         birthAndDeath As BirthAndDeathEntity) As String
            Return SaveDataIntegrationWizardDocument(document, parties, legals, relatedDocument, pt55, birthAndDeath, False)
        End Function

        ''' <summary>
        ''' Creates a document from the settings (instrument as its primary document instrument
        ''' when instrumentId is above 0) and gives it the images: each file is copied to
        ''' resourcePath\ImageEntity.RelativePath\ImageEntity.Filename and an image row is written.
        ''' A relative resourcePath is taken from the application folder. Returns "" on success or
        ''' the reason; nothing is saved when the document already exists or a copy fails.
        ''' fileNameFormat tells how the source file names were read and does not change what is stored.
        ''' </summary>
        Public Function SaveNewDocumentWithImages(images As List(Of DataIntegrationWizardImageToAdd),
                                                  documentNumber As String,
                                                  departmentId As Integer,
                                                  notes As String,
                                                  documentDate As Date?,
                                                  recordDate As Date,
                                                  instrumentId As Integer,
                                                  fileNameFormat As ImageFileNameFormat,
                                                  resourcePath As String) As String
            Try
                Return _store.Change(
                    Function(s)
                        If String.IsNullOrWhiteSpace(documentNumber) Then Return "The document has no document number."
                        If Not s.Departments.Any(Function(d) d.DepartmentId = departmentId) Then Return $"Department {departmentId} does not exist."
                        If _FindDocument(s, documentNumber, departmentId) IsNot Nothing Then Return $"Document {documentNumber} already exists in department {departmentId}."
                        If instrumentId > 0 AndAlso Not s.Instruments.Any(Function(i) i.InstrumentId = instrumentId) Then Return $"Instrument {instrumentId} does not exist."

                        Dim copyError = _CopyImageFiles(images, resourcePath)
                        If copyError <> String.Empty Then Return copyError

                        Dim now = DateTime.Now
                        Dim newDocument As New DocumentEntity() With {
                            .DocumentId = NextId(s.Documents, Function(d) d.DocumentId),
                            .DocumentNumber = documentNumber,
                            .DocumentNumberPadded = documentNumber.PadLeft(20, "0"c),
                            .DepartmentId = departmentId,
                            .Notes = notes,
                            .DocumentDate = If(documentDate.HasValue AndAlso documentDate.Value > SqlDateTime.MinValue.Value, documentDate, Nothing),
                            .DateRecorded = If(recordDate = Date.MinValue, CType(Nothing, Date?), recordDate),
                            .Source = "PAPER",
                            .ReceiptId = 0,
                            .Pages = 0,
                            .CreateDateTime = now,
                            .CreatorId = 1,
                            .LastModifiedDateTime = now,
                            .LastModificationId = 1
                        }
                        s.Documents.Add(newDocument)
                        If instrumentId > 0 Then
                            s.DocumentInstruments.Add(New DocumentInstrumentEntity() With {
                                .DocumentInstrumentId = NextId(s.DocumentInstruments, Function(di) di.DocumentInstrumentId),
                                .DocumentId = newDocument.DocumentId,
                                .InstrumentId = instrumentId,
                                .IsPrimary = True
                            })
                        End If
                        _AddImageRows(s, newDocument, images)
                        Return String.Empty
                    End Function)
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Gives an existing document new images: the document's image rows with the page numbers
        ''' of the new images are removed, each new file is copied as in SaveNewDocumentWithImages
        ''' and its image row written, and the document's page count updated. Image rows of other
        ''' pages stay. Returns "" on success or the reason nothing was saved.
        ''' </summary>
        Public Function RemoveExistingImagesAndAddNew(documentId As Integer, resourcePath As String, images As List(Of DataIntegrationWizardImageToAdd)) As String
            Try
                Return _store.Change(
                    Function(s)
                        Dim document = s.Documents.FirstOrDefault(Function(d) d.DocumentId = documentId)
                        If document Is Nothing Then Return $"Document id {documentId} does not exist."

                        Dim copyError = _CopyImageFiles(images, resourcePath)
                        If copyError <> String.Empty Then Return copyError

                        Dim newPages = If(images, New List(Of DataIntegrationWizardImageToAdd)).Where(Function(i) i.ImageEntity IsNot Nothing).Select(Function(i) i.ImageEntity.PageNumber).ToList()
                        s.Images.RemoveAll(Function(i) i.DocumentId = documentId AndAlso newPages.Any(Function(p) Nullable.Equals(p, i.PageNumber)))
                        _AddImageRows(s, document, images)
                        document.LastModifiedDateTime = DateTime.Now
                        Return String.Empty
                    End Function)
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

#End Region

#Region "Deleting"

        ''' <summary>
        ''' Permanently deletes the document with this number in the department and all its child
        ''' rows (document instruments, assessor numbers, parties with their addresses and PT55
        ''' names, legals, related documents, PT55 and birth/death records, image rows). Other
        ''' documents that refer to it keep the number but lose the id; receipt items and
        ''' transactions of it lose their DocumentId. Image files on disk are left. Returns "" on
        ''' success or the reason nothing was deleted.
        ''' </summary>
        Public Function DeleteDocument(documentNumber As String, departmentId As Integer) As String
            Try
                Return _store.Change(
                    Function(s)
                        Dim document = _FindDocument(s, documentNumber, departmentId)
                        If document Is Nothing Then Return $"Document {documentNumber} does not exist in department {departmentId}."
                        Dim id = document.DocumentId
                        _RemoveChildRows(s, id)
                        s.Images.RemoveAll(Function(i) i.DocumentId = id)
                        For Each reference In s.RelatedDocuments.Where(Function(r) r.RelatedDocumentId = id)
                            reference.RelatedDocumentId = 0
                            If String.IsNullOrWhiteSpace(reference.RelatedDocumentNumber) Then reference.RelatedDocumentNumber = document.DocumentNumber
                        Next
                        For Each item In s.ReceiptItems.Where(Function(r) SameId(r.DocumentId, id))
                            item.DocumentId = Nothing
                        Next
                        For Each transaction In s.Transactions.Where(Function(t) SameId(t.DocumentId, id))
                            transaction.DocumentId = Nothing
                        Next
                        s.Documents.Remove(document)
                        Return String.Empty
                    End Function)
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

#End Region

#Region "Private"

        Private Shared Function _FindDocument(s As MelriBexStore, documentNumber As String, departmentId As Integer) As DocumentEntity
            If String.IsNullOrWhiteSpace(documentNumber) Then Return Nothing
            Return s.Documents.Where(Function(d) SameId(d.DepartmentId, departmentId) AndAlso SameText(d.DocumentNumber, documentNumber)).
                OrderBy(Function(d) d.DocumentId).FirstOrDefault()
        End Function

        Private Shared Function _ReadDocument(s As MelriBexStore, stored As DocumentEntity) As DocumentEntity
            If stored Is Nothing Then Return Nothing
            Dim result = Copy(stored)
            result.DocumentInstruments = s.DocumentInstruments.Where(Function(di) di.DocumentId = stored.DocumentId).
                OrderByDescending(Function(di) di.IsPrimary).ThenBy(Function(di) di.DocumentInstrumentId).Select(Function(di) Copy(di)).ToList()
            result.AssessorNumbers = s.AssessorNumbers.Where(Function(a) a.DocumentId = stored.DocumentId).
                OrderBy(Function(a) a.Sort.GetValueOrDefault()).ThenBy(Function(a) a.AssessorNumberId).Select(Function(a) Copy(a)).ToList()
            Return result
        End Function

        Private Shared Function _SaveDocument(s As MelriBexStore,
                                              document As DocumentEntity,
                                              parties As List(Of PartyWithAddressAndPt55Party),
                                              legals As List(Of LegalEntity),
                                              relatedDocument As RelatedDocumentEntity,
                                              pt55 As Pt55Entity,
                                              birthAndDeath As BirthAndDeathEntity,
                                              removeChildRecords As Boolean) As String
            ' Checks first, so a refused save changes nothing.
            If document Is Nothing Then Return "No document was given to save."
            If String.IsNullOrWhiteSpace(document.DocumentNumber) Then Return "The document has no document number."
            If Not document.DepartmentId.HasValue Then Return "The document has no department."
            Dim departmentId = document.DepartmentId.Value
            If Not s.Departments.Any(Function(d) d.DepartmentId = departmentId) Then Return $"Department {departmentId} does not exist."
            Dim documentInstruments = If(document.DocumentInstruments, New List(Of DocumentInstrumentEntity)).Where(Function(di) di IsNot Nothing).ToList()
            For Each di In documentInstruments
                Dim instrumentId = di.InstrumentId
                If Not s.Instruments.Any(Function(i) i.InstrumentId = instrumentId) Then Return $"Instrument {instrumentId} does not exist."
            Next
            Dim legalRows = If(legals, New List(Of LegalEntity)).Where(Function(l) l IsNot Nothing).ToList()
            For Each legal In legalRows
                Dim cityId = legal.CityId.GetValueOrDefault()
                Dim subdivisionId = legal.SubdivisionId.GetValueOrDefault()
                If cityId > 0 AndAlso Not s.Cities.Any(Function(c) c.CityId = cityId) Then Return $"City {cityId} does not exist."
                If subdivisionId > 0 AndAlso Not s.Subdivisions.Any(Function(sd) sd.SubdivisionId = subdivisionId) Then Return $"Subdivision {subdivisionId} does not exist."
            Next

            Dim stored As DocumentEntity
            If document.DocumentId > 0 Then
                Dim id = document.DocumentId
                stored = s.Documents.FirstOrDefault(Function(d) d.DocumentId = id)
                If stored Is Nothing Then Return $"Document id {id} does not exist."
            Else
                stored = _FindDocument(s, document.DocumentNumber, departmentId)
            End If

            If stored Is Nothing Then
                stored = Copy(document)
                stored.DocumentId = NextId(s.Documents, Function(d) d.DocumentId)
                stored.AssessorNumbers = New List(Of AssessorNumberEntity)
                stored.DocumentInstruments = New List(Of DocumentInstrumentEntity)
                s.Documents.Add(stored)
            Else
                CopyValuesSet(document, stored, NameOf(DocumentEntity.DocumentId), NameOf(DocumentEntity.CreateDateTime), NameOf(DocumentEntity.CreatorId))
                stored.LastModifiedDateTime = If(document.LastModifiedDateTime, DateTime.Now)
                If removeChildRecords Then _RemoveChildRows(s, stored.DocumentId) Else _RemoveRowsSavedBefore(s, stored.DocumentId, parties, legals, relatedDocument, pt55, birthAndDeath)
            End If
            Dim documentId = stored.DocumentId
            document.DocumentId = documentId

            ' Document instruments: one primary per document, an existing primary is kept.
            For Each di In documentInstruments
                Dim same = s.DocumentInstruments.FirstOrDefault(Function(x) x.DocumentId = documentId AndAlso x.InstrumentId = di.InstrumentId AndAlso SameText(x.Book, di.Book) AndAlso SameText(x.Page, di.Page) AndAlso SameText(x.VolCert, di.VolCert))
                If same IsNot Nothing Then
                    di.DocumentInstrumentId = same.DocumentInstrumentId
                    di.DocumentId = documentId
                    Continue For
                End If
                Dim row = Copy(di)
                row.DocumentInstrumentId = NextId(s.DocumentInstruments, Function(x) x.DocumentInstrumentId)
                row.DocumentId = documentId
                If row.IsPrimary AndAlso s.DocumentInstruments.Any(Function(x) x.DocumentId = documentId AndAlso x.IsPrimary) Then row.IsPrimary = False
                s.DocumentInstruments.Add(row)
                di.DocumentInstrumentId = row.DocumentInstrumentId
                di.DocumentId = documentId
            Next

            For Each assessor In If(document.AssessorNumbers, New List(Of AssessorNumberEntity)).Where(Function(a) a IsNot Nothing)
                Dim same = s.AssessorNumbers.FirstOrDefault(Function(x) x.DocumentId = documentId AndAlso SameText(x.AssessorNumber1, assessor.AssessorNumber1))
                If same Is Nothing Then
                    same = Copy(assessor)
                    same.AssessorNumberId = NextId(s.AssessorNumbers, Function(x) x.AssessorNumberId)
                    same.DocumentId = documentId
                    s.AssessorNumbers.Add(same)
                End If
                assessor.AssessorNumberId = same.AssessorNumberId
                assessor.DocumentId = documentId
            Next

            For Each entry In If(parties, New List(Of PartyWithAddressAndPt55Party)).Where(Function(p) p IsNot Nothing AndAlso p.Party IsNot Nothing)
                Dim party = Copy(entry.Party)
                party.PartyId = NextId(s.Parties, Function(x) x.PartyId)
                party.DocumentId = documentId
                s.Parties.Add(party)
                entry.Party.PartyId = party.PartyId
                entry.Party.DocumentId = documentId
                If entry.PartyAddress IsNot Nothing Then
                    Dim address = Copy(entry.PartyAddress)
                    address.PartyAddressId = NextId(s.PartyAddresses, Function(x) x.PartyAddressId)
                    address.PartyId = party.PartyId
                    s.PartyAddresses.Add(address)
                    entry.PartyAddress.PartyAddressId = address.PartyAddressId
                    entry.PartyAddress.PartyId = party.PartyId
                End If
                If entry.PT55PartyNameEntity IsNot Nothing Then
                    Dim name = Copy(entry.PT55PartyNameEntity)
                    name.Pt55PartyNameId = NextId(s.Pt55PartyNames, Function(x) x.Pt55PartyNameId)
                    name.PartyId = party.PartyId
                    s.Pt55PartyNames.Add(name)
                    entry.PT55PartyNameEntity.Pt55PartyNameId = name.Pt55PartyNameId
                    entry.PT55PartyNameEntity.PartyId = party.PartyId
                End If
            Next

            For Each legal In legalRows
                Dim row = Copy(legal)
                row.LegalId = NextId(s.Legals, Function(x) x.LegalId)
                row.DocumentId = documentId
                s.Legals.Add(row)
                legal.LegalId = row.LegalId
                legal.DocumentId = documentId
            Next

            If relatedDocument IsNot Nothing Then
                Dim row = Copy(relatedDocument)
                row.RelatedDocId = NextId(s.RelatedDocuments, Function(x) x.RelatedDocId)
                row.DocumentId = documentId
                s.RelatedDocuments.Add(row)
                relatedDocument.RelatedDocId = row.RelatedDocId
                relatedDocument.DocumentId = documentId
            End If

            If pt55 IsNot Nothing Then
                Dim row = Copy(pt55)
                row.Pt55Id = NextId(s.Pt55Records, Function(x) x.Pt55Id)
                row.DocumentId = documentId
                s.Pt55Records.Add(row)
                pt55.Pt55Id = row.Pt55Id
                pt55.DocumentId = documentId
            End If

            If birthAndDeath IsNot Nothing Then
                Dim row = Copy(birthAndDeath)
                row.BirthAndDeathId = NextId(s.BirthsAndDeaths, Function(x) x.BirthAndDeathId)
                row.DocumentId = documentId
                s.BirthsAndDeaths.Add(row)
                birthAndDeath.BirthAndDeathId = row.BirthAndDeathId
                birthAndDeath.DocumentId = documentId
            End If

            Return String.Empty
        End Function

        ''' <summary>Deletes a document's child rows except its images.</summary>
        Private Shared Sub _RemoveChildRows(s As MelriBexStore, documentId As Integer)
            Dim partyIds = New HashSet(Of Integer)(s.Parties.Where(Function(p) p.DocumentId = documentId).Select(Function(p) p.PartyId))
            s.PartyAddresses.RemoveAll(Function(a) partyIds.Contains(a.PartyId))
            s.Pt55PartyNames.RemoveAll(Function(n) partyIds.Contains(n.PartyId))
            s.Parties.RemoveAll(Function(p) p.DocumentId = documentId)
            s.DocumentInstruments.RemoveAll(Function(di) di.DocumentId = documentId)
            s.AssessorNumbers.RemoveAll(Function(a) a.DocumentId = documentId)
            s.Legals.RemoveAll(Function(l) l.DocumentId = documentId)
            s.RelatedDocuments.RemoveAll(Function(r) r.DocumentId = documentId)
            s.Pt55Records.RemoveAll(Function(p) p.DocumentId = documentId)
            s.BirthsAndDeaths.RemoveAll(Function(b) b.DocumentId = documentId)
        End Sub

        ''' <summary>Deletes the rows that an earlier save of this document wrote for the given records (those with an id), so saving again replaces them.</summary>
        Private Shared Sub _RemoveRowsSavedBefore(s As MelriBexStore, documentId As Integer, parties As List(Of PartyWithAddressAndPt55Party), legals As List(Of LegalEntity),
                                                  relatedDocument As RelatedDocumentEntity, pt55 As Pt55Entity, birthAndDeath As BirthAndDeathEntity)
            Dim partyIds = New HashSet(Of Integer)(If(parties, New List(Of PartyWithAddressAndPt55Party)).Where(Function(p) p IsNot Nothing AndAlso p.Party IsNot Nothing AndAlso p.Party.PartyId > 0).Select(Function(p) p.Party.PartyId))
            s.PartyAddresses.RemoveAll(Function(a) partyIds.Contains(a.PartyId))
            s.Pt55PartyNames.RemoveAll(Function(n) partyIds.Contains(n.PartyId))
            s.Parties.RemoveAll(Function(p) p.DocumentId = documentId AndAlso partyIds.Contains(p.PartyId))
            Dim legalIds = New HashSet(Of Integer)(If(legals, New List(Of LegalEntity)).Where(Function(l) l IsNot Nothing AndAlso l.LegalId > 0).Select(Function(l) l.LegalId))
            s.Legals.RemoveAll(Function(l) l.DocumentId = documentId AndAlso legalIds.Contains(l.LegalId))
            If relatedDocument IsNot Nothing Then s.RelatedDocuments.RemoveAll(Function(r) r.DocumentId = documentId AndAlso r.RelatedDocId = relatedDocument.RelatedDocId)
            If pt55 IsNot Nothing Then s.Pt55Records.RemoveAll(Function(r) r.DocumentId = documentId AndAlso r.Pt55Id = pt55.Pt55Id)
            If birthAndDeath IsNot Nothing Then s.BirthsAndDeaths.RemoveAll(Function(b) b.DocumentId = documentId AndAlso b.BirthAndDeathId = birthAndDeath.BirthAndDeathId)
        End Sub

        ''' <summary>Copies every image file to its place under the resource folder; "" or the first failure.</summary>
        Private Shared Function _CopyImageFiles(images As List(Of DataIntegrationWizardImageToAdd), resourcePath As String) As String
            If images Is Nothing OrElse images.Count = 0 Then Return String.Empty
            If String.IsNullOrWhiteSpace(resourcePath) Then Return "No resource path is set for the images."
            For Each image In images
                If image Is Nothing OrElse image.ImageEntity Is Nothing Then Return "An image has no image record."
                If String.IsNullOrWhiteSpace(image.CurrentPathOnDisk) OrElse Not File.Exists(image.CurrentPathOnDisk) Then Return $"Image file {image.CurrentPathOnDisk} does not exist."
                If String.IsNullOrWhiteSpace(image.ImageEntity.Filename) Then image.ImageEntity.Filename = Path.GetFileName(image.CurrentPathOnDisk)
                Dim target = _ImageTargetPath(resourcePath, image.ImageEntity)
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    File.Copy(image.CurrentPathOnDisk, target, True)
                Catch ex As Exception
                    Return $"Image file {image.CurrentPathOnDisk} could not be copied to {target}: {ex.Message}"
                End Try
            Next
            Return String.Empty
        End Function

        ''' <summary>resourcePath\RelativePath\Filename; a relative resource path starts at the application folder.</summary>
        Private Shared Function _ImageTargetPath(resourcePath As String, image As ImageEntity) As String
            Dim root = resourcePath.Trim()
            If Not Path.IsPathRooted(root) Then root = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, root)
            Dim relative = If(image.RelativePath, String.Empty).Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar).Trim(Path.DirectorySeparatorChar)
            Return Path.Combine(root, relative, image.Filename)
        End Function

        Private Shared Sub _AddImageRows(s As MelriBexStore, document As DocumentEntity, images As List(Of DataIntegrationWizardImageToAdd))
            For Each image In If(images, New List(Of DataIntegrationWizardImageToAdd))
                Dim row = Copy(image.ImageEntity)
                row.ImageId = NextId(s.Images, Function(x) x.ImageId)
                row.DocumentId = document.DocumentId
                If Not row.LastModified.HasValue Then row.LastModified = DateTime.Now
                s.Images.Add(row)
                image.ImageEntity.ImageId = row.ImageId
                image.ImageEntity.DocumentId = document.DocumentId
            Next
            Dim documentId = document.DocumentId
            document.Pages = s.Images.Where(Function(i) i.DocumentId = documentId).Select(Function(i) i.PageNumber).Distinct().Count()
        End Sub

#End Region

    End Class

End Namespace
