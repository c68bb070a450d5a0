''' <summary>
''' Defines the enumerations shared across the program: byte-coded record types, the source a
''' modification came from, latitude or longitude, processing status, and TREP codes for each
''' document kind, where each code is paired with a descriptive alias of the same value.
''' HideModuleName keeps the module name out of IntelliSense, and the enums can still be used
''' unqualified.
''' </summary>
<HideModuleName()> _
Public Module Enumerations

  'Tacho type
  Public Enum RecordType As Byte
    'General
    ActivityChangeInfo = 1
    CardSlotsStatus
    CurrentDateTime
    MemberStateCertificate
    OdometerValueMidnight
    DateOfDayDownloaded
    SensorPaired
    Signature
    SpecificConditionRecord
    VehicleIdentificationNumber
    VehicleRegistrationNumber
    VuCalibrationRecord
    VuCardIWRecord
    VuCardRecord
    VuCertificate
    VuCompanyLocksRecord
    VuControlActivityRecord
    VuDetailedSpeedBlock
    VuDownloadablePeriod
    VuDownloadActivityData
    VuEventRecord
    VuGNSSCDRecord
    VuITSConsentRecord
    VuFaultRecord
    VuIdentification
    VuOverSpeedingControlData
    VuOverSpeedingEventRecord
    VuPlaceDailyWorkPeriodRecord
    VuTimeAdjustmentGNSSRecord
    VuTimeAdjustmentRecord
    ''' <summary>
    ''' Implicit numbering makes this 31, since ActivityChangeInfo is 1 and each member after it
    ''' adds one. A member inserted above would push this onto 32 and collide with the explicit
    ''' SensorPairedRecord.
    ''' </summary>
    VuPowerSupplyInterruptionRecord
    'Tacho G2
    SensorPairedRecord = 32
    SensorExternalGNSSCoupledRecord
  End Enum

  'Modification sources
  Public Enum SourceType
    Edit = -1
    ''' <summary>
    ''' All and Unknown share 0, so a zero value equals both and ToString picks one of the names.
    ''' Correction through Online continue as 1 to 7.
    ''' </summary>
    All = 0
    Unknown = 0
    Correction
    Card
    Vu
    ETC
    RecordSheet
    Attestation
    Online
  End Enum

  'Geo types
  Public Enum GeoType
    Latitude = 1
    Longitude
  End Enum

  'Status
  Public Enum Status
    ''' <summary>
    ''' Errors are negative and progress states are positive, with Undefined at 0 between them, so a
    ''' value below 0 marks a failure.
    ''' </summary>
    SignatureError = -3
    DataError = -2
    BufferError = -1
    Undefined = 0
    Buffered
    Expanded
    SignatureMissing
    SignatureOK
  End Enum

  Public Enum DigitalTREP As Byte
    GARTENIACrypt = 0
    ''' <summary>
    ''' Each TREP code shares one byte with its alias; for example, TREP04 and DetailedSpeed are
    ''' both 4. TREP15 through TREP26 have no alias.
    ''' </summary>
    TREP01 = &H1
    Overview = &H1
    TREP02 = &H2
    Activities = &H2
    TREP03 = &H3
    EventsAndFaults = &H3
    TREP04 = &H4
    DetailedSpeed = &H4
    TREP05 = &H5
    TechnicalData = &H5
    TREP06 = &H6
    Card = &H6
    TREP11 = &H11
    VehicleSpeedHistogram = &H11
    TREP12 = &H12
    QuarterSecondSpeed = &H12
    TREP13 = &H13
    EngineSpeedHistogram = &H13
    TREP14 = &H14
    D1D2Status = &H14
    TREP15 = &H15
    TREP16 = &H16
    TREP17 = &H17
    TREP18 = &H18
    TREP19 = &H19
    TREP1A = &H1A
    TREP21 = &H21
    TREP22 = &H22
    TREP23 = &H23
    TREP24 = &H24
    TREP25 = &H25
    TREP26 = &H26
    ID = 118
    GARTENIAInfo = 255
  End Enum

  Public Enum CorrectionTREP As Byte
    GARTENIACrypt = 0
    TREP21 = &H21
    SheetData = &H21
    ID = 86
  End Enum

  Public Enum AnalogTREP As Byte
    GARTENIACrypt = 0
    TREP01 = &H1
    SheetBitmap = &H1
    TREP02 = &H2
    UnrolledBitmap = &H2
    TREP03 = &H3
    SheetData = &H3
    ID = 85
  End Enum

  Public Enum DriverLicenceTREP As Byte
    GARTENIACrypt = 0
    TREP01 = &H40
    FrontBitmap = &H40
    TREP02 = &H41
    BackBitmap = &H41
    TREP03 = &H42
    SheetData = &H42
    ID = 88
  End Enum

  Public Enum AttestationTREP As Byte
    GARTENIACrypt = 0
    TREP31 = &H31
    PDFDocument = &H31
    TREP32 = &H32
    SheetData = &H32
    ID = 87
  End Enum

End Module
