' Moves two X/Y axis pairs by relative micron distances for calibration, and steers one X/Y
' position toward a target by repeated measured corrections. MoveXYXYDistanceCal checks
' initialisation and a fixed key string, then hands non-THP probers to MoveXYDistanceCal. For THP
' probers it sets each axis's resolution, converts microns to steps and packs up to four axis
' moves into one serial "V<n> … WC " command. CorrectXY alternates QueryXY and MoveXYDistance
' until the error is within mgiXYAccuracy or miXYCorrections passes are used up. Both depend on
' shared Prober state such as gbInit, ptProber, the resolution factors and the motor rate, and
' both record caught exceptions in gLastErrorInfo.
Option Strict Off
Option Explicit On

Partial Public Class Prober

    Private Const miDHCalSpacing As Integer = 20000
    ''' <summary>
    ''' Largest correction CorrectXY commands on either axis in one pass, so a bigger error is
    ''' closed over several passes.
    ''' </summary>
    Private Const mcMaxCorrectionXY As Double = 25400.0   'Microns

    ''' <summary>
    ''' Returns ProberError.None on success, otherwise the first failing step's error. bAck controls
    ''' whether the controller's completion acknowledgement is awaited. An iResolution of -1 picks
    ''' resolutions from distance; any other value is applied, with dResolutionFactor, to every axis
    ''' of each enabled head.
    ''' </summary>
    Public Function MoveXYXYDistanceCal(ByVal sSecure As String, ByVal dX1Distance As Double, ByVal dY1Distance As Double, ByVal dX2Distance As Double, ByVal dY2Distance As Double, Optional ByVal bAck As Boolean = True, Optional ByVal iResolution As Integer = -1, Optional ByVal dResolutionFactor As Double = 0.0) As ProberError
        Try
            ' Checked before the key string and the prober type, so an uninitialised prober
            ' returns NotInit whatever the other arguments are.
            If gbInit = False Then MoveXYXYDistanceCal = ProberError.NotInit : Exit Function
            'Check password
            If sSecure <> "MFGRV1" Then MoveXYXYDistanceCal = ProberError.Calibration : Exit Function

            ' Holds the last step's status and becomes the return value when the function finishes
            ' normally.
            Dim eError As ProberError

            ' Only THP probers jump to the four-axis code below. Every other type falls through to
            ' the single-pair delegation.
            Select Case ptProber
                Case ProberType.ProberTHP
                    GoTo Handle_THP
            End Select

            ' Non-THP probers move only the first pair; dX2Distance and dY2Distance are ignored on
            ' this path.
            eError = MoveXYDistanceCal(sSecure, dX1Distance, dY1Distance, bAck, iResolution, dResolutionFactor)
            MoveXYXYDistanceCal = eError
            Exit Function
