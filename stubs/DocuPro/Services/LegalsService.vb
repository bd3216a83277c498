' Stand-in for the maker's data library (DocuPro), written for this project.
Imports DocuPro.Common.Criteria
Imports DocuPro.Common.Entities
Imports DocuPro.Common.POCO
Imports DocuPro.Services.Store

Namespace DocuPro.Services

    ''' <summary>Cities, subdivisions and township/range/section records used by legal descriptions.</summary>
    Public Class LegalsService

        Private ReadOnly _store As StoreFile

        Public Sub New(connectionString As String)
            _store = StoreFile.ForConnectionString(connectionString)
        End Sub

        ''' <summary>The id of the city with this name (case-insensitive), or Nothing.</summary>
        Public Function GetCityId(cityName As String) As Integer?
            If String.IsNullOrWhiteSpace(cityName) Then Return Nothing
            Return _store.Read(Function(s) s.Cities.Where(Function(c) SameText(c.CityName, cityName)).
                                   OrderBy(Function(c) c.CityId).Select(Function(c) CType(c.CityId, Integer?)).FirstOrDefault())
        End Function

        ''' <summary>
        ''' The id of the subdivision with this name (case-insensitive), or Nothing; with
        ''' alsoMatchCode a subdivision whose code is the given text is found too (a name match wins).
        ''' </summary>
        Public Function GetSubdivisionId(subdivisionName As String, alsoMatchCode As Boolean) As Integer?
            If String.IsNullOrWhiteSpace(subdivisionName) Then Return Nothing
            Return _store.Read(
                Function(s)
                    Dim found = s.Subdivisions.Where(Function(sd) SameText(sd.Name, subdivisionName)).OrderBy(Function(sd) sd.SubdivisionId).FirstOrDefault()
                    If found Is Nothing AndAlso alsoMatchCode Then
                        found = s.Subdivisions.Where(Function(sd) SameText(sd.Code, subdivisionName)).OrderBy(Function(sd) sd.SubdivisionId).FirstOrDefault()
                    End If
                    Return If(found Is Nothing, CType(Nothing, Integer?), found.SubdivisionId)
                End Function)
        End Function

        ''' <summary>The id of the subdivision with this code (case-insensitive), or Nothing.</summary>
        Public Function GetSubdivisionIdByCode(subdivisionCode As String) As Integer?
            If String.IsNullOrWhiteSpace(subdivisionCode) Then Return Nothing
            Return _store.Read(Function(s) s.Subdivisions.Where(Function(sd) SameText(sd.Code, subdivisionCode)).
                                   OrderBy(Function(sd) sd.SubdivisionId).Select(Function(sd) CType(sd.SubdivisionId, Integer?)).FirstOrDefault())
        End Function

        ''' <summary>Inserts the city and sets its CityId; returns the id.</summary>
        Public Function AddCityEntity(city As CityEntity) As Integer
            If city Is Nothing Then Throw New ArgumentNullException(NameOf(city))
            Return _store.Change(Function(s)
                                     Dim row = Copy(city)
                                     row.CityId = NextId(s.Cities, Function(c) c.CityId)
                                     s.Cities.Add(row)
                                     city.CityId = row.CityId
                                     Return row.CityId
                                 End Function)
        End Function

        ''' <summary>Inserts the subdivision and sets its SubdivisionId; returns the id. A set CityId must name a city.</summary>
        Public Function AddSubdivisionEntity(subdivision As SubdivisionEntity) As Integer
            If subdivision Is Nothing Then Throw New ArgumentNullException(NameOf(subdivision))
            Return _store.Change(Function(s)
                                     Dim cityId = subdivision.CityId.GetValueOrDefault()
                                     If cityId > 0 AndAlso Not s.Cities.Any(Function(c) c.CityId = cityId) Then
                                         Throw New InvalidOperationException($"City {cityId} does not exist.")
                                     End If
                                     Dim row = Copy(subdivision)
                                     row.SubdivisionId = NextId(s.Subdivisions, Function(sd) sd.SubdivisionId)
                                     s.Subdivisions.Add(row)
                                     subdivision.SubdivisionId = row.SubdivisionId
                                     Return row.SubdivisionId
                                 End Function)
        End Function

        ''' <summary>All subdivisions as grid items, sorted by name. The criteria do not narrow the list.</summary>
        Public Function GetSubdivisionGridItems(Optional criteria As Object = Nothing) As List(Of SubdivisionEditItem)
            Return _store.Read(Function(s) s.Subdivisions.
                                   OrderBy(Function(sd) If(sd.Name, String.Empty), StringComparer.OrdinalIgnoreCase).ThenBy(Function(sd) sd.SubdivisionId).
                                   Select(Function(sd) New SubdivisionEditItem() With {.SubdivisionID = sd.SubdivisionId, .CityId = sd.CityId, .Name = sd.Name}).ToList())
        End Function

        ''' <summary>All township/range/section records, in id order.</summary>
        Public Function GetTRSGridItems(criteria As TRSCriteria) As List(Of TRSGridItem)
            Return _store.Read(Function(s) s.TownshipRangeSections.OrderBy(Function(t) t.TownshipRangeSectionID).
                                   Select(Function(t) New TRSGridItem() With {
                                       .TownshipRangeSectionID = t.TownshipRangeSectionID,
                                       .Township = t.Township,
                                       .TownshipDirection = t.TownshipDirection,
                                       .Range = t.Range,
                                       .RangeDirection = t.RangeDirection,
                                       .Section = t.Section
                                   }).ToList())
        End Function

        ''' <summary>All cities sorted by name; with includeEmptyItem an empty city (id 0, name "") first.</summary>
        Public Function GetCityEntities(includeEmptyItem As Boolean) As List(Of CityEntity)
            Dim cities = _store.Read(Function(s) s.Cities.
                                         OrderBy(Function(c) If(c.CityName, String.Empty), StringComparer.OrdinalIgnoreCase).ThenBy(Function(c) c.CityId).
                                         Select(Function(c) Copy(c)).ToList())
            If includeEmptyItem Then cities.Insert(0, New CityEntity() With {.CityId = 0, .CityName = String.Empty})
            Return cities
        End Function

        ''' <summary>All subdivisions, in id order.</summary>
        Public Function GetAllSubdivisionEntities() As List(Of SubdivisionEntity)
            Return _store.Read(Function(s) s.Subdivisions.OrderBy(Function(sd) sd.SubdivisionId).Select(Function(sd) Copy(sd)).ToList())
        End Function

    End Class

End Namespace
