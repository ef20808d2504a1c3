Imports System.IO
Imports System.Threading.Thread

Partial Public Class Prober

    ''' <summary>
    ''' Caps a single correction pass at 5080 microns. A larger error takes several passes.
    ''' </summary>
    Private Const mcMaxCorrectionZ As Double = 5080 '20 "  millimeters

#Region "ZZ Functions"

    ''' <summary>
    ''' Moves Z1 and/or Z2 to new positions while simultaneously 
    ''' moving the X/Y slider of one or both of the probes. The Z movement 
    ''' happens first, moving both Z1 and Z2 away from the other one's site.  
    ''' On the pick up side of the prober, move the 
    ''' Z away, move X/Y, then move Z away.  On the place side, 
    ''' move X/Y, move Z away, move X/Y.  Then 
    ''' move both Z1 and Z2 to their final positions.
    ''' It employs a number of segments to avoid collisions.  For example,
    ''' if the test probe (Z1) goes down onto the pad and the common probe (Z2)
    ''' is moving to it's next site, they should not collide on the XY plane.
    ''' during the movement.  Likewise if the Z2 is moving down and the 
    ''' Z1 is moving to a new X/Y location.  It needs to be able to ack both 
    ''' moves so it waits for both moves to complete before moving to 
    ''' the next segment.  
    ''' </summary>
    ''' <param name="dZ1UpMicrons">Absolute position down starting at zero for Z1 
    ''' (while moving).</param>
    ''' <param name="dZ2UpMicrons">Absolute position down starting at zero for Z2 
    ''' (while moving).</param>
    ''' <param name="dX1Microns">Absolute position left starting at zero for X1.</param>
    ''' <param name="dY1Microns">Absolute position back starting at zero for Y1.  </param>
    ''' <param name="dX2Microns">Absolute position left starting at zero for X2.  </param>
    ''' <param name="dY2Microns">Absolute position back starting at zero for Y2.  </param>
    ''' <param name="dZ1DownMicrons">Absolute position down starting at zero for Z1 
    ''' (after moving).</param>
    ''' <param name="dZ2DownMicrons">Absolute position down starting at zero for Z2 
    ''' (after moving).</param>
    ''' <param name="psSlot">Whether to move the Z up to the top slot, 
    ''' middle slot, bottom slot, or base.  If the up is not at location 
    ''' zero, then this is ignored.</param>
    ''' <param name="bMoveTestProbe">Whether the test probe shall move.</param>
    ''' <param name="bMoveCommonProbe">Whether the common probe shall move.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MoveZZXYXYZZPosition(ByVal dZ1UpMicrons As Double, ByVal dZ2UpMicrons As Double, ByVal dX1Microns As Double, ByVal dY1Microns As Double, ByVal dX2Microns As Double, ByVal dY2Microns As Double, ByVal dZ1DownMicrons As Double, ByVal dZ2DownMicrons As Double, ByVal psSlot As ProberSlot, ByVal bMoveTestProbe As Boolean, ByVal bMoveCommonProbe As Boolean, ByVal dX1Offset As Double, ByVal dY1Offset As Double, ByVal dX2Offset As Double, ByVal dY2Offset As Double) As ProberError

        Dim iProberError As ProberError

        Dim dCommonX1, dCommonY1, dCommonX2, dCommonY2 As Double
        Dim dAdjustX1, dAdjustY1, dAdjustX2, dAdjustY2 As Double

        Dim dCommonZ1, dCommonZ2, dRelativeZ1DownMicrons, dRelativeZ2DownMicrons As Double

        Dim dMaxZTravelMicrons As Double
        Dim dRelativeZ1UpMicrons, dRelativeZ2UpMicrons As Double

        Dim dNewZ1, dNewZ2, dCurrentZ1, dCurrentZ2 As Double

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP 'This probe accepts a command such as "V2 2 1000 3 2000 WC" to move Z1 and Z2 simultaneously.
                    ' These start positions are where the XY segments begin. They are also the
                    ' targets kept for a probe that is not moving.
                    iProberError = QueryXYXY(dCommonX1, dCommonY1, dCommonX2, dCommonY2, False, -1, True)
                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    iProberError = QueryZZ(dCurrentZ1, dCurrentZ2)
                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' An unknown slot gives a limit of 0. Every Z target then clamps to 0, fully
                    ' up.
                    Select Case psSlot

                        Case ProberSlot.Top
                            dMaxZTravelMicrons = mdMaxZTopTravelMicrons

                        Case ProberSlot.Middle
                            dMaxZTravelMicrons = mdMaxZMiddleTravelMicrons

                        Case ProberSlot.Bottom
                            dMaxZTravelMicrons = mdMaxZBottomTravelMicrons

                        Case ProberSlot.Base
                            dMaxZTravelMicrons = mdMaxZBaseTravelMicrons

                        Case Else
                            dMaxZTravelMicrons = 0

                    End Select

                    ' A disabled probe has its targets zeroed before clamping, so its Z aims for 0
                    ' and its XY for the origin.
                    If Not gZ1Enabled Then
                        dZ1UpMicrons = 0
                        dX1Microns = 0
                        dY1Microns = 0
                        dZ1DownMicrons = 0
                    End If

                    If Not gZ2Enabled Then
                        dZ2UpMicrons = 0
                        dX2Microns = 0
                        dY2Microns = 0
                        ConvertXY2ToXY1(dX2Microns, dY2Microns, False)
                        dZ2DownMicrons = 0
                    End If

