Module ModuleCommon
    ''' <summary>
    ''' File filter of the shape and wall import dialogs: one point or wall per line of text.
    ''' </summary>
    Public Const ImportShapeFilterString As String = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
End Module

''' <summary>
''' Keys of the level backbones and strengths: Original or Retrofitted plus a direction, plus Ratio
''' (V/W of the building) or Ratio and Carrying (V/W above). The code adds 1, 2, 4, 8, 32 and 64
''' to keys, so the values must stay. No Flags attribute: with it the zero aliases would show in
''' the names that the logs print ("Base, Strength, X" for X).
''' </summary>
Public Enum BackboneTypeEnum
    None = 0
    Base = 0
    Strength = 0
    Original = 1
    Retrofitted = 2
    X = 4
    Y = 8
    T = 16
    Torsional = 16
    Carrying = 32
    Ratio = 64
    AX = X Or Ratio
    AY = Y Or Ratio
    CX = X Or Carrying Or Ratio
    CY = Y Or Carrying Or Ratio
End Enum

''' <summary>
''' Equal to SpectralCoefficientEnum.OD and OSL, which a drift criterion is cast to.
''' </summary>
Public Enum DriftCriteriaEnum
    OD = 1
    OSL = 2
End Enum

''' <summary>
''' Single bits: a coefficient key is a drift criterion, optionally CdIsOne, and one coefficient.
''' </summary>
<Flags()>
Public Enum SpectralCoefficientEnum
    OD = 1
    OSL = 2
    CdIsOne = 4
    gammaU = 8
    alphaU = 16
    alphaW = 32
End Enum

''' <summary>
''' Pxx is 2 ^ (xx / 5 - 1), read in that order; a factor key adds OD or OSL. GetPOENumber reads
''' the two digits of the name.
''' </summary>
<Flags()>
Public Enum POEEnum
    P05 = 1
    P10 = 2
    P15 = 4
    P20 = 8
    P25 = 16
    P30 = 32
    P35 = 64
    P40 = 128
    P45 = 256
    P50 = 512
    OD = 1024
    OSL = 2048
End Enum

<Flags()>
Public Enum EvaluationStatusEnum
    None = 0
    ExistingPerformanceAdequate = 1
    ExistingPerformanceNotAdequate = 2
    ExistingTooStrong = 4
    OtherMeasuresRequired = 8
    NotEvaluated = 16
    RetrofitPerformanceAdequate = 32
    RetrofitPerformanceNotAdequate = 64
    RetrofitTooStrong = 128
    RetrofitInStrengthRange = 256
    RetrofitPerformanceNeedsJudgement = 512
    RetrofitPerformanceBtwnPOEAndMedian = 1024
    EccentricityTooLarge = 2048
End Enum

Public Enum LevelTypeEnum
    Bottom = 1
    Middle = 2
    Top = 3
End Enum

Public Enum ViewModeEnum
    None = 0
    BeforeRetrofit = 1
    AfterRetrofit = 2
End Enum

''' <summary>
''' The document's views; the values are the Tags of the view buttons bView0 to bView3.
''' </summary>
Public Enum ControlTypeEnum
    None = 0
    GeneralProperties = 1
    SheathingAssemblies = 2
    Levels = 3
    Summary = 4
End Enum

Public Enum ShearwallLabelTypeEnum
    None
    Name
    Status
    Assembly
    Length
    Vmax
    GravityTribWidth
    GravityLevelsAbove
    UnitGravityLoadPerArea
    UnitGravityLoadPerLength
    TotalGravityLoad
    HoldDownStrength
    SumOpenArea
    SumFullHeight
    Qperf
    Qot
    Qtotal
    AspectRatio
End Enum
