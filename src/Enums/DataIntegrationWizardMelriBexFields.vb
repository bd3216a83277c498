' Lists every field a source column can be mapped to, each with an explicit integer value and a
' DescriptionAttribute holding its display label. Members fall into numeric bands by subject: core
' document and legal fields below 100, then TRS at 200, customer at 300, receipt return-to at 400,
' document flags at 500, and further bands up to special processing at 1500. A value's hundreds
' digit therefore tells its group. Because every value is written out, casting a stored or parsed
' Integer to this enum depends on these exact numbers, and renumbering a member changes which
' field that integer names.
Imports System.ComponentModel

Namespace Enums

    Public Enum DataIntegrationWizardMelriBexFields

        ''' <summary>
        ''' Zero is the value any unassigned variable of this enum holds, so an unset mapping reads
        ''' as None.
        ''' </summary>
        <Description("None")>
        None = 0

        <Description("Document Number")>
        DocNumber = 1

        <Description("Book")>
        Book = 2

        <Description("Page")>
        Page = 3

        <Description("VolCert/Volume")>
        VolCert = 4

        <Description("Instrument Name")>
        InstrumentName = 5

        ''' <summary>
        ''' Carries date and time together, while RecordDate (601) and RecordTime (602) each carry
        ''' only one part, per their labels.
        ''' </summary>
        <Description("Record Date AND Time")>
        RecordDateTime = 6

        <Description("Grantor Full Name")>
        Grantor = 7

        <Description("Grantee Full Name")>
        Grantee = 8

        <Description("Legal: Section")>
        Section = 9

        <Description("Legal: Township")>
        Township = 10

        <Description("Legal: Range")>
        Range = 11

        ''' <summary>
        ''' Shares the label "Legal: City Name" with CityName (37), so matching by Description text
        ''' alone finds two members; only the integer value tells them apart.
        ''' </summary>
        <Description("Legal: City Name")>
        City = 12

        <Description("Legal: Subdivision Name")>
        SubdivisionName = 13

        <Description("Legal: Lot")>
        Lot = 14

        <Description("Legal: Block")>
        Block = 15

        <Description("Legal: Notes")>
        LegalNotes = 16

        ''' <summary>
        ''' Numbering jumps from 16 to 18 here and later from 23 to 26, so 17, 24 and 25 name no
        ''' member; casting those integers gives a value that Enum.IsDefined rejects.
        ''' </summary>
        <Description("Abstract Number")>
        AbstractNumber = 18

        <Description("Survey Name")>
        SurveyName = 19


        <Description("Legal: Custom 1")>
        Custom1 = 20

        <Description("Legal: Custom 2")>
        Custom2 = 21

        <Description("Legal: Custom 3")>
        Custom3 = 22

        <Description("Document Date")>
        DocumentDate = 23

        <Description("Legal: Quarter Section")>
        QuarterSection = 26

        <Description("Legal: Sixteenth Section")>
        SixteenthSection = 27

        <Description("Sort Order")>
        SortOrder = 28

        <Description("Image Path")>
        ImagePath = 29

        <Description("Document Notes")>
        DocumentNotes = 30

        <Description("Consideration Amount")>
        Consideration = 31
        <Description("Mortgage Amount")>
        MortgageAmount = 32
        <Description("Instrument Code")>
        InstrumentCode = 33

        <Description("Book Type ID")>
        BookTypeID = 34

        <Description("Instrument ID")>
        InstrumentId = 35
        <Description("Legal: City ID")>
        CityId = 36

        <Description("Legal: City Name")>
        CityName = 37

        <Description("Legal: Subdivision ID")>
        SubdivisionId = 38
        <Description("Legal: Subdivision Code")>
        SubdivisionCode = 39

        ''' <summary>
        ''' The "Subdivisions:" label prefix, shared with SubdivisionNotes (1400), sets these apart
        ''' from the "Legal:" subdivision fields at 13, 38 and 39.
        ''' </summary>
        <Description("Subdivisions: Condo Flag")>
        Condo = 40

        <Description("Subdivisions: Description")>
        SubdivisionDescription = 41

        <Description("Expiration Date")>
        ExpirationDate = 42

        'TRS 200 RANGE
        <Description("TRS ID")>
        TRSId = 200

        ''' <summary>
        ''' The direction members extend the TRS band, while the base Township (10) and Range (11)
        ''' stay in the core band.
        ''' </summary>
        <Description("Legal: Township Direction")>
        TownshipDirection = 201

        <Description("Legal: Range Direction")>
        RangeDirection = 202

