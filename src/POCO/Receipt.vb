' Holds one delimited import line that should become a receipt against an existing document,
' together with the checks and the save that turn it into database records. The constructor works
' out which column positions carry customer name, charge total and instrument name or code from
' the wizard's mapped fields, and creates the four services. AnalyzeReceiptLine only parses the
' line and flags format problems. ValidateReceiptLine parses it again and looks up the document,
' instrument, primary document instrument and customer, leaving ShouldAdd True only when every
' lookup succeeds. SaveReceipt then builds the receipt, one item and two offsetting transactions
' from the values ValidateReceiptLine stored.
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services

Namespace POCO
    Public Class Receipt

#Region " Properties "

        ''' <summary>
        ''' Set only in the constructor, through the backing fields, according to whether the wizard
        ''' settings map an instrument name or code column.
        ''' </summary>
        Public ReadOnly Property InstrumentNameMapped As Boolean
        Public ReadOnly Property InstrumentCodeMapped As Boolean
        ''' <summary>
        ''' Holds the full exception text caught by ValidateReceiptLine or SaveReceipt, or else the
        ''' string ReceiptService.AddReceipt returns.
        ''' </summary>
        Public Property ProcessingExceptionText As String
        Public Property SaveExceptionText As String
        Public Property DocumentNumber As String
        Public Property CustomerName As String
        Public Property InstrumentName As String
        Public Property InstrumentCode As String
        Public Property ChargeTotal As Decimal?
        ''' <summary>
        ''' Raw trimmed text of the charge column; ChargeTotal is set only when this text passes
        ''' IsNumeric, so it stays Nothing for blank or non-numeric input.
        ''' </summary>
        Public Property MappedChargeTotal As String
        Public Property HasMappedCustomerNamePopulated As Boolean
        Public Property IsMissingInstrumentNameOrCode As Boolean
        Public Property IsMissingChargeTotal As Boolean
        Public Property HasInvalidChargeTotal As Boolean
        ''' <summary>
        ''' The single result of ValidateReceiptLine: it starts False, becomes True only for a
        ''' positive charge, and any failed lookup or caught exception sets it back to False.
        ''' </summary>
        Public Property ShouldAdd As Boolean
        Public Property LineNumber As Integer
        Public Property ReceiptEntity As ReceiptEntity
        Public Property DoesDocumentExist As Boolean
        Public Property DoesInstrumentExist As Boolean
        Public Property DoesMappedInstrumentMatchDocumentInstrument As Boolean
        Public Property InstrumentId As Integer
        Public Property DocumentId As Integer
        Public Property CustomerId As Integer?
        Public Property CustomerExistsInMelriBex As Boolean
        Public Property DocumentInstrument As String
        Private Property UserSettings As DataIntegrationWizardSettings
        ''' <summary>
        ''' Zero-based positions into the split line array; for an unmapped instrument column the
        ''' index stays 0.
        ''' </summary>
        Private Property ChargeTotalFieldIndex As Integer
        Private Property CustomerNameFieldIndex As Integer
        Private Property InstrumentNameFieldIndex As Integer
        Private Property InstrumentCodeFieldIndex As Integer
        Private ReadOnly Property DocumentService As DocumentService
        Private ReadOnly Property ReceiptService As ReceiptService
        Private ReadOnly Property InstrumentService As InstrumentService
        Private ReadOnly Property CustomerService As CustomerService
        ''' <summary>
        ''' Copied from the matched document during validation and later used as the receipt date.
        ''' </summary>
        Private Property DocumentDateRecorded As Date?

#End Region

#Region " Constructor "

        Public Sub New(mappedDocumentNumber As String, wizardSettings As DataIntegrationWizardSettings, connectionString As String)

            DocumentNumber = mappedDocumentNumber
            UserSettings = wizardSettings
            ' The lookup flags start True, so a line is reported as failing a check only when
            ' ValidateReceiptLine actually ran that check and it failed.
            DoesDocumentExist = True
            DoesMappedInstrumentMatchDocumentInstrument = True
            ShouldAdd = False
            CustomerExistsInMelriBex = True
            HasMappedCustomerNamePopulated = False

            ' --- Isolate mapped fields - only bother with those that we will need for receipts ---
            Dim mappedInstrumentName As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentName)
            ' SingleOrDefault throws if two mapped fields target the same field and returns
            ' Nothing if none does; instrument name and code may each be absent.
            Dim mappedInstrumentCode As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.InstrumentCode)
            Dim mappedCustomerName As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.CustomerName)
            Dim mappedChargeTotal As DataIntegrationWizardMappedField = UserSettings.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedMelriBexField IsNot Nothing AndAlso item.MappedMelriBexField.Field = Enums.DataIntegrationWizardMelriBexFields.ChargeTotal)

            ' Customer name and charge total must both be mapped: if either lookup returned
            ' Nothing, reading FieldIndex here throws a NullReferenceException out of the
            ' constructor.
            CustomerNameFieldIndex = mappedCustomerName.FieldIndex
            ChargeTotalFieldIndex = mappedChargeTotal.FieldIndex

            ' An unmapped instrument index stays 0, which is also a valid column, so the Mapped
            ' flags rather than the indexes decide whether those columns are read.
            If mappedInstrumentName IsNot Nothing OrElse mappedInstrumentCode IsNot Nothing Then
                If mappedInstrumentName IsNot Nothing Then
                    _InstrumentNameMapped = True
                    InstrumentNameFieldIndex = mappedInstrumentName.FieldIndex
                End If
                If mappedInstrumentCode IsNot Nothing Then
                    _InstrumentCodeMapped = True
                    InstrumentCodeFieldIndex = mappedInstrumentCode.FieldIndex
                End If
            End If

            ' Each service is built from the same connection string and kept for the life of this
            ' object.
            _DocumentService = New DocumentService(connectionString)
            _InstrumentService = New InstrumentService(connectionString)
            _CustomerService = New CustomerService(connectionString)
            _ReceiptService = New ReceiptService(connectionString)

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Parses the line for format problems without any database calls. A field whose index lies
        ''' beyond the end of lineParts is left unchanged. For example, with ChargeTotalFieldIndex 3
        ''' and a two-element array, MappedChargeTotal keeps its earlier value, and if that is
        ''' empty, IsMissingChargeTotal becomes True.
        ''' </summary>
        Public Sub AnalyzeReceiptLine(lineParts As String(), fileLineNumber As Integer)
            LineNumber = fileLineNumber
            If lineParts.Length > CustomerNameFieldIndex Then CustomerName = lineParts(CustomerNameFieldIndex).Trim
            If lineParts.Length > ChargeTotalFieldIndex Then MappedChargeTotal = lineParts(ChargeTotalFieldIndex).Trim

            If Me.InstrumentNameMapped OrElse Me.InstrumentCodeMapped Then
                ' When both columns are mapped, only the name column is read, so InstrumentCode
                ' stays empty and the missing check depends on the name alone.
                If Me.InstrumentNameMapped Then
                    If lineParts.Length > InstrumentNameFieldIndex Then InstrumentName = lineParts(InstrumentNameFieldIndex).Trim
                ElseIf Me.InstrumentCodeMapped Then
                    If lineParts.Length > InstrumentCodeFieldIndex Then InstrumentCode = lineParts(InstrumentCodeFieldIndex).Trim
                End If
                ' The flag becomes True only when both name and code are blank.
                Me.IsMissingInstrumentNameOrCode = String.IsNullOrWhiteSpace(Me.InstrumentName) AndAlso String.IsNullOrWhiteSpace(Me.InstrumentCode)
            End If

            If Not String.IsNullOrWhiteSpace(CustomerName) Then HasMappedCustomerNamePopulated = True

            ' The three branches exclude each other: for " 12.50 " the trimmed text passes
            ' IsNumeric and ChargeTotal becomes 12.5, while for "abc" only HasInvalidChargeTotal
            ' is set.
            If String.IsNullOrWhiteSpace(MappedChargeTotal) Then
                IsMissingChargeTotal = True
            ElseIf Not IsNumeric(MappedChargeTotal) Then
                HasInvalidChargeTotal = True
            Else
                ChargeTotal = CDec(MappedChargeTotal)
            End If
        End Sub

        ''' <summary>
        ''' Repeats the parsing, then checks against the database in order: document, instrument,
        ''' primary document instrument, then customer. It stops at the first failure by leaving
        ''' ShouldAdd False and setting the matching flag.
        ''' </summary>
        Public Sub ValidateReceiptLine(lineParts As String(), fileLineNumber As Integer)
            Try
                ' Created once and reused on later calls; SaveReceipt fills in its fields.
                If ReceiptEntity Is Nothing Then ReceiptEntity = New ReceiptEntity

                LineNumber = fileLineNumber

                ' --- Get information from row ---
                If lineParts.Length > CustomerNameFieldIndex Then CustomerName = lineParts(CustomerNameFieldIndex).Trim
                If lineParts.Length > ChargeTotalFieldIndex Then
                    MappedChargeTotal = lineParts(ChargeTotalFieldIndex).Trim
                    If IsNumeric(MappedChargeTotal) Then
                        ChargeTotal = CDec(MappedChargeTotal)
                        ' A zero, negative or non-numeric charge leaves ShouldAdd False and skips
                        ' every lookup below; for example, "0.00" parses but gives False.
                        ShouldAdd = ChargeTotal.Value > 0
                    End If
                End If

                If ShouldAdd Then
                    If InstrumentNameMapped Then
                        If lineParts.Length > InstrumentNameFieldIndex Then InstrumentName = lineParts(InstrumentNameFieldIndex).Trim
                    ElseIf InstrumentCodeMapped Then
                        If lineParts.Length > InstrumentCodeFieldIndex Then InstrumentCode = lineParts(InstrumentCodeFieldIndex).Trim
                    Else
                        ' With no instrument column mapped, the default instrument name from the
                        ' wizard's first shared settings page is used for every line.
                        InstrumentName = UserSettings.SharedSettingsPage1.InstrumentName
                    End If

                    ' The document must already exist under this number in the configured
                    ' department; a receipt is never created for an unknown document.
                    Dim existingDocument As DocumentEntity = _DocumentService.GetDocument(DocumentNumber, UserSettings.SharedSettingsPage1.DepartmentId)

                    If existingDocument Is Nothing Then
                        ShouldAdd = False
                        DoesDocumentExist = False
                    Else
                        DocumentDateRecorded = existingDocument.DateRecorded
                        DocumentId = existingDocument.DocumentId

                        ' --- determine whether the instrument exists ---
                        Dim existingInstrument As InstrumentEntity = Nothing
                        ' Looks up by name when a name column is mapped or when neither column is
                        ' mapped (the default-name case), and by code only when just the code
                        ' column is mapped.
                        If InstrumentNameMapped OrElse Not InstrumentCodeMapped Then
                            existingInstrument = InstrumentService.GetInstrumentByName(Me.InstrumentName)
                        ElseIf InstrumentCodeMapped Then
                            existingInstrument = InstrumentService.GetInstrumentByCode(Me.InstrumentCode)
                        End If
                        If existingInstrument Is Nothing Then
                            DoesInstrumentExist = False
                            ShouldAdd = False
                        Else
                            ShouldAdd = True
                            DoesInstrumentExist = True
                            InstrumentId = existingInstrument.InstrumentId

                            ' --- compare identified instrument with existing document's instrument ---
                            Dim documentInstruments As List(Of DocumentInstrument) = DocumentService.GetDocumentInstruments(Me.DocumentId, "BrateNo")
                            ' Only the instrument flagged primary on the document is compared, so
                            ' a document with no instruments or no primary one passes this check.
                            If documentInstruments.Any Then
                                Dim primaryInstrument As DocumentInstrument = documentInstruments.Where(Function(di) di.IsPrimary).FirstOrDefault
                                If primaryInstrument IsNot Nothing Then
                                    If Me.InstrumentId <> primaryInstrument.InstrumentId Then
                                        DocumentInstrument = primaryInstrument.InstrumentName
                                        DoesMappedInstrumentMatchDocumentInstrument = False
                                        ShouldAdd = False
                                    End If
                                End If
                            End If

                            ' ShouldAdd was set True above and only a mismatch clears it, so the
                            ' customer lookup runs only when the instruments agree.
                            If ShouldAdd Then
                                ' --- get customerId of specified customer selection name ---
                                CustomerId = CustomerService.GetCustomerIdBySelectionNameOrName(CustomerName)
                                ' A missing customer is treated the same whether the service
                                ' returns Nothing or 0.
                                If Not CustomerId.HasValue OrElse CustomerId.Value = 0 Then
                                    CustomerExistsInMelriBex = False
                                    ShouldAdd = False
                                End If
                            End If
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Exceptions are not rethrown, so the caller must read ProcessingExceptionText to
                ' learn why the line was rejected.
                ShouldAdd = False
                ProcessingExceptionText = ex.ToString
            End Try

        End Sub

        ''' <summary>
        ''' Call this only after ValidateReceiptLine has left ShouldAdd True. Otherwise
        ''' ReceiptEntity or ChargeTotal may be Nothing, and the resulting exception ends up in
        ''' ProcessingExceptionText.
        ''' </summary>
        Public Sub SaveReceipt()
            Try
                ' The receipt date is the recorded date of the matched document, while
                ' CreateDateTime and LastModDateTime take the current time.
                ReceiptEntity.ReceiptDateTime = Me.DocumentDateRecorded
                ReceiptEntity.CashDrawerId = 1
                ReceiptEntity.UserId = 1
                ReceiptEntity.IsERecorded = False
                ReceiptEntity.Type = "Receipt"
                ReceiptEntity.Void = False
                ReceiptEntity.Printed = False
                ReceiptEntity.CreateDateTime = Now
                ReceiptEntity.LastModDateTime = Now
                ReceiptEntity.CustomerId = Me.CustomerId
                ReceiptEntity.Changed = False
                ReceiptEntity.EVendorId = 0
                ReceiptEntity.EPackageId = 0
                ReceiptEntity.CustomerEmail = String.Empty
                ' For example, document number 12345 gives receipt number CO12345.
                ReceiptEntity.ReceiptNumber = String.Format("CO{0}", Me.DocumentNumber)

                Dim receiptItem As New ReceiptItemEntity
                receiptItem.DepartmentId = UserSettings.SharedSettingsPage1.DepartmentId
                receiptItem.SortOrder = 1
                receiptItem.OverrideCharges = False
                receiptItem.NoCharges = False
                receiptItem.Description = "Document"
                receiptItem.DocumentId = Me.DocumentId
                receiptItem.ChargeTotal = Me.ChargeTotal
                receiptItem.InstrumentId = InstrumentId
                receiptItem.DocumentId = DocumentId

                ' The two transactions balance: for a charge of 25.00, the charge against account
                ' 1 is -25.00 and the cash entry on account 0 is +25.00, so together they sum to
                ' zero.
                Dim transAccount As New TransactionEntity
                Dim transCash As New TransactionEntity

                transAccount.AccountId = 1
                transAccount.DocumentId = receiptItem.DocumentId
                transAccount.Amount = receiptItem.ChargeTotal.Value * -1
                transAccount.PaymentType = "Charge"
                transAccount.TransactionType = "Document"
                transAccount.Void = False
                transAccount.ReceiptVoid = False
                transAccount.CreatedDateStamp = Now
                transAccount.FeeItemId = 0
                transAccount.RefTransId = 0
                transAccount.POAReceiptId = 0

                transCash.AccountId = 0
                transCash.DocumentId = receiptItem.DocumentId
                transCash.Amount = receiptItem.ChargeTotal.Value
                transCash.PaymentType = "Cash"
                transCash.TransactionType = "Document"
                transCash.Void = False
                transCash.ReceiptVoid = False
                transCash.CreatedDateStamp = Now
                transCash.FeeItemId = 0
                transCash.RefTransId = 0
                transCash.POAReceiptId = 0

                Dim listTrans As New List(Of TransactionEntity)
                listTrans.Add(transAccount)
                listTrans.Add(transCash)

                ' Whatever string AddReceipt returns replaces ProcessingExceptionText, so any
                ' earlier error text is overwritten on each save attempt.
                ProcessingExceptionText = ReceiptService.AddReceipt(ReceiptEntity, receiptItem, listTrans, Me.DocumentId)

            Catch ex As Exception
                ' A failed save also clears ShouldAdd, so callers can test that flag after saving
                ' to see whether the receipt went through.
                ShouldAdd = False
                ProcessingExceptionText = ex.ToString
            End Try
        End Sub

#End Region

    End Class
End Namespace
