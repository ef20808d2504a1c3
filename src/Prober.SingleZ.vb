Partial Public Class Prober

    ''' <summary>
    ''' The codes FindPort returns instead of a port number. They are negative, so neither a port
    ''' (1 to 10) nor "none found" (0) can be taken for them.
    ''' </summary>
    Public Const cieFailure As Integer = -1
    Public Const cieGenericFailure As Integer = -2

    ''' <summary>
    ''' Single-Z query for the Access family and the custom model: the Z motor's step count, read
    ''' with "!QL", converted to microns.
    ''' </summary>
    Private Function QueryZ(ByRef dZLocation As Double, Optional ByVal bUseCorrectionDelay As Boolean = False) As ProberError
        Dim tmpRet As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            If bUseCorrectionDelay = True Then
                If miCorrectQueryDelay > 0 Then
                    Threading.Thread.Sleep(miCorrectQueryDelay)
                End If
            Else
                If miQueryDelay > 0 Then
                    Threading.Thread.Sleep(miQueryDelay)
                End If
            End If

            tmpRet = QueryMotorSteps(miZMotor, dZLocation, True)
            If tmpRet <> ProberError.None Then
                Return tmpRet
            End If

            dZLocation = StepsToMicrons(dZLocation, mdZResolutionFactor)
            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Query Z Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Sets the Z stepper's resolution to 0, as the power-up program does.
    ''' </summary>
    Private Function SetZResolution() As ProberError
        Dim tmpRet As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            tmpRet = SendSerialCommand("OB 2 " & miZStepper & " 4 0 WC")
            If tmpRet <> ProberError.None Then
                Return tmpRet
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Z Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Relative Z move in microns. With bAck False the caller collects the acknowledge.
    ''' </summary>
    Private Function MoveZDistance(ByVal dZDistance As Double, Optional ByVal bAck As Boolean = True) As ProberError
        Dim inZSteps As Long
        Dim ceError As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            ceError = SetZResolution()
            If ceError <> ProberError.None Then
                Return ceError
            End If
            inZSteps = MicronsToSteps(dZDistance, mdZResolutionFactor)

            If inZSteps <> 0 Then
                ceError = SendSerialCommand("V1 " & miZMotor & " " & inZSteps & " WC")
                If ceError <> ProberError.None Then
                    Return ceError
                End If
            End If

            If bAck Then
                ceError = Acknowledge()
                If ceError <> ProberError.None Then
                    'Just in case we lost the motor stopped acknowledge due to some other variable problem so try again
                    ceError = Acknowledge()
                    If ceError <> ProberError.None Then
                        Return ceError
                    End If
                End If
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Move Z Distance Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Absolute Z move, clamped to the slot's top of travel and to 0. On success dZMicrons holds
    ''' the clamped target.
    ''' </summary>
    Private Function MoveZPosition(ByRef dZMicrons As Double, ByVal psSlot As ProberSlot) As ProberError
        Dim dZAbsolute As Double
        Dim dZDistance As Double
        Dim dZSlotTopOfTravel As Double
        Dim ceError As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            dZSlotTopOfTravel = GetMaximumZTravelMicrons(psSlot)

            ceError = QueryZ(dZAbsolute, False)
            If ceError <> ProberError.None Then
                Return ceError
            End If

            If dZMicrons < dZSlotTopOfTravel Then
                dZDistance = dZSlotTopOfTravel - dZAbsolute
                dZMicrons = dZSlotTopOfTravel
            ElseIf dZMicrons > 0 Then
                dZDistance = -dZAbsolute
                dZMicrons = 0
            Else
                dZDistance = dZMicrons - dZAbsolute
            End If

            ceError = MoveZDistance(dZDistance, True)
            If ceError <> ProberError.None Then
                Return ceError
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Move Z Position Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

End Class