#Region "Customer 300 Range"

        <Description("Customer ID")>
        CustomerId = 300

        <Description("Customer Name")>
        CustomerName = 301

        <Description("Customer Address Line 1")>
        CustomerAddress1 = 302

        <Description("Customer Address Line 2")>
        CustomerAddress2 = 303

        <Description("Customer City")>
        CustomerCity = 304

        <Description("Customer State")>
        CustomerState = 305

        <Description("Customer Zip")>
        CustomerZip = 306

        <Description("Customer Phone")>
        CustomerPhone = 307

        <Description("Customer Fax")>
        CustomerFax = 308

        <Description("Customer Active Flag")>
        CustomerActiveFlag = 309

        ''' <summary>
        ''' Combined counterpart of CustomerCity, CustomerState and CustomerZip (304–306); the same
        ''' split-or-combined pairing recurs for return-to (404–406 with 409) and grantor/grantee
        ''' addresses.
        ''' </summary>
        <Description("Customer City, State Zip")>
        CustomerCityStateZip = 310

#End Region

#Region "Receipt Fields 400 Range"

        ''' <summary>
        ''' The receipt band starts at 401, so 400 names no member.
        ''' </summary>
        <Description("Return To Name")>
        ReturnTo = 401

        <Description("Return To Address 1")>
        ReturnAdd1 = 402

        <Description("Return To Address 2")>
        ReturnAdd2 = 403

        <Description("Return To City")>
        ReturnCity = 404

        <Description("Return To State")>
        ReturnState = 405

        <Description("Return To Zip")>
        ReturnZip = 406

        <Description("Returned Date")>
        DateReturned = 407

        <Description("Received From")>
        ReceivedFrom = 408

        <Description("Return To City, State & Zip")>
        ReturnCityStateZip = 409


#End Region

#Region "Document/Instrument Flags 500 Range"
        ''' <summary>
        ''' Flags run without gaps from 500 to 523, so the next free value in this band is 524.
        ''' </summary>
        <Description("Is Document Type")>
        IsDocumentType = 500

        <Description("Can Release")>
        CanRelease = 501

        <Description("Restricted")>
        Restricted = 502

        <Description("Active")>
        Active = 503

        <Description("Show Main Tab")>
        ShowMainTab = 504

        <Description("Show Fee Tab")>
        ShowFeeTab = 505

        <Description("Show Relating Tab")>
        ShowRelatingTab = 506

        <Description("Show Legals Tab")>
        ShowLegalsTab = 507

        <Description("Show Extended Tab")>
        ShowExtendedTab = 508

        <Description("Show Assessor Tab")>
        ShowAssessorTab = 509

        <Description("Show Collateral Tab")>
        ShowCollateralTab = 510

        <Description("Document Label")>
        Doclabel = 511

        <Description("Document Label 2")>
        DocumentLabel2 = 512

        <Description("Sales Report Flag")>
        SalesReport = 513

        <Description("ERecord Flag")>
        ERecord = 514

        <Description("Mortgage Registration Flag")>
        MortgageRegistration = 515

        <Description("PT55 Flag")>
        PT55 = 516

        <Description("Has Labels Defined")>
        HasLabelsDefined = 517

        <Description("Export To iDoc")>
        ExportToiDoc = 518

        <Description("Show Birth Tab")>
        ShowBirthTab = 519

        <Description("Show Death Tab")>
        ShowDeathTab = 520

        <Description("Show Business Registration Tab")>
        ShowBusinessRegistrationTab = 521

        <Description("Show Notes Tab")>
        ShowNotesTab = 522

        <Description("Lien Search")>
        LienSearch = 523
#End Region

#Region "Additional Doc Fields"
        ''' <summary>
        ''' Extra document fields run from 600 to 603, with RecordDate and RecordTime splitting
        ''' RecordDateTime (6).
        ''' </summary>
        <Description("Document ID")>
        DocID = 600

        <Description("Record Date (NO TIME)")>
        RecordDate = 601

        <Description("Record Time (NO DATE)")>
        RecordTime = 602

        <Description("File Number")>
        FileNumber = 603
#End Region

#Region "Assessor"
        ''' <summary>
        ''' The assessor, related-document and address bands start at 701, 801 and 901, leaving 700,
        ''' 800 and 900 unnamed.
        ''' </summary>
        <Description("Assessor/Parcel #")>
        AssessorNumber = 701


#End Region

#Region "R/R"
        <Description("Related Doc Number")>
        RelatedDocNumber = 801
        <Description("Related Book")>
        RelatedBook = 802
        <Description("Related Page")>
        RelatedPage = 803
#End Region

#Region "Addresses"


        <Description("Grantor Address Line 1")>
        GrantorAddress1 = 901

        <Description("Grantor Address Line 2")>
        GrantorAddress2 = 902

        <Description("Grantor City, State Zip")>
        GrantorCityStateZip = 903

        <Description("Grantee Address Line 1")>
        GranteeAddress1 = 904

        <Description("Grantee Address Line 2")>
        GranteeAddress2 = 905

        <Description("Grantee City, State Zip")>
        GranteeCityStateZip = 906

        <Description("Grantor City")>
        GrantorCity = 907

        <Description("Grantor State")>
        GrantorState = 908

        <Description("Grantor Zip")>
        GrantorZip = 909

        <Description("Grantee City")>
        GranteeCity = 910

        <Description("Grantee State")>
        GranteeState = 911

        <Description("Grantee Zip")>
        GranteeZip = 912

#End Region

#Region "Fees"

        ''' <summary>
        ''' ChargeTotal is the only member of the fees band.
        ''' </summary>
        <Description("Charge Total")>
        ChargeTotal = 1000

