Option Strict Off

''' <summary>
''' Values are implicit from 0, so None is what an unassigned variable of this type holds.
''' </summary>
Public Enum GroupeCategoryEnum
    None
    Real
    Simulated
End Enum

''' <summary>
''' Values are implicit: Linear = 0, ConstantAfter = 1, ConstantBefore = 2.
''' </summary>
Public Enum SensorInterpolationModeEnum
    Linear
    ConstantAfter
    ConstantBefore
End Enum


''' <summary>
''' Measured = 0 is the default of an unassigned variable.
''' </summary>
Public Enum SensorTypeEnum
    Measured
    Computed
End Enum

''' <summary>
''' Values follow order: None = 0, Temperature = 1, Precipitation = 2. The stochastic generator
''' corrects only Temperature and Precipitation.
''' </summary>
Public Enum SensorCategoryEnum
    None
    Temperature
    Precipitation
    ETP
    ''' <summary>
    ''' Implicit numbering: inserting a member shifts all later values; BiasP is 23.
    ''' </summary>
    Debit
    Altitude
    Vitesse
    Humidite
    HauteurNeige
    Rayonnement
    Puissance
    Tmin
    Tmax
    Prix
    Volume
    Delta
    TemperatureSol
    TemperatureSurface
    Angle
    Pression
    RayonnementDiffus
    Taux
    Surface
    BiasP
End Enum


#Region "Type pour les enregistrement"
#End Region

#Region "BinaryFile"

#End Region

#Region "Station des cartes maniptes"
#End Region