#Region "Calculate Z1"
                    'In the following lines of code, first the safe up distance is determined.
                    'Then, the actual down distance that if any should move the Z's more towards the
                    'other probe is calculated.  At this point, both multi-axis moves are performed.
                    'Then the safe down amount is found and both (Z2 may be zero if safe) multi-axis moves 
                    'are executed again.  This covers the three f1 segments in the File IO protocol doc.

                    If Not bMoveTestProbe Then
                        ' When the probe does not move, its up leg is zero and dNewZ1 holds the
                        ' current height, so the down leg is measured from where it is.
                        dRelativeZ1UpMicrons = 0
                        dNewZ1 = dCurrentZ1
                    Else
                        ' Targets below the slot limit go to the limit and targets above 0 go to
                        ' 0. Only the relative leg is stored; dZ1UpMicrons itself is left
                        ' unchanged. Example: limit -20000, current -5000, target -30000 gives a
                        ' leg of -15000.
                        If dZ1UpMicrons < dMaxZTravelMicrons Then
                            dRelativeZ1UpMicrons = dMaxZTravelMicrons - dCurrentZ1 'we need to move negative direction which
                        ElseIf dZ1UpMicrons > 0 Then                                'is relative positive.  Thats why current z - zup
                            dRelativeZ1UpMicrons = -dCurrentZ1
                        Else : dRelativeZ1UpMicrons = dZ1UpMicrons - dCurrentZ1
                        End If

                        dNewZ1 = dCurrentZ1 + dRelativeZ1UpMicrons

                    End If

                    ' The down leg is measured from dNewZ1, the height after the up leg, not from
                    ' the current height. Example: current -8000 and up target 0 give a leg of
                    ' +8000 and dNewZ1 = 0. A down target of -12000 then gives a leg of -12000.
                    If dZ1DownMicrons < dMaxZTravelMicrons Then
                        dRelativeZ1DownMicrons = dMaxZTravelMicrons - dNewZ1
                    ElseIf dZ1DownMicrons > 0 Then
                        dRelativeZ1DownMicrons = -dNewZ1
                    Else : dRelativeZ1DownMicrons = dZ1DownMicrons - dNewZ1
                    End If

                    ' This is the absolute height handed to CorrectZZ after the down leg.
                    dCommonZ1 = dNewZ1 + dRelativeZ1DownMicrons
#End Region

