''' <summary>
''' Creates, writes and reads Sensor objects by branching on the sensor type and, for computed
''' sensors, on a subtype string. CreateNew builds an empty sensor and attaches the schema data to
''' it. Write puts an identifier string on the stream, then the subtype for computed sensors, then
''' lets the sensor write its own body. Read takes those strings back in the same order and hands
''' the rest of the stream to the matching sensor's read method. Write and Read must stay in step:
''' an identifier or subtype literal added to one needs the same literal and the same order in the
''' other.
''' </summary>
Public Class SensorFactory

    ''' <summary>
    ''' An unrecognised type or subtype falls through both Select blocks to the final Return
    ''' Nothing, so callers must handle a Nothing result.
    ''' </summary>
    Public Function CreateNew(ByVal SchemaData As SensorSchemaData) As Sensor
        Select Case SchemaData.Type
            Case SensorTypeEnum.Measured
                Dim myMeasuredSensor As New MeasuredSensor
                myMeasuredSensor.SchemaData = SchemaData
                Return myMeasuredSensor
            Case SensorTypeEnum.Computed
                Select Case SchemaData.SubType
                    Case "PrecFromDayAverage"
                        Dim myPrec As New CSPrecFromDayAverage
                        myPrec.SchemaData = SchemaData
                        Return myPrec

                    Case "TempFromDayAverage"
                        Dim myTemp As New CSTempFromDayAverage
                        myTemp.SchemaData = SchemaData
                        Return myTemp

                    Case "PrecFromCumul"
                        Dim myPrec As New CSPrecFromCumul
                        myPrec.SchemaData = SchemaData
                        Return myPrec

                    Case "TempFromDayMinMax"
                        Dim myTemp As New CSTempfromDayMinMax
                        myTemp.SchemaData = SchemaData
                        Return myTemp

                    Case Else
                End Select
            Case Else
        End Select
        Return Nothing
    End Function


    ''' <summary>
    ''' BinaryWriter.Write(String) writes a length-prefixed string, which Read takes back with
    ''' BR.ReadString. A sensor of any type other than the two handled here writes nothing, not even
    ''' an identifier.
    ''' </summary>
    Sub Write(ByRef BW As System.IO.BinaryWriter, ByVal Sensor As Sensor, ByVal WriteAsSingle As Boolean, ByVal constanttimestep As Boolean)

        Select Case Sensor.Type
            Case SensorTypeEnum.Measured
                BW.Write("BraviNo.MeasuredSensor")
                Dim MeasuredSensor As MeasuredSensor = CType(Sensor, MeasuredSensor)
                MeasuredSensor.Write(BW)
            Case SensorTypeEnum.Computed
                BW.Write("BraviNo.ComputedSensor")
                Dim ComputedSensor As ComputedSensor = CType(Sensor, ComputedSensor)
                BW.Write(ComputedSensor.SubType)
                ComputedSensor.Write(BW)
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' On an unknown identifier or subtype this returns Nothing after those strings have already
    ''' been consumed, so BR is left positioned at the start of that sensor's body.
    ''' </summary>
    Function Read(ByRef BR As System.IO.BinaryReader, ByVal Version As Single, ByVal ReadAsSingle As Boolean, ByVal constantTimeStep As Boolean, Optional ByVal TimeStep As Integer = 0) As Sensor
        Dim Identifier As String = BR.ReadString

        ' The file version replaces whatever constantTimeStep the caller passed. For example,
        ' Version 1.003 with ReadAsSingle True goes to ReadFromSingle, Version 1.004 goes to the
        ' sensor's own Read, and ReadAsSingle False always goes to ReadFromDouble whatever the
        ' version.
        If Version >= 1.004 Then
            constantTimeStep = True
        Else
            constantTimeStep = False
        End If


        Select Case Identifier
            Case "BraviNo.MeasuredSensor"
                Dim MDSensor As New MeasuredSensor

                If ReadAsSingle Then

                    If constantTimeStep Then
                        MDSensor.Read(BR)
                    Else
                        ' Only measured sensors receive the caller's TimeStep; every computed
                        ' subtype below is passed 0 instead.
                        MDSensor.ReadFromSingle(BR, Version, TimeStep)
                    End If
                Else

                    MDSensor.ReadFromDouble(BR, Version, TimeStep)
                End If
                Return MDSensor

            Case "BraviNo.ComputedSensor"
                ' The subtype string follows only the computed identifier, which matches the order
                ' Write uses.
                Dim Subtype As String = BR.ReadString
                Select Case Subtype
                    Case "PrecFromDayAverage"
                        Dim CSPrec As New CSPrecFromDayAverage
                        If ReadAsSingle Then
                            If constantTimeStep Then
                                CSPrec.Read(BR)
                            Else
                                CSPrec.ReadFromSingle(BR, Version, 0)
                            End If
                        Else

                            CSPrec.ReadFromDouble(BR, Version, 0)
                        End If
                        Return CSPrec
                    Case "TempFromDayAverage"
                        Dim CSTemp As New CSTempFromDayAverage
                        If ReadAsSingle Then
                            If constantTimeStep Then
                                CSTemp.Read(BR)
                            Else
                                CSTemp.ReadFromSingle(BR, Version, 0)
                            End If

                        Else

                            CSTemp.ReadFromDouble(BR, Version, 0)
                        End If
                        Return CSTemp
                    Case "TempFromDayMinMax"
                        Dim CSTemp As New CSTempfromDayMinMax
                        If ReadAsSingle Then
                            If constantTimeStep Then
                                CSTemp.Read(BR)
                            Else
                                CSTemp.ReadFromSingle(BR, Version, 0)
                            End If

                        Else
                            CSTemp.ReadFromDouble(BR, Version, 0)
                        End If
                        Return CSTemp

                    Case "PrecFromCumul"
                        Dim CSPrec As New CSPrecFromCumul
                        If ReadAsSingle Then
                            If constantTimeStep Then
                                CSPrec.Read(BR)
                            Else
                                CSPrec.ReadFromSingle(BR, Version, 0)
                            End If

                        Else
                            CSPrec.ReadFromDouble(BR, Version, 0)
                        End If
                        Return CSPrec


                    Case Else

                End Select
            Case Else

        End Select
        Return Nothing
    End Function

End Class