#End Region

#Region "1100 - Birth"

        ''' <summary>
        ''' The birth band runs without gaps from 1100 to 1108.
        ''' </summary>
        <Description("Birth: First Name")>
        BirthFirstName = 1100

        <Description("Birth: Middle Name")>
        BirthMiddleName = 1101

        <Description("Birth: Last Name")>
        BirthLastName = 1102

        <Description("Birth: Mothers Name")>
        BirthMothersName = 1103

        <Description("Birth: Fathers Name")>
        BirthFathersName = 1104

        <Description("Birth: Birth City")>
        BirthCity = 1105

        <Description("Birth: Birth County")>
        BirthCounty = 1106

        <Description("Birth: Gender")>
        BirthGender = 1107

        <Description("Birth: Birth Date")>
        BirthDate = 1108

#End Region

#Region "1200 - Death"

        <Description("Death: First Name")>
        DeathFirstName = 1200

        <Description("Death: Middle Name")>
        DeathMiddleName = 1201

        <Description("Death: Last Name")>
        DeathLastName = 1202

        ''' <summary>
        ''' Sits in the death band at 1203 although its label also covers birth; the birth band has
        ''' no suffix member of its own.
        ''' </summary>
        <Description("Birth/Death: Suffix")>
        BirthAndDeathSuffix = 1203

        <Description("Death: Date of Death")>
        DeathDate = 1204

        <Description("Death: Gender")>
        DeathGender = 1205

        ''' <summary>
        ''' Each of the birth and death bands keeps its own birth-date and gender members (compare
        ''' 1107 and 1108 with 1205 and 1206).
        ''' </summary>
        <Description("Death: Birth Date")>
        DeathBirthDate = 1206

        <Description("Death: SSN")>
        DeathSSN = 1207

        <Description("Death: Marital Status")>
        DeathMaritalStatus = 1208

        <Description("Death: Surviving Spouse")>
        DeathSurvivingSpouse = 1209

        <Description("Death: Mothers Name")>
        DeathMothersName = 1210

        <Description("Death: Fathers Name")>
        DeathFathersName = 1211

        <Description("Death: Place of Death")>
        DeathPlaceOfDeath = 1212

        <Description("Death: Informant")>
        DeathInformant = 1213

        <Description("Death: Cemetery")>
        DeathCemetery = 1214

        <Description("Death: Plot")>
        DeathPlot = 1215

#End Region

#Region "1300 - PT55"

        ''' <summary>
        ''' The PT55 flag itself is 516 in the flags band, and PTAcres and PTDistrict sit at 1502
        ''' and 1503 under special processing.
        ''' </summary>
        <Description("PT55: Sequence Number")>
        PT55SequenceNumber = 1300

        <Description("PT55: Exempt")>
        PT55ExemptionNumber = 1301

#End Region


#Region "1400 - Subdivisions"

        <Description("Subdivisions: Notes")>
        SubdivisionNotes = 1400


#End Region

#Region "1500 - Special processing"

        ''' <summary>
        ''' Fields that Document gives special processing (quotes and commas kept, leading zeros
        ''' removed, "0" read as blank). They have no table, so the mapping page does not offer them.
        ''' </summary>
        <Description("Legal: Map Name")>
        MapName = 1500

        ''' <summary>
        ''' The summary above attaches only to MapName in the generated docs, yet Pages, PTAcres and
        ''' PTDistrict fall in the same 1500 band.
        ''' </summary>
        <Description("Document: Pages")>
        Pages = 1501

        <Description("PT55: Acres")>
        PTAcres = 1502

        <Description("PT55: District")>
        PTDistrict = 1503

#End Region

    End Enum

End Namespace