#Region "Calculate Z2"

                    ' Same rules as Z1, using Z2's own current height.
                    If Not bMoveCommonProbe Then
                        dRelativeZ2UpMicrons = 0
                        dNewZ2 = dCurrentZ2
                    Else
                        If dZ2UpMicrons < dMaxZTravelMicrons Then
                            dRelativeZ2UpMicrons = dMaxZTravelMicrons - dCurrentZ2 'we need to move negative direction which
                        ElseIf dZ2UpMicrons > 0 Then                                'is relative positive.  Thats why current z - zup
                            dRelativeZ2UpMicrons = -dCurrentZ2
                        Else : dRelativeZ2UpMicrons = dZ2UpMicrons - dCurrentZ2
                        End If

                        dNewZ2 = dCurrentZ2 + dRelativeZ2UpMicrons

                    End If

                    If dZ2DownMicrons < dMaxZTravelMicrons Then
                        dRelativeZ2DownMicrons = dMaxZTravelMicrons - dNewZ2
                    ElseIf dZ2DownMicrons > 0 Then
                        dRelativeZ2DownMicrons = -dNewZ2
                    Else : dRelativeZ2DownMicrons = dZ2DownMicrons - dNewZ2
                    End If

                    dCommonZ2 = dNewZ2 + dRelativeZ2DownMicrons

#End Region

#Region "Find Relative XY Moves"

                    ' XY targets are clamped to the range from 0 to the travel limit plus offset.
                    ' The target variable itself is rewritten, so validation and the move both use
                    ' the clamped value.
                    If dX1Microns > mdMaxXTravelMicrons + dX1Offset Then 'find relative move to bring 1 to desired x loc
                        dAdjustX1 = mdMaxXTravelMicrons + dX1Offset - dCommonX1
                        dX1Microns = mdMaxXTravelMicrons + dX1Offset
                    ElseIf dX1Microns < 0 Then
                        dAdjustX1 = -dCommonX1
                        dX1Microns = 0
                    Else : dAdjustX1 = dX1Microns - dCommonX1
                    End If

                    ' The Y1 upper bound subtracts dY1Offset; the other three bounds add their
                    ' offset.
                    If dY1Microns > mdMaxYTravelMicrons - dY1Offset Then
                        dAdjustY1 = mdMaxYTravelMicrons - dY1Offset - dCommonY1
                        dY1Microns = mdMaxYTravelMicrons - dY1Offset
                    ElseIf dY1Microns < 0 Then
                        dAdjustY1 = -dCommonY1
                        dY1Microns = 0
                    Else : dAdjustY1 = dY1Microns - dCommonY1
                    End If

                    ' The dAdjust values are read only by the message box below.
                    If dX2Microns > mdMaxXTravelMicrons + dX2Offset Then
                        dAdjustX2 = mdMaxXTravelMicrons + dX2Offset - dCommonX2
                        dX2Microns = mdMaxXTravelMicrons + dX2Offset
                    ElseIf dX2Microns < 0 Then
                        dAdjustX2 = -dCommonX2
                        dX2Microns = 0
                    Else : dAdjustX2 = dX2Microns - dCommonX2
                    End If

                    If dY2Microns > mdMaxYTravelMicrons + dY2Offset Then
                        dAdjustY2 = mdMaxYTravelMicrons + dY2Offset - dCommonY2
                        dY2Microns = mdMaxYTravelMicrons + dY2Offset
                    ElseIf dY2Microns < 0 Then
                        dAdjustY2 = -dCommonY2
                        dY2Microns = 0
                    Else
                        dAdjustY2 = dY2Microns - dCommonY2
                    End If

