' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Arguments
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO.Lookups
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Instruments (document types).</summary>
    Public Class InstrumentService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>The instrument with this id; with activeOnly, Nothing for an inactive one.</summary>
        Public Function GetInstrumentEntity(instrumentId As Integer, activeOnly As Boolean) As InstrumentEntity
            Return _store.Read(Function(s)
                                   Dim found = s.Instruments.FirstOrDefault(Function(i) i.InstrumentId = instrumentId)
                                   If found IsNot Nothing AndAlso activeOnly AndAlso Not _IsActive(found) Then Return Nothing
                                   Return Copy(found)
                               End Function)
        End Function

        ''' <summary>The id of the instrument with this name (case-insensitive), or Nothing.</summary>
        Public Function GetInstrumentIdByName(name As String) As Integer?
            Dim found = GetInstrumentByName(name)
            Return If(found Is Nothing, CType(Nothing, Integer?), found.InstrumentId)
        End Function

        ''' <summary>The id of the instrument with this code (case-insensitive), or Nothing.</summary>
        Public Function GetInstrumentIdByCode(code As String) As Integer?
            Dim found = GetInstrumentByCode(code)
            Return If(found Is Nothing, CType(Nothing, Integer?), found.InstrumentId)
        End Function

        ''' <summary>The instrument with this name (case-insensitive), or Nothing.</summary>
        Public Function GetInstrumentByName(name As String) As InstrumentEntity
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            Return _store.Read(Function(s) Copy(_FindByName(s, name)))
        End Function

        ''' <summary>The instrument with this code (case-insensitive), or Nothing.</summary>
        Public Function GetInstrumentByCode(code As String) As InstrumentEntity
            If String.IsNullOrWhiteSpace(code) Then Return Nothing
            Return _store.Read(Function(s) Copy(s.Instruments.Where(Function(i) SameText(i.Code, code)).OrderBy(Function(i) i.InstrumentId).FirstOrDefault()))
        End Function

        ''' <summary>
        ''' Inserts the instrument and sets its InstrumentId. Unless allowDuplicateName, an
        ''' instrument whose name is already in use is not inserted again: the existing id is set
        ''' instead. Returns the id.
        ''' </summary>
        Public Function AddInstrument(instrument As InstrumentEntity, allowDuplicateName As Boolean) As Integer
            If instrument Is Nothing Then Throw New ArgumentNullException(NameOf(instrument))
            Return _store.Change(Function(s) _Insert(s, instrument, allowDuplicateName))
        End Function

        ''' <summary>
        ''' Saves args.Instrument: an instrument with an existing InstrumentId is updated, any other
        ''' is inserted as in AddInstrument and its InstrumentId set. Returns "" or the reason it
        ''' was not saved.
        ''' </summary>
        Public Function SaveInstrument(args As SaveInstrumentArgs, allowDuplicateName As Boolean) As String
            If args Is Nothing OrElse args.Instrument Is Nothing Then Return "No instrument was given to save."
            If String.IsNullOrWhiteSpace(args.Instrument.Name) Then Return "The instrument has no name."
            Try
                Return _store.Change(
                    Function(s)
                        Dim instrument = args.Instrument
                        Dim existing = s.Instruments.FirstOrDefault(Function(i) instrument.InstrumentId > 0 AndAlso i.InstrumentId = instrument.InstrumentId)
                        If existing IsNot Nothing Then
                            CopyValuesSet(instrument, existing, NameOf(InstrumentEntity.InstrumentId))
                        Else
                            _Insert(s, instrument, allowDuplicateName)
                        End If
                        Return String.Empty
                    End Function)
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Active instruments as combo items (value InstrumentId, text Name) sorted by name, after
        ''' an item (value 0, text AdditionalItemFirstText) when the criteria ask for one.
        ''' </summary>
        Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
            Dim items = _store.Read(Function(s) s.Instruments.Where(Function(i) _IsActive(i)).
                                        OrderBy(Function(i) If(i.Name, String.Empty), StringComparer.OrdinalIgnoreCase).
                                        Select(Function(i) New StandardComboBoxItem(i.InstrumentId, i.Name)).ToList())
            If criteria IsNot Nothing AndAlso criteria.IncludeAdditionalItemFirst Then
                items.Insert(0, New StandardComboBoxItem(0, If(criteria.AdditionalItemFirstText, String.Empty)))
            End If
            Return items
        End Function

        Private Shared Function _Insert(s As MelriBexStore, instrument As InstrumentEntity, allowDuplicateName As Boolean) As Integer
            If Not allowDuplicateName AndAlso Not String.IsNullOrWhiteSpace(instrument.Name) Then
                Dim existing = _FindByName(s, instrument.Name)
                If existing IsNot Nothing Then
                    instrument.InstrumentId = existing.InstrumentId
                    Return existing.InstrumentId
                End If
            End If
            Dim row = Copy(instrument)
            row.InstrumentId = NextId(s.Instruments, Function(i) i.InstrumentId)
            s.Instruments.Add(row)
            instrument.InstrumentId = row.InstrumentId
            Return row.InstrumentId
        End Function

        Private Shared Function _FindByName(s As MelriBexStore, name As String) As InstrumentEntity
            Return s.Instruments.Where(Function(i) SameText(i.Name, name)).OrderBy(Function(i) i.InstrumentId).FirstOrDefault()
        End Function

        ''' <summary>An instrument without an Active value counts as active.</summary>
        Private Shared Function _IsActive(instrument As InstrumentEntity) As Boolean
            Return instrument.Active.GetValueOrDefault(True)
        End Function

    End Class

End Namespace
