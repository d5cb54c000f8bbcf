' Defines two integer-backed enumerations with explicit values: the units a sensor value can be
' expressed in, and the kind of dataset a series belongs to.
Option Strict On
Option Explicit On
Option Infer On

Public Enum SensorUnitEnum
    ''' <summary>
    ''' None is 0, so a SensorUnitEnum variable that is never assigned holds None.
    ''' </summary>
    None = 0
    Metres = 1
    Millimetres = 2
    MetresCubeParSeconde = 3
    MetresSurMer = 4
    DegreCelsius = 5
    DegreFarenheit = 6
    MetresParSeconde = 7
    PourCent = 8
    WattHeureParm2 = 9
    WattParm2 = 10
    MegaWatt = 11
    Millimetres10Minutes = 12
    MillimetresHeure = 13
    MillimetreJour = 14
    DegreCelciusJour = 15
    PourCentJour = 16
    EurosParMWh = 17
    MetresCube = 18
    DegreAngle = 19
    HectoPascal = 20
    m2 = 21
End Enum

Public Enum dataSetType
    MEASURE = 0
    FORECAST = 1
    SIMULATION = 2
    ANALYSIS = 3
    ''' <summary>
    ''' UNKNOWN is 4, not 0, so a dataSetType variable that is never assigned holds MEASURE.
    ''' </summary>
    UNKNOWN = 4
End Enum