Handle_THP:
            ' In VB.NET all four variables here are Long, not only the last.
            Dim slX1Steps, slY1Steps, slX2Steps, slY2Steps As Long
            ' Four slots, indices 0 to 3, one for each possible axis move. sMove is the full
            ' serial string built from them.
            Dim sCommand(3) As String, sMove As String
            ' Holds the step count for the same slot of sCommand, so the Select below can order
            ' the axis moves without parsing strings.
            Dim alSteps(3) As Long
            ' Number of filled slots. Axes with zero steps are skipped, so it ends between 0 and 4
            ' and picks the Select case.
            Dim iCommands As Integer
            ' Stays True only if every axis takes the correction-resolution branch or an explicit
            ' resolution is given. Any long or short branch clears it, which decides whether the
            ' rate change and the "RN "/"RY " commands are sent.
            Dim bSmoothMove As Boolean = True

            iCommands = 0

            ' Automatic mode sets resolutions on all four axes, whether or not gZ1Enabled or
            ' gZ2Enabled is set.
            If iResolution = -1 Then
                'Calculate First Steps  - Back Pad 1
                If Math.Abs(dX1Distance) > mdXYShortDistanceMicrons Then
                    ' The distance above mdXYShortDistanceMicrons is checked first, so it wins
                    ' even when the correction threshold is also exceeded. A failed resolution
                    ' change returns before any motion command is sent.
                    eError = SetXResolution(miXYLongResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    ' The factor passed to MicronsToSteps must match the resolution just set, or
                    ' the step count will not equal the requested distance.
                    slX1Steps = MicronsToSteps(dX1Distance, mdXLongResolutionFactor)
                    bSmoothMove = False

                ElseIf Math.Abs(dX1Distance) > mdXYCorrectionDistanceMicrons Then
                    eError = SetXResolution(miXYShortResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX1Steps = MicronsToSteps(dX1Distance, mdXShortResolutionFactor)
                    bSmoothMove = False
                Else
                    eError = SetXResolution(miXYCorrectionResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX1Steps = MicronsToSteps(dX1Distance, mdXCorrectionResolutionFactor)
                End If

                If Math.Abs(dY1Distance) > mdXYShortDistanceMicrons Then
                    eError = SetYResolution(miXYLongResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY1Steps = MicronsToSteps(dY1Distance, mdYLongResolutionFactor)
                    bSmoothMove = False

                ElseIf Math.Abs(dY1Distance) > mdXYCorrectionDistanceMicrons Then
                    eError = SetYResolution(miXYShortResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY1Steps = MicronsToSteps(dY1Distance, mdYShortResolutionFactor)
                    bSmoothMove = False
                Else
                    eError = SetYResolution(miXYCorrectionResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY1Steps = MicronsToSteps(dY1Distance, mdYCorrectionResolutionFactor)
                End If

                ' A zero step count adds no slot. A 0 µm axis, or one too small to round to a
                ' step, produces no motor command.
                If slX1Steps <> 0 Then
                    ' Each slot reads "<motor> <steps> ". For example, 500 steps on X gives the
                    ' motor number, then " 500 ", with a trailing space so slots can be
                    ' concatenated.
                    sCommand(iCommands) = miXMotor & " " & slX1Steps & " "
                    alSteps(iCommands) = slX1Steps
                    iCommands += 1
                End If

                If slY1Steps <> 0 Then
                    sCommand(iCommands) = miYMotor & " " & slY1Steps & " "
                    alSteps(iCommands) = slY1Steps
                    iCommands += 1
                End If

                'Calculate Second Steps  - Back Pad 2
                If Math.Abs(dX2Distance) > mdXYShortDistanceMicrons Then
                    ' The second pair repeats the first pair's three-band choice, using the X2/Y2
                    ' resolution setters and their own factor sets.
                    eError = SetX2Resolution(miXYLongResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX2Steps = MicronsToSteps(dX2Distance, mdX2LongResolutionFactor)
                    bSmoothMove = False

                ElseIf Math.Abs(dX2Distance) > mdXYCorrectionDistanceMicrons Then
                    eError = SetX2Resolution(miXYShortResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX2Steps = MicronsToSteps(dX2Distance, mdX2ShortResolutionFactor)
                    bSmoothMove = False
                Else
                    eError = SetX2Resolution(miXYCorrectionResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX2Steps = MicronsToSteps(dX2Distance, mdX2CorrectionResolutionFactor)
                End If

                If Math.Abs(dY2Distance) > mdXYShortDistanceMicrons Then
                    eError = SetY2Resolution(miXYLongResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY2Steps = MicronsToSteps(dY2Distance, mdY2LongResolutionFactor)
                    bSmoothMove = False

                ElseIf Math.Abs(dY2Distance) > mdXYCorrectionDistanceMicrons Then
                    eError = SetY2Resolution(miXYShortResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY2Steps = MicronsToSteps(dY2Distance, mdY2ShortResolutionFactor)
                    bSmoothMove = False
                Else
                    eError = SetY2Resolution(miXYCorrectionResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY2Steps = MicronsToSteps(dY2Distance, mdY2CorrectionResolutionFactor)
                End If

                If slX2Steps <> 0 Then
                    sCommand(iCommands) = miX2Motor & " " & slX2Steps & " "
                    alSteps(iCommands) = slX2Steps
                    iCommands += 1
                End If

                If slY2Steps <> 0 Then
                    sCommand(iCommands) = miY2Motor & " " & slY2Steps & " "
                    alSteps(iCommands) = slY2Steps
                    iCommands += 1
                End If
            Else
                ' An explicit resolution always counts as a smooth move, so "RN " and the 20000
                ' rate surround the motion.
                bSmoothMove = True

                ' Only an enabled head gets commands. With gZ1Enabled False, dX1Distance and
                ' dY1Distance are silently dropped.
                If (gZ1Enabled) Then
                    'Calculate First Steps
                    eError = SetXResolution(iResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    ' The one dResolutionFactor is used for all four axes, so the caller must
                    ' supply the factor that belongs to iResolution.
                    slX1Steps = MicronsToSteps(dX1Distance, dResolutionFactor)
                    eError = SetYResolution(iResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY1Steps = MicronsToSteps(dY1Distance, dResolutionFactor)

                    If slX1Steps <> 0 Then
                        sCommand(iCommands) = miXMotor & " " & slX1Steps & " "
                        alSteps(iCommands) = slX1Steps
                        iCommands += 1
                    End If

                    If slY1Steps <> 0 Then
                        sCommand(iCommands) = miYMotor & " " & slY1Steps & " "
                        alSteps(iCommands) = slY1Steps
                        iCommands += 1
                    End If
                End If

                If (gZ2Enabled) Then
                    'Calculate Second Steps
                    eError = SetX2Resolution(iResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slX2Steps = MicronsToSteps(dX2Distance, dResolutionFactor)
                    eError = SetY2Resolution(iResolution)
                    If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
                    slY2Steps = MicronsToSteps(dY2Distance, dResolutionFactor)

                    If slX2Steps <> 0 Then
                        sCommand(iCommands) = miX2Motor & " " & slX2Steps & " "
                        alSteps(iCommands) = slX2Steps
                        iCommands += 1
                    End If

                    If slY2Steps <> 0 Then
                        sCommand(iCommands) = miY2Motor & " " & slY2Steps & " "
                        alSteps(iCommands) = slY2Steps
                        iCommands += 1
                    End If
                End If
            End If


            ' Only for explicit-resolution or short moves: the motor rate is changed to 20000 and
            ' "RN " is sent before the move. "RY " and the normal rate follow it.
            If bSmoothMove Then
                ' The return value of SetMotorRate is not checked. Only a failed "RN " stops the
                ' move, and it does so before any motion command is sent.
                SetMotorRate(20000)
                eError = SendSerialCommand("RN ")
                If eError <> ProberError.None Then MoveXYXYDistanceCal = eError : Exit Function
            End If

            ' Case 0 sends no motion, but a smooth move still sends "RN " above and "RY " below,
            ' and the acknowledgement is still polled.
            Select Case iCommands
                Case 0

                Case 1
                    ' Single move format: "V1 " plus one slot plus "WC ". The count after V must
                    ' equal the number of slots that follow.
                    sMove = "V1 " & sCommand(0) & "WC "
                    eError = SendSerialCommand(sMove)
                    ' After a failed move, "RY " (and a smooth move's normal rate) is restored and
                    ' the move error is returned.
                    If eError <> ProberError.None Then
                        If bSmoothMove Then SetMotorRate(mgiXYRate)
                        SendSerialCommand("RY ")
                        MoveXYXYDistanceCal = eError
                        Exit Function
                    End If

                Case 2
                    ' Slots are sent largest signed step count first, and a tie keeps the earlier
                    ' slot first. For example, X 500 and Y -200 give "V2 X… Y… WC ", while X -300
                    ' and Y 100 send Y first.
                    If alSteps(0) >= alSteps(1) Then
                        sMove = "V2 " & sCommand(0) & sCommand(1) & "WC "
                    Else
                        sMove = "V2 " & sCommand(1) & sCommand(0) & "WC "
                    End If
                    eError = SendSerialCommand(sMove)
                    If eError <> ProberError.None Then
                        If bSmoothMove Then SetMotorRate(mgiXYRate)
                        SendSerialCommand("RY ")
                        MoveXYXYDistanceCal = eError
                        Exit Function
                    End If

                Case 3
                    ' The nested tests form a three-way descending sort. For example, steps 10,
                    ' 40, 25 fail the first test, pass 40 >= 25 and fail 10 >= 25, so the order is
                    ' slot 1, slot 2, slot 0.
                    If alSteps(0) >= alSteps(1) Then
                        If alSteps(0) >= alSteps(2) Then
                            If alSteps(1) >= alSteps(2) Then
                                sMove = "V3 " & sCommand(0) & sCommand(1) & sCommand(2) & "WC "
                            Else
                                sMove = "V3 " & sCommand(0) & sCommand(2) & sCommand(1) & "WC "
                            End If
                        Else
                            sMove = "V3 " & sCommand(2) & sCommand(0) & sCommand(1) & "WC "
                        End If
                    Else
                        If alSteps(1) >= alSteps(2) Then
                            If alSteps(0) >= alSteps(2) Then
                                sMove = "V3 " & sCommand(1) & sCommand(0) & sCommand(2) & "WC "
                            Else
                                sMove = "V3 " & sCommand(1) & sCommand(2) & sCommand(0) & "WC "
                            End If
                        Else
                            sMove = "V3 " & sCommand(2) & sCommand(1) & sCommand(0) & "WC "
                        End If
                    End If
                    eError = SendSerialCommand(sMove)
                    If eError <> ProberError.None Then
                        If bSmoothMove Then SetMotorRate(mgiXYRate)
                        SendSerialCommand("RY ")
                        MoveXYXYDistanceCal = eError
                        Exit Function
                    End If

                Case 4
                    ' Each branch fully orders four values, largest signed step count first, with
                    ' ties keeping slot order. For example, steps 5, 9, 2, 7 take the else branch
                    ' at the top, then 5 >= 2 and 5 < 7 with 9 >= 7, giving slot 1, slot 3, slot
                    ' 0, slot 2.
                    If alSteps(0) >= alSteps(1) Then
                        If alSteps(0) >= alSteps(2) Then
                            If alSteps(0) >= alSteps(3) Then
                                If alSteps(1) >= alSteps(2) Then
                                    If alSteps(1) >= alSteps(3) Then
                                        If alSteps(2) >= alSteps(3) Then
                                            sMove = "V4 " & sCommand(0) & sCommand(1) & sCommand(2) & sCommand(3) & "WC "
                                        Else
                                            sMove = "V4 " & sCommand(0) & sCommand(1) & sCommand(3) & sCommand(2) & "WC "
                                        End If
                                    Else
                                        sMove = "V4 " & sCommand(0) & sCommand(3) & sCommand(1) & sCommand(2) & "WC "
                                    End If
                                Else
                                    If alSteps(1) >= alSteps(3) Then
                                        sMove = "V4 " & sCommand(0) & sCommand(2) & sCommand(1) & sCommand(3) & "WC "
                                    Else
                                        If alSteps(2) >= alSteps(3) Then
                                            sMove = "V4 " & sCommand(0) & sCommand(2) & sCommand(3) & sCommand(1) & "WC "
                                        Else
                                            sMove = "V4 " & sCommand(0) & sCommand(3) & sCommand(2) & sCommand(1) & "WC "
                                        End If
                                    End If
                                End If
                            Else
                                If alSteps(1) >= alSteps(2) Then
                                    sMove = "V4 " & sCommand(3) & sCommand(0) & sCommand(1) & sCommand(2) & "WC "
                                Else
                                    sMove = "V4 " & sCommand(3) & sCommand(0) & sCommand(2) & sCommand(1) & "WC "
                                End If
                            End If
                        Else
                            If alSteps(2) >= alSteps(3) Then
                                If alSteps(0) >= alSteps(3) Then
                                    If alSteps(1) >= alSteps(3) Then
                                        sMove = "V4 " & sCommand(2) & sCommand(0) & sCommand(1) & sCommand(3) & "WC "
                                    Else
                                        sMove = "V4 " & sCommand(2) & sCommand(0) & sCommand(3) & sCommand(1) & "WC "
                                    End If
                                Else
                                    sMove = "V4 " & sCommand(2) & sCommand(3) & sCommand(0) & sCommand(1) & "WC "
                                End If
                            Else
                                sMove = "V4 " & sCommand(3) & sCommand(2) & sCommand(0) & sCommand(1) & "WC "
                            End If
                        End If
                    Else
                        If alSteps(0) >= alSteps(2) Then
                            If alSteps(0) >= alSteps(3) Then
                                If alSteps(2) >= alSteps(3) Then
                                    sMove = "V4 " & sCommand(1) & sCommand(0) & sCommand(2) & sCommand(3) & "WC "
                                Else
                                    sMove = "V4 " & sCommand(1) & sCommand(0) & sCommand(3) & sCommand(2) & "WC "
                                End If
                            Else
                                If alSteps(1) >= alSteps(3) Then
                                    sMove = "V4 " & sCommand(1) & sCommand(3) & sCommand(0) & sCommand(2) & "WC "
                                Else
                                    sMove = "V4 " & sCommand(3) & sCommand(1) & sCommand(0) & sCommand(2) & "WC "
                                End If
                            End If
                        Else
                            If alSteps(0) >= alSteps(3) Then
                                If alSteps(1) >= alSteps(2) Then
                                    sMove = "V4 " & sCommand(1) & sCommand(2) & sCommand(0) & sCommand(3) & "WC "
                                Else
                                    sMove = "V4 " & sCommand(2) & sCommand(1) & sCommand(0) & sCommand(3) & "WC "
                                End If
                            Else
                                If alSteps(1) >= alSteps(2) Then
                                    If alSteps(2) >= alSteps(3) Then
                                        sMove = "V4 " & sCommand(1) & sCommand(2) & sCommand(3) & sCommand(0) & "WC "
                                    Else
                                        If alSteps(1) >= alSteps(3) Then
                                            sMove = "V4 " & sCommand(1) & sCommand(3) & sCommand(2) & sCommand(0) & "WC "
                                        Else
                                            sMove = "V4 " & sCommand(3) & sCommand(1) & sCommand(2) & sCommand(0) & "WC "
                                        End If
                                    End If
                                Else
                                    If alSteps(2) >= alSteps(3) Then
                                        If alSteps(1) >= alSteps(3) Then
                                            sMove = "V4 " & sCommand(2) & sCommand(1) & sCommand(3) & sCommand(0) & "WC "
                                        Else
                                            sMove = "V4 " & sCommand(2) & sCommand(3) & sCommand(1) & sCommand(0) & "WC "
                                        End If
                                    Else
                                        sMove = "V4 " & sCommand(3) & sCommand(2) & sCommand(1) & sCommand(0) & "WC "
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' On a failed send the rate and "RY " are restored best effort, their results
                    ' are ignored, and the send error is returned.
                    eError = SendSerialCommand(sMove)
                    If eError <> ProberError.None Then
                        If bSmoothMove Then SetMotorRate(mgiXYRate)
                        SendSerialCommand("RY ")
                        MoveXYXYDistanceCal = eError
                        Exit Function
                    End If
            End Select

            ' After a successful move, the result of "RY " lands in eError. It becomes the return
            ' value only when bAck is False, because the acknowledgement overwrites it otherwise.
            If bSmoothMove Then
                SetMotorRate(mgiXYRate)
                eError = SendSerialCommand("RY ")
            End If

            ' The acknowledgement is polled once and, if that fails, once more. Only the second
            ' poll's result is kept.
            If bAck Then
                eError = Acknowledge()
                If eError <> ProberError.None Then eError = Acknowledge() 'Poll again
            End If

            ' The normal rate is set again after the acknowledgement, so a smooth move ends at
            ' mgiXYRate whichever path above ran.
            If bSmoothMove Then SetMotorRate(mgiXYRate)

            MoveXYXYDistanceCal = eError
            Exit Function
        Catch ex As Exception
            ' Any exception returns SoftwareError with its message kept for the caller. The rate
            ' and "RN " state are not restored on this path.
            gLastErrorInfo = "Move XYXY Distance Error: " & ex.Message
            MoveXYXYDistanceCal = ProberError.SoftwareError
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Both ByRef arguments carry the target position in and the measured position out. Returns
    ''' PositionAccuracy only when gbAccuracyErrors is set and no pass reached tolerance.
    ''' </summary>
    Private Function CorrectXY(ByRef dXPosition As Double, ByRef dYPosition As Double) As ProberError
        Dim bSuccess As Boolean = False
        Try
            If gbInit = False Then CorrectXY = ProberError.NotInit : Exit Function

            Select Case ptProber
                ' Only these prober types are corrected. Any other type skips to the end and
                ' returns None without querying or moving.
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Dim i As Integer
                    Dim dDeltaX As Double, dDeltaY As Double
                    Dim dMoveX As Double, dMoveY As Double
                    Dim eError As ProberError

                    ' Each pass measures first and moves only if still outside tolerance. The move
                    ' made on the last pass is never checked by the loop, and with miXYCorrections
                    ' of 0 or less no pass runs and bSuccess stays False.
                    For i = 1 To miXYCorrections
                        eError = QueryXY(dMoveX, dMoveY, False)
                        If eError <> ProberError.None Then CorrectXY = eError : Exit Function
                        ' The error is target minus measured, so a positive delta moves toward
                        ' larger coordinates.
                        dDeltaX = dXPosition - dMoveX
                        ' Clamping bounds a single move. For example, target 100000 and measured
                        ' 60000 give 40000, clamped to 25400; the next pass measures about 85400
                        ' and moves the remaining 14600.
                        If dDeltaX < -mcMaxCorrectionXY Then dDeltaX = -mcMaxCorrectionXY
                        If dDeltaX > mcMaxCorrectionXY Then dDeltaX = mcMaxCorrectionXY

                        dDeltaY = dYPosition - dMoveY
                        If dDeltaY < -mcMaxCorrectionXY Then dDeltaY = -mcMaxCorrectionXY
                        If dDeltaY > mcMaxCorrectionXY Then dDeltaY = mcMaxCorrectionXY

                        ' Both axes must be strictly inside mgiXYAccuracy at once. A delta exactly
                        ' equal to the accuracy still triggers another move.
                        If Math.Abs(dDeltaX) < mgiXYAccuracy And Math.Abs(dDeltaY) < mgiXYAccuracy Then
                            bSuccess = True
                            Exit For
                        End If
                        ' The move is relative and acknowledged, so the next QueryXY reads the
                        ' stage after it has settled.
                        eError = MoveXYDistance(dDeltaX, dDeltaY, True)
                        If eError <> ProberError.None Then CorrectXY = eError : Exit Function
                    Next

                    'Get Real Absolute Position for display
                    eError = QueryXY(dXPosition, dYPosition, False)
                    ' From here the ByRef arguments hold the measured position, not the requested
                    ' target, so the caller sees the actual location even when PositionAccuracy is
                    ' returned.
                    If eError <> ProberError.None Then CorrectXY = eError : Exit Function

                    ' With gbAccuracyErrors False, a correction that runs out of passes still
                    ' returns None, leaving the caller only the measured position to judge.
                    If gbAccuracyErrors And bSuccess = False Then
                        CorrectXY = ProberError.PositionAccuracy
                        Exit Function
                    End If
            End Select

            ' Reached after a correction within tolerance, after an out-of-tolerance result with
            ' gbAccuracyErrors off, or immediately for prober types that are not corrected.
            CorrectXY = ProberError.None
            Exit Function
        Catch ex As Exception
            ' Errors from QueryXY or MoveXYDistance are returned as they are. Only thrown
            ' exceptions become SoftwareError.
            gLastErrorInfo = "Correct XY Error: " & ex.Message
            CorrectXY = ProberError.SoftwareError
            Exit Function
        End Try
    End Function


End Class