#End Region

                    ' Both Z legs run together and without an acknowledge, before any XY motion,
                    ' so each probe clears the other's site first.
                    iProberError = MoveZZDistance(dRelativeZ1UpMicrons, dRelativeZ2UpMicrons, False) 'go up as safety move

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' Corrects to the intermediate heights. CorrectZZ takes these ByRef and may
                    ' rewrite a positive value to 0.
                    iProberError = CorrectZZ(dNewZ1, dNewZ2)

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' Validation sees the clamped requested positions. A non-moving probe's target
                    ' is replaced by its start position only after this check.
                    If ValidatePositions(dX1Microns, dY1Microns, dX2Microns, dY2Microns) Then

                        ' With target equal to start, the segment move leaves this probe where it
                        ' is.
                        If Not bMoveTestProbe Then
                            dX1Microns = dCommonX1
                            dY1Microns = dCommonY1
                        End If

                        If Not bMoveCommonProbe Then
                            dX2Microns = dCommonX2
                            dY2Microns = dCommonY2
                        End If

                        iProberError = MoveXYXYSegments(dCommonX1, dCommonY1, dX1Microns, dY1Microns, dCommonX2, dCommonY2, dX2Microns, dY2Microns)

                        If iProberError <> ProberError.None Then Return iProberError

                        iProberError = CorrectXYXY(dX1Microns, dY1Microns, dX2Microns, dY2Microns, Nothing, True, True, True) 'correct xyxy

                        If iProberError <> ProberError.None Then Return iProberError

                        ' A probe that does not move gets no down leg.
                        If Not bMoveTestProbe Then dRelativeZ1DownMicrons = 0

                        If Not bMoveCommonProbe Then dRelativeZ2DownMicrons = 0

                        iProberError = MoveZZDistance(dRelativeZ1DownMicrons, dRelativeZ2DownMicrons, False) 'go down (same as up)

                        If iProberError <> ProberError.None Then Return iProberError

                        ' Corrects both probes to the final absolute heights computed above.
                        iProberError = CorrectZZ(dCommonZ1, dCommonZ2)

                        If iProberError <> ProberError.None Then
                            Return iProberError
                        End If

                        ' The down leg was sent without an acknowledge, so it is collected here. A
                        ' failed first acknowledge is tried once more before the error is
                        ' returned.
                        iProberError = Acknowledge()

                        If iProberError <> ProberError.None Then 'z moving - same acknowledge for both z axis
                            iProberError = Acknowledge()
                            If iProberError <> ProberError.None Then
                                Return iProberError
                            End If
                        End If

                    Else
                        ' MsgBox is modal and blocks until dismissed. The shown values are start
                        ' plus adjustment.
                        MsgBox("X1: " & (dAdjustX1 + dCommonX1).ToString & " Y1: " & (dAdjustY1 + dCommonY1).ToString & " X2: " & (dCommonX2 + dAdjustX2).ToString & " Y2: " & (dCommonY2 + dAdjustY2).ToString, , "Validate Positions")
                        Return ProberError.InvalidPositions
                    End If

                Case Else

                    ' On other probers only Z1, X1 and Y1 are passed on. The Z2 values, the X2/Y2
                    ' values, the offsets and the move flags are not used.
                    iProberError = MoveZXYZPosition(dZ1UpMicrons, dX1Microns, dY1Microns, dZ1DownMicrons, psSlot)

                    Return iProberError

            End Select

            ' On the THP path this is the result of the last acknowledge.
            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Move ZZXYXYZZ Position Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Query both Z1 and Z2 and repeat until the movement of both Z1 and Z2
    ''' have stopped.
    ''' </summary>
    ''' <param name="dZ1Location">The location query value.</param>
    ''' <param name="dZ2Location">The location query value.</param>
    ''' <returns>The location queried in microns.</returns>
    ''' <remarks></remarks>
    Public Function QueryZZ(ByRef dZ1Location As Double, ByRef dZ2Location As Double, Optional ByVal iDelay As Integer = -1) As ProberError

        Dim iProberError As ProberError

        Dim iTempDelay As Integer

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP 'This can be received from Z1 or Z2.  Z2 is preferable since 
                    'we may want to limit Z1 usage with a MF [this would be "1MFG"].

                    If iDelay = -1 Then
                        ' -1 selects the configured miQueryDelay.
                        iTempDelay = miQueryDelay
                    Else
                        iTempDelay = iDelay
                    End If

                    ' Controller "1" is selected for the queries. Every exit after this point
                    ' sends "0" first, including after a failed select.
                    iProberError = SetMotorController("1")
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    ' The wait is gated on miQueryDelay, not on iDelay. An explicit iDelay sets
                    ' the length but does not enable the wait when miQueryDelay is 0.
                    If miQueryDelay > 0 Then Sleep(iTempDelay)

                    iProberError = QueryMotorSteps(miZMotor, dZ1Location, False, True) 'microdc 132 motor controller 1 need microdc 72 resolution.
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    ' The factor is 1 / (1 / query factor + correction). Example: query factor 100
                    ' with correction 0 gives 100, and with correction 0.001 gives 1 / 0.011 ≈
                    ' 90.909.
                    dZ1Location = StepsToMicrons(dZ1Location, 1 / (1 / mdZQueryResolutionFactor + mdEncoderZCorrection), False)

                    iProberError = QueryMotorSteps(miZ2Motor, dZ2Location, False, True) 'microdc 132 motor controller 2 need microdc 72 resolution.
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    ' Z2 uses the same query factor as Z1 but its own encoder correction.
                    dZ2Location = StepsToMicrons(dZ2Location, 1 / (1 / mdZQueryResolutionFactor + mdEncoderZ2Correction), False)

                    iProberError = SetMotorController("0")

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                Case Else

                    ' Probers without a second Z always report Z2 as 0.
                    iProberError = QueryZ(dZ1Location, False)

                    dZ2Location = 0

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Query ZZ Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Moves both Z1 and Z2 relative to the current location.
    ''' </summary>
    ''' <param name="dZ1Distance">The distance to move Z1 in microns.</param>
    ''' <param name="dZ2Distance">The distance to move Z2 in microns.</param>
    ''' <param name="bAck">Whether to acknowledge move completion.</param>
    ''' <remarks></remarks>
    Private Function MoveZZDistance(ByVal dZ1Distance As Double, ByVal dZ2Distance As Double, Optional ByVal bAck As Boolean = True) As ProberError

        Dim iProberError As ProberError

        Dim iZSteps As Long = 0
        Dim iZ2Steps As Long = 0

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP 'This probe accepts a command such as "V2 2 1000 3 2000 MF" to move Z1 and Z2 simultaneously.

                    ' Controller "1" stays selected for the whole move. Each return path, and the
                    ' Catch, sends "0".
                    iProberError = SetMotorController("1")
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    ' Each axis converts microns to steps with its own resolution factor.
                    iZSteps = MicronsToSteps(dZ1Distance, mdZResolutionFactor)

                    iZ2Steps = MicronsToSteps(dZ2Distance, mdZ2ResolutionFactor)

                    iProberError = SetMotorRate(mgiZRate)
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    ' Both axes non-zero with Z2 enabled sends one V2. Z1 alone, or Z1 with Z2
                    ' disabled, sends V1 for Z1 and drops the Z2 distance. A zero Z1 sends V1 for
                    ' Z2 without checking gZ2Enabled. Both zero sends nothing.
                    If iZSteps <> 0 Then

                        If iZ2Steps <> 0 And gZ2Enabled Then

                            ' The axis with the larger step count is always listed first in V2.
                            If Math.Abs(iZSteps) >= Math.Abs(iZ2Steps) Then

                                iProberError = SendSerialCommand("V2 " & miZMotor & " " & iZSteps & " " & miZ2Motor & " " & iZ2Steps & " WC ")

                                If iProberError <> ProberError.None Then
                                    SetMotorController("0")
                                    Return iProberError
                                End If
                            Else

                                iProberError = SendSerialCommand("V2 " & miZ2Motor & " " & iZ2Steps & " " & miZMotor & " " & iZSteps & " WC ")

                                If iProberError <> ProberError.None Then
                                    SetMotorController("0")
                                    Return iProberError
                                End If
                            End If
                        Else
                            iProberError = SendSerialCommand("V1 " & miZMotor & " " & iZSteps & " WC ")

                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    Else
                        If iZ2Steps <> 0 Then
                            iProberError = SendSerialCommand("V1 " & miZ2Motor & " " & iZ2Steps & " WC ")

                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    End If

                    ' With bAck False no acknowledge is read here, so the caller must collect it.
                    If bAck Then
                        iProberError = Acknowledge()

                        If iProberError <> ProberError.None Then
                            ' One retry of the acknowledge before giving up.
                            iProberError = Acknowledge()
                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    End If

                    iProberError = SetMotorController("0")
                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                Case Else

                    ' Other probers move only Z1; dZ2Distance is ignored.
                    iProberError = MoveZDistance(dZ1Distance, bAck)

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Move ZZ Distance Error: " & ex.Message
            iProberError = SetMotorController("0")
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Moves both Z1 and Z2 relative to the current location for calibration.
    ''' </summary>
    ''' <param name="sSecure">The calibration access code.</param>
    ''' <param name="dZ1Distance">The distance to move Z1 in microns.</param>
    ''' <param name="dZ2Distance">The distance to move Z2 in microns.</param>
    ''' <param name="bAck">Whether to acknowledge move completion.</param>
    ''' <remarks></remarks>
    Public Function MoveZZDistanceCal(ByVal sSecure As String, ByVal dZ1Distance As Double, ByVal dZ2Distance As Double, Optional ByVal bAck As Boolean = True) As ProberError

        Dim iProberError As ProberError

        Dim iZSteps As Long = 0
        Dim iZ2Steps As Long = 0

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            ' The code is checked before the prober type, so it gates every path. Past this point
            ' the move is the same as MoveZZDistance.
            If sSecure <> "MFGRV1" Then
                Return ProberError.Calibration
            End If

            Select Case ptProber

                Case ProberType.ProberTHP

                    iProberError = SetMotorController("1")
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    iZSteps = MicronsToSteps(dZ1Distance, mdZResolutionFactor)

                    iZ2Steps = MicronsToSteps(dZ2Distance, mdZ2ResolutionFactor)

                    iProberError = SetMotorRate(mgiZRate)
                    If iProberError <> ProberError.None Then
                        SetMotorController("0")
                        Return iProberError
                    End If

                    If iZSteps <> 0 Then

                        If iZ2Steps <> 0 And gZ2Enabled Then

                            If Math.Abs(iZSteps) >= Math.Abs(iZ2Steps) Then

                                iProberError = SendSerialCommand("V2 " & miZMotor & " " & iZSteps & " " & miZ2Motor & " " & iZ2Steps & " WC ")

                                If iProberError <> ProberError.None Then
                                    SetMotorController("0")
                                    Return iProberError
                                End If
                            Else

                                iProberError = SendSerialCommand("V2 " & miZ2Motor & " " & iZ2Steps & " " & miZMotor & " " & iZSteps & " WC ")

                                If iProberError <> ProberError.None Then
                                    SetMotorController("0")
                                    Return iProberError
                                End If
                            End If
                        Else
                            iProberError = SendSerialCommand("V1 " & miZMotor & " " & iZSteps & " WC ")

                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    Else
                        If iZ2Steps <> 0 Then
                            iProberError = SendSerialCommand("V1 " & miZ2Motor & " " & iZ2Steps & " WC ")

                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    End If

                    ' Same single retry of the acknowledge as in MoveZZDistance.
                    If bAck Then
                        iProberError = Acknowledge()

                        If iProberError <> ProberError.None Then
                            iProberError = Acknowledge()
                            If iProberError <> ProberError.None Then
                                SetMotorController("0")
                                Return iProberError
                            End If
                        End If
                    End If

                    iProberError = SetMotorController("0")
                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                Case Else

                    iProberError = MoveZDistance(dZ1Distance, bAck)

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Move ZZ Distance Error: " & ex.Message
            SetMotorController("0")
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Sets the ZZ resolution.
    ''' </summary>
    ''' <param name="iZ1Resolution">The resolution part of the OB command.</param>
    ''' <param name="iZ2Resolution">The resolution part of the OB command.</param>
    ''' <returns>Attempts to set the ZZ resolution.</returns>
    ''' <remarks></remarks>
    Private Function SetZZResolution(ByVal iZ1Resolution As Integer, ByVal iZ2Resolution As Integer) As ProberError

        Dim iProberError As ProberError
        Dim sSerialCommand As String = ""

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP 'Sets the ZZ resolution.  Z 1 should be 72.  Z 2 should be 132.
                    'The difference in values are due to the slower rate of the Z 2 motor.

                    sSerialCommand = "OB 2 " & miZStepper & " 4 " & iZ1Resolution & " WC "
                    iProberError = SendSerialCommand(sSerialCommand)

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' Z2 is set only after Z1 succeeded. A failure here leaves Z1 already changed.
                    sSerialCommand = "OB 2 " & miZ2Stepper & " 4 " & iZ2Resolution & " WC "
                    iProberError = SendSerialCommand(sSerialCommand)

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                Case Else
                    ' Other probers ignore both resolution arguments.
                    iProberError = SetZResolution()

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Set ZZ Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Moves both Z1 and Z2 to an absolute position.
    ''' </summary>
    ''' <param name="dZ1Microns">The location to move Z1 in microns.</param>
    ''' <param name="dZ2Microns">The location to move Z2 in microns.</param>
    ''' <param name="psSlot">Whether to move the Z up to the top slot, 
    ''' middle slot, bottom slot, or base.</param>
    ''' <param name="bOverrideZ1">Whether the disabled probe should move anyway to the 
    ''' position of the slot.</param>
    ''' <param name="bOverrideZ2">Whether the disabled probe should move anyway to the 
    ''' position of the slot.</param>
    ''' <returns>Attempts to move both Z 1 and 2.</returns>
    ''' <remarks></remarks>
    Public Function MoveZZPosition(ByRef dZ1Microns As Double, ByRef dZ2Microns As Double, ByVal psSlot As ProberSlot, Optional ByVal bOverrideZ1 As Boolean = False, Optional ByVal bOverrideZ2 As Boolean = False) As ProberError

        Dim iProberError As ProberError

        Dim dStartZ1, dStartZ2 As Double
        Dim dMaxZTravelMicrons As Double

        Dim dRelativeZ1Microns, dRelativeZ2Microns As Double '+++ for up

        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP 'Using this command sets moving status of Z to "on" and also the Z1 or Z2.
                    ' An unknown slot gives a limit of 0, so both targets clamp to 0.
                    Select Case psSlot

                        Case ProberSlot.Top
                            dMaxZTravelMicrons = mdMaxZTopTravelMicrons

                        Case ProberSlot.Middle
                            dMaxZTravelMicrons = mdMaxZMiddleTravelMicrons

                        Case ProberSlot.Bottom
                            dMaxZTravelMicrons = mdMaxZBottomTravelMicrons

                        Case ProberSlot.Base
                            dMaxZTravelMicrons = mdMaxZBaseTravelMicrons

                        Case Else
                            dMaxZTravelMicrons = 0

                    End Select

                    ' Without an override, a disabled probe's target becomes 0.
                    If Not bOverrideZ1 Then
                        If Not gZ1Enabled Then dZ1Microns = 0
                    End If

                    If Not bOverrideZ2 Then
                        If Not gZ2Enabled Then dZ2Microns = 0
                    End If

                    ' Start heights are read after the targets are settled, just before the move.
                    iProberError = QueryZZ(dStartZ1, dStartZ2)

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' A target below the limit is written back as the limit. A target above 0 is
                    ' not rewritten here, but CorrectZZ writes 0 back into it through ByRef.
                    If dZ1Microns < dMaxZTravelMicrons Then
                        dRelativeZ1Microns = dMaxZTravelMicrons - dStartZ1
                        dZ1Microns = dMaxZTravelMicrons
                    ElseIf dZ1Microns > 0 Then
                        dRelativeZ1Microns = -dStartZ1
                    Else : dRelativeZ1Microns = dZ1Microns - dStartZ1
                    End If

                    If dZ2Microns < dMaxZTravelMicrons Then
                        dRelativeZ2Microns = dMaxZTravelMicrons - dStartZ2
                        dZ2Microns = dMaxZTravelMicrons
                    ElseIf dZ2Microns > 0 Then
                        dRelativeZ2Microns = -dStartZ2
                    Else : dRelativeZ2Microns = dZ2Microns - dStartZ2
                    End If

                    ' This move is acknowledged, unlike the segment moves in MoveZZXYXYZZPosition.
                    iProberError = MoveZZDistance(dRelativeZ1Microns, dRelativeZ2Microns)

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                    ' On success the caller's variables hold the clamped targets.
                    iProberError = CorrectZZ(dZ1Microns, dZ2Microns)

                    If iProberError <> ProberError.None Then
                        ' On a failed correction the caller sees both positions as 0, not the real
                        ' heights.
                        dZ1Microns = 0
                        dZ2Microns = 0
                        Return iProberError
                    End If

                Case Else

                    ' Other probers move only Z1, and dZ2Microns is left as passed.
                    iProberError = MoveZPosition(dZ1Microns, psSlot)

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Move ZZ Position Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Corrects both the Z1 and the Z2 to a precise location.
    ''' </summary>
    ''' <param name="dZ1Position">The position to correct Z1 in microns.</param>
    ''' <param name="dZ2Position">The position to correct Z2 in microns.</param>
    ''' <returns>Attempts to correct both the Z1 and the Z2.</returns>
    ''' <remarks></remarks>
    Private Function CorrectZZ(ByRef dZ1Position As Double, ByRef dZ2Position As Double) As ProberError

        Dim iProberError As ProberError

        Dim iQueryZCounter As Integer
        Dim dZ1Query, dZ1Diff As Double
        Dim dZ2Query, dZ2Diff As Double

        Try

            If Not gbInit Then
                Return ProberError.NotInit
            End If

            Select Case ptProber

                Case ProberType.ProberTHP

                    ' Runs at most miZCorrections passes. With a value of 0 or less no pass runs
                    ' and only the final query is made.
                    For iQueryZCounter = 1 To miZCorrections

                        iProberError = QueryZZ(dZ1Query, dZ2Query, miCorrectQueryDelay)

                        If iProberError <> ProberError.None Then
                            Return iProberError
                        End If

                        ' A target above 0 is forced to 0 and written back to the caller through
                        ' ByRef.
                        If dZ1Position > 0 Then
                            dZ1Position = 0
                        End If

                        dZ1Diff = dZ1Position - dZ1Query

                        ' Example: target -10000 and reading -2000 give a difference of -8000,
                        ' which is capped to -5080 for this pass.
                        If dZ1Diff < -mcMaxCorrectionZ Then
                            dZ1Diff = -mcMaxCorrectionZ
                        End If

                        If dZ1Diff > mcMaxCorrectionZ Then
                            dZ1Diff = mcMaxCorrectionZ
                        End If

                        If dZ2Position > 0 Then
                            dZ2Position = 0
                        End If

                        dZ2Diff = dZ2Position - dZ2Query

                        If dZ2Diff < -mcMaxCorrectionZ Then
                            dZ2Diff = -mcMaxCorrectionZ
                        End If

                        If dZ2Diff > mcMaxCorrectionZ Then
                            dZ2Diff = mcMaxCorrectionZ
                        End If

                        ' The comparison is strict, and both axes must be within mgiZAccuracy
                        ' before the loop ends early.
                        If Math.Abs(dZ1Diff) < mgiZAccuracy And Math.Abs(dZ2Diff) < mgiZAccuracy Then
                            Exit For
                        End If

                        ' Each correction move waits for its own acknowledge.
                        iProberError = MoveZZDistance(dZ1Diff, dZ2Diff)

                        If iProberError <> ProberError.None Then
                            Return iProberError
                        End If
                    Next

                    iProberError = QueryZZ(dZ1Query, dZ2Query, miCorrectQueryDelay) 'This forces the status to go to not moving

                    If iProberError <> ProberError.None Then
                        Return iProberError
                    End If

                Case Else

                    ' Other probers make no correction and report success.
                    iProberError = ProberError.None

            End Select

            Return iProberError

        Catch ex As Exception
            gLastErrorInfo = "Correct ZZ Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

#End Region

End Class
