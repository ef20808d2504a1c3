' Reads the four axis encoders of a two-head prober as micron positions, and drives relative moves
' on the same four axes with one multi-axis serial command. QueryXYXY and QueryXYXYCal get raw
' counts from QueryMotorSteps, which sends a position query over the serial link, reads a
' six-digit hex reply and sign-extends it. Each count is then scaled by its axis's encoder
' correction and by the query resolution factor. MoveXYXYDistance picks a step resolution for each
' axis from the move length, converts microns to steps, and sends one command listing the nonzero
' axes ordered by step count. Only the THP prober type uses the four-axis paths; other types fall
' back to the single-head QueryXY or MoveXYDistance, and every method reports failure as a
' ProberError instead of throwing.
Imports System.Math
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms.Form

Imports DorrovelSerial.Serial


Partial Public Class Prober
    'global variables for motors

    Public Function QueryXYXY(ByRef dX1Location As Double, ByRef dY1Location As Double, ByRef dX2Location As Double, ByRef dY2Location As Double, Optional ByVal bX2Y2 As Boolean = False, Optional ByVal iDelay As Integer = -1, Optional ByVal bProbe As Boolean = False) As ProberError
        ' Returns both heads' micron positions through the ByRef arguments, querying X1, Y1, X2
        ' and Y2 in that order. The first failing query returns its error at once, so earlier
        ' arguments already hold microns while later ones keep whatever QueryMotorSteps left in
        ' them. Unless bX2Y2 is True, the second head's position then goes through ConvertXY2ToXY1
        ' with bProbe.
        Dim perr As ProberError
        Dim iWait As Integer

        Try
            ' NotInit is returned before any delay or serial traffic whenever gbInit is False.
            If Not gbInit Then Return ProberError.NotInit
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' An iDelay of -1 (the default) takes the class-wide miQueryDelay and any
                    ' other value overrides it. A zero or negative result skips the sleep, so
                    ' motion is only given time to settle when the wait is positive.
                    If iDelay = -1 Then
                        iWait = miQueryDelay
                    Else
                        iWait = iDelay
                    End If
                    If iWait > 0 Then Thread.Sleep(iWait)

                    ' bZ False sends the query straight out with no motor-controller switch, and
                    ' bInvert False leaves the sign of the count as read.
                    perr = QueryMotorSteps(miXMotor, dX1Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    ' The signed raw count is scaled by one plus the axis's encoder correction
                    ' before conversion. For example, a count of 10000 with a correction of 0.002
                    ' becomes 10020 steps, which StepsToMicrons then converts with the query
                    ' resolution factor.
                    dX1Location = StepsToMicrons(dX1Location * (1 + mdEncoderXCorrection), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miYMotor, dY1Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dY1Location = StepsToMicrons(dY1Location * (1 + mdEncoderYCorrection), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miX2Motor, dX2Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dX2Location = StepsToMicrons(dX2Location * (1 + mdEncoderX2Correction), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miY2Motor, dY2Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dY2Location = StepsToMicrons(dY2Location * (1 + mdEncoderY2Correction), mdXYQueryResolutionFactor, False)

                    CalAdjustQuery(dX1Location, dY1Location, True, mpsSlot)
                    CalAdjustQuery(dX2Location, dY2Location, False, mpsSlot)

                    ' With bX2Y2 False the second head is reported in the first head's coordinate
                    ' frame; passing True returns the X2/Y2 encoder positions as measured.
                    If Not bX2Y2 Then
                        ConvertXY2ToXY1(dX2Location, dY2Location, bProbe)
                    End If
                Case Else
                    ' Non-THP types read only X1 and Y1 through QueryXY; X2 and Y2 keep the values
                    ' passed in, and bX2Y2, bProbe and iDelay have no effect.
                    perr = QueryXY(dX1Location, dY1Location, False)
            End Select
            Return perr
        Catch ex As Exception
            gLastErrorInfo = "Query XYXY Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    ''' <summary>
    ''' Does the same four encoder reads and corrections as QueryXYXY, but with no settling delay,
    ''' no CalAdjustQuery call and no conversion of the second head into the first head's frame.
    ''' NotInit is checked first. The call is then refused with ProberError.Calibration unless
    ''' sSecure equals the fixed key compared below.
    ''' </summary>
    Public Function QueryXYXYCal(ByVal sSecure As String, ByRef dX1Location As Double, ByRef dY1Location As Double, ByRef dX2Location As Double, ByRef dY2Location As Double) As ProberError
        Dim perr As ProberError

        Try
            If Not gbInit Then Return ProberError.NotInit
            If sSecure <> "MFGRV1" Then Return ProberError.Calibration
            Select Case ptProber
                Case ProberType.ProberTHP

                    perr = QueryMotorSteps(miXMotor, dX1Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dX1Location = StepsToMicrons(dX1Location * (1 + mdEncoderXCorrection), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miYMotor, dY1Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dY1Location = StepsToMicrons(dY1Location * (1 + mdEncoderYCorrection), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miX2Motor, dX2Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dX2Location = StepsToMicrons(dX2Location * (1 + mdEncoderX2Correction), mdXYQueryResolutionFactor, False)

                    perr = QueryMotorSteps(miY2Motor, dY2Location, False, False)
                    If perr <> ProberError.None Then Return perr
                    dY2Location = StepsToMicrons(dY2Location * (1 + mdEncoderY2Correction), mdXYQueryResolutionFactor, False)
                ' Other prober types report only X1 and Y1 here; X2 and Y2 are left as passed in.
                Case Else
                    perr = QueryXY(dX1Location, dY1Location, False)
            End Select
            Return perr
        Catch ex As Exception
            gLastErrorInfo = "Query XYXY Cal Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    Private Function CalAdjustQuery(ByRef dXCoordinate As Double, ByRef dYCoordinate As Double, _
                                ByVal bZ1 As Boolean, ByVal psSlot As ProberSlot) As Integer

        Try

            Return 0

        Catch ex As Exception
            gLastErrorInfo = "Query XYXY Cal Error: " & ex.Message
            Return 1
        End Try

    End Function
    ''' <summary>
    ''' Moves the four THP axes by relative micron distances in one command and returns the first
    ''' error met. Each axis's resolution is set on the controller before its steps are computed, so
    ''' an axis's step count and the controller's resolution come from the same tier. bFineRes
    ''' forces the correction tier, and only on the axes of enabled heads. bAck waits for
    ''' acknowledgement after the move.
    ''' </summary>
    Private Function MoveXYXYDistance(ByVal dX1Distance As Double, ByVal dY1Distance As Double, ByVal dX2Distance As Double, ByVal dY2Distance As Double, Optional ByVal bAck As Boolean = True, Optional ByVal bFineRes As Boolean = False) As ProberError

        Dim tmperr As ProberError
        Dim bFullStep As Boolean
        ' lSteps and sMove have four slots (indices 0 to 3). iMotors counts the filled slots and
        ' never exceeds 4, because each axis adds at most one entry.
        Dim iMotors As Integer, lSteps(3) As Long
        Dim lX1Steps As Long, lY1Steps As Long, lX2Steps As Long, lY2Steps As Long
        Dim sCmd As String
        Dim sMove(3) As String

        Try

            If Not gbInit Then Return ProberError.NotInit
            ' bFullStep starts True and is cleared by any axis that falls in the long or short
            ' tier. It decides whether the full-step rate handling below runs.
            bFullStep = True
            Select Case ptProber
                Case ProberType.ProberTHP

                    iMotors = 0
                    ' Each axis picks its tier by magnitude. Above mdXYShortDistanceMicrons it
                    ' uses the long resolution and factor. Above mdXYCorrectionDistanceMicrons,
                    ' but not the short threshold, it uses the short tier. Anything at or below
                    ' that, including zero, uses the correction tier. The tests are strict, so a
                    ' distance exactly on a threshold drops to the finer tier, and each axis is
                    ' decided independently of the others.
                    If Not bFineRes Then
                        ' set resolutions based on moves
                        If Abs(dX1Distance) > mdXYShortDistanceMicrons Then
                            tmperr = SetXResolution(miXYLongResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX1Steps = MicronsToSteps(dX1Distance, mdXLongResolutionFactor)
                            bFullStep = False
                        ElseIf Abs(dX1Distance) > mdXYCorrectionDistanceMicrons Then
                            tmperr = SetXResolution(miXYShortResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX1Steps = MicronsToSteps(dX1Distance, mdXShortResolutionFactor)
                            bFullStep = False
                        Else
                            tmperr = SetXResolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX1Steps = MicronsToSteps(dX1Distance, mdXCorrectionResolutionFactor)
                        End If
                        If Abs(dY1Distance) > mdXYShortDistanceMicrons Then
                            tmperr = SetYResolution(miXYLongResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY1Steps = MicronsToSteps(dY1Distance, mdYLongResolutionFactor)
                            bFullStep = False
                        ElseIf Abs(dY1Distance) > mdXYCorrectionDistanceMicrons Then
                            tmperr = SetYResolution(miXYShortResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY1Steps = MicronsToSteps(dY1Distance, mdYShortResolutionFactor)
                            bFullStep = False
                        Else
                            tmperr = SetYResolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY1Steps = MicronsToSteps(dY1Distance, mdYCorrectionResolutionFactor)
                        End If
                        ' An axis whose distance converts to zero steps is left out of the
                        ' command. A move whose distances all give zero steps stays in the
                        ' correction tier, sends no move, and still runs the rate and acknowledge
                        ' steps below.
                        If lX1Steps <> 0 Then
                            ' Each entry is the motor number and its signed step count, each
                            ' followed by a space, so entries can be concatenated directly after
                            ' the "Vn " prefix.
                            sMove(iMotors) = miXMotor & " " & lX1Steps & " "
                            lSteps(iMotors) = lX1Steps
                            iMotors += 1
                        End If
                        If lY1Steps <> 0 Then
                            sMove(iMotors) = miYMotor & " " & lY1Steps & " "
                            lSteps(iMotors) = lY1Steps
                            iMotors += 1
                        End If

                        If Abs(dX2Distance) > mdXYShortDistanceMicrons Then
                            tmperr = SetX2Resolution(miXYLongResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX2Steps = MicronsToSteps(dX2Distance, mdX2LongResolutionFactor)
                            bFullStep = False
                        ElseIf Abs(dX2Distance) > mdXYCorrectionDistanceMicrons Then
                            tmperr = SetX2Resolution(miXYShortResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX2Steps = MicronsToSteps(dX2Distance, mdX2ShortResolutionFactor)
                            bFullStep = False
                        Else
                            tmperr = SetX2Resolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX2Steps = MicronsToSteps(dX2Distance, mdX2CorrectionResolutionFactor)
                        End If
                        If Abs(dY2Distance) > mdXYShortDistanceMicrons Then
                            tmperr = SetY2Resolution(miXYLongResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY2Steps = MicronsToSteps(dY2Distance, mdY2LongResolutionFactor)
                            bFullStep = False
                        ElseIf Abs(dY2Distance) > mdXYCorrectionDistanceMicrons Then
                            tmperr = SetY2Resolution(miXYShortResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY2Steps = MicronsToSteps(dY2Distance, mdY2ShortResolutionFactor)
                            bFullStep = False
                        Else
                            tmperr = SetY2Resolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY2Steps = MicronsToSteps(dY2Distance, mdY2CorrectionResolutionFactor)
                        End If
                        If lX2Steps <> 0 Then
                            sMove(iMotors) = miX2Motor & " " & lX2Steps & " "
                            lSteps(iMotors) = lX2Steps
                            iMotors += 1
                        End If
                        If lY2Steps <> 0 Then
                            sMove(iMotors) = miY2Motor & " " & lY2Steps & " "
                            lSteps(iMotors) = lY2Steps
                            iMotors += 1
                        End If
                    Else
                        ' In fine mode only heads with gZ1Enabled or gZ2Enabled are set up. A
                        ' disabled head's steps stay zero, so its axes never enter the command and
                        ' its resolutions are not sent.
                        bFullStep = True
                        'fine resolution
                        If gZ1Enabled Then
                            tmperr = SetXResolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX1Steps = MicronsToSteps(dX1Distance, mdXCorrectionResolutionFactor)
                            tmperr = SetYResolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY1Steps = MicronsToSteps(dY1Distance, mdYCorrectionResolutionFactor)
                            If lX1Steps <> 0 Then
                                sMove(iMotors) = miXMotor & " " & lX1Steps & " "
                                lSteps(iMotors) = lX1Steps
                                iMotors += 1
                            End If
                            If lY1Steps <> 0 Then
                                sMove(iMotors) = miYMotor & " " & lY1Steps & " "
                                lSteps(iMotors) = lY1Steps
                                iMotors += 1
                            End If
                        End If
                        If gZ2Enabled Then
                            tmperr = SetX2Resolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lX2Steps = MicronsToSteps(dX2Distance, mdX2CorrectionResolutionFactor)
                            tmperr = SetY2Resolution(miXYCorrectionResolution)
                            If tmperr <> ProberError.None Then Return tmperr
                            lY2Steps = MicronsToSteps(dY2Distance, mdY2CorrectionResolutionFactor)
                            If lX2Steps <> 0 Then
                                sMove(iMotors) = miX2Motor & " " & lX2Steps & " "
                                lSteps(iMotors) = lX2Steps
                                iMotors += 1
                            End If
                            If lY2Steps <> 0 Then
                                sMove(iMotors) = miY2Motor & " " & lY2Steps & " "
                                lSteps(iMotors) = lY2Steps
                                iMotors += 1
                            End If
                        End If
                    End If

                    ' bFullStep stays True only when no axis took the long or short tier, and
                    ' always in fine mode. Only then is the rate switched to 20000 with "RN "
                    ' sent before the move, and mgiXYRate with "RY " restored after it.
                    If bFullStep Then
                        SetMotorRate(20000)
                        tmperr = SendSerialCommand("RN ")
                        If tmperr <> ProberError.None Then Return tmperr
                    End If

                    ' iMotors picks the prefix V1 to V4, matching the number of motor/step pairs,
                    ' and zero axes sends no move command. The branches order the entries by
                    ' signed step count, largest first, so a negative count sorts after every
                    ' positive one whatever its magnitude.
                    Select Case iMotors
                        Case 0
                        Case 1
                            sCmd = "V1 " & sMove(0) & "WC "
                            tmperr = SendSerialCommand(sCmd)
                            ' A failed move command still sends "RY " (and restores a full-step
                            ' move's normal rate) before returning the move's error.
                            If tmperr <> ProberError.None Then
                                If bFullStep Then SetMotorRate(mgiXYRate)
                                SendSerialCommand("RY ")
                                Return tmperr
                            End If
                        Case 2
                            ' For example, X1 at -200 steps and Y1 at 50 steps fail the -200 >= 50
                            ' test, so Y1's entry is sent first; equal counts keep slot 0 first.
                            If lSteps(0) >= lSteps(1) Then
                                sCmd = "V2 " & sMove(0) & sMove(1) & "WC "
                            Else
                                sCmd = "V2 " & sMove(1) & sMove(0) & "WC "
                            End If
                            tmperr = SendSerialCommand(sCmd)
                            If tmperr <> ProberError.None Then
                                If bFullStep Then SetMotorRate(mgiXYRate)
                                SendSerialCommand("RY ")
                                Return tmperr
                            End If
                        Case 3
                            ' Trace with lSteps {400, -50, 1200}: 400 >= -50 holds and 400 >= 1200
                            ' fails, so the order is slot 2, slot 0, slot 1 (1200, 400, -50).
                            If lSteps(0) >= lSteps(1) Then
                                If lSteps(0) >= lSteps(2) Then
                                    If lSteps(1) >= lSteps(2) Then
                                        sCmd = "V3 " & sMove(0) & sMove(1) & sMove(2) & "WC "
                                    Else
                                        sCmd = "V3 " & sMove(0) & sMove(2) & sMove(1) & "WC "
                                    End If
                                Else
                                    sCmd = "V3 " & sMove(2) & sMove(0) & sMove(1) & "WC "
                                End If
                            Else
                                If lSteps(1) >= lSteps(2) Then
                                    If lSteps(0) >= lSteps(2) Then
                                        sCmd = "V3 " & sMove(1) & sMove(0) & sMove(2) & "WC "
                                    Else
                                        sCmd = "V3 " & sMove(1) & sMove(2) & sMove(0) & "WC "
                                    End If
                                Else
                                    sCmd = "V3 " & sMove(2) & sMove(1) & sMove(0) & "WC "
                                End If
                            End If
                            tmperr = SendSerialCommand(sCmd)
                            If tmperr <> ProberError.None Then
                                If bFullStep Then SetMotorRate(mgiXYRate)
                                SendSerialCommand("RY ")
                                Return tmperr
                            End If
                        Case 4
                            ' Trace with lSteps {10, 30, 20, 5}: 10 >= 30 fails, 10 >= 20 fails,
                            ' 10 >= 5 holds and 30 >= 20 holds, giving slots 1, 2, 0, 3 (30, 20,
                            ' 10, 5).
                            If lSteps(0) >= lSteps(1) Then
                                If lSteps(0) >= lSteps(2) Then
                                    If lSteps(0) >= lSteps(3) Then
                                        If lSteps(1) >= lSteps(2) Then
                                            If lSteps(1) >= lSteps(3) Then
                                                If lSteps(2) >= lSteps(3) Then
                                                    sCmd = "V4 " & sMove(0) & sMove(1) & sMove(2) & sMove(3) & "WC "
                                                Else
                                                    sCmd = "V4 " & sMove(0) & sMove(1) & sMove(3) & sMove(2) & "WC "
                                                End If
                                            Else
                                                sCmd = "V4 " & sMove(0) & sMove(3) & sMove(1) & sMove(2) & "WC "
                                            End If
                                        Else
                                            If lSteps(1) >= lSteps(3) Then
                                                sCmd = "V4 " & sMove(0) & sMove(2) & sMove(1) & sMove(3) & "WC "
                                            Else
                                                If lSteps(2) >= lSteps(3) Then
                                                    sCmd = "V4 " & sMove(0) & sMove(2) & sMove(3) & sMove(1) & "WC "
                                                Else
                                                    sCmd = "V4 " & sMove(0) & sMove(3) & sMove(2) & sMove(1) & "WC "
                                                End If
                                            End If
                                        End If
                                    Else
                                        If lSteps(1) >= lSteps(2) Then
                                            sCmd = "V4 " & sMove(3) & sMove(0) & sMove(1) & sMove(2) & "WC "
                                        Else
                                            sCmd = "V4 " & sMove(3) & sMove(0) & sMove(2) & sMove(1) & "WC "
                                        End If
                                    End If
                                Else
                                    If lSteps(2) >= lSteps(3) Then
                                        If lSteps(0) >= lSteps(3) Then
                                            If lSteps(1) >= lSteps(3) Then
                                                sCmd = "V4 " & sMove(2) & sMove(0) & sMove(1) & sMove(3) & "WC "
                                            Else
                                                sCmd = "V4 " & sMove(2) & sMove(0) & sMove(3) & sMove(1) & "WC "
                                            End If
                                        Else
                                            sCmd = "V4 " & sMove(2) & sMove(3) & sMove(0) & sMove(1) & "WC "
                                        End If
                                    Else
                                        sCmd = "V4 " & sMove(3) & sMove(2) & sMove(0) & sMove(1) & "WC "
                                    End If
                                End If
                            Else
                                If lSteps(0) >= lSteps(2) Then
                                    If lSteps(0) >= lSteps(3) Then
                                        If lSteps(2) >= lSteps(3) Then
                                            sCmd = "V4 " & sMove(1) & sMove(0) & sMove(2) & sMove(3) & "WC "
                                        Else
                                            sCmd = "V4 " & sMove(1) & sMove(0) & sMove(3) & sMove(2) & "WC "
                                        End If
                                    Else
                                        If lSteps(1) >= lSteps(3) Then
                                            sCmd = "V4 " & sMove(1) & sMove(3) & sMove(0) & sMove(2) & "WC "
                                        Else
                                            sCmd = "V4 " & sMove(3) & sMove(1) & sMove(0) & sMove(2) & "WC "
                                        End If
                                    End If
                                Else
                                    If lSteps(0) >= lSteps(3) Then
                                        If lSteps(1) >= lSteps(2) Then
                                            sCmd = "V4 " & sMove(1) & sMove(2) & sMove(0) & sMove(3) & "WC "
                                        Else
                                            sCmd = "V4 " & sMove(2) & sMove(1) & sMove(0) & sMove(3) & "WC "
                                        End If
                                    Else
                                        If lSteps(1) >= lSteps(2) Then
                                            If lSteps(2) >= lSteps(3) Then
                                                sCmd = "V4 " & sMove(1) & sMove(2) & sMove(3) & sMove(0) & "WC "
                                            Else
                                                If lSteps(1) >= lSteps(3) Then
                                                    sCmd = "V4 " & sMove(1) & sMove(3) & sMove(2) & sMove(0) & "WC "
                                                Else
                                                    sCmd = "V4 " & sMove(3) & sMove(1) & sMove(2) & sMove(0) & "WC "
                                                End If
                                            End If
                                        Else
                                            If lSteps(2) >= lSteps(3) Then
                                                If lSteps(1) >= lSteps(3) Then
                                                    sCmd = "V4 " & sMove(2) & sMove(1) & sMove(3) & sMove(0) & "WC "
                                                Else
                                                    sCmd = "V4 " & sMove(2) & sMove(3) & sMove(1) & sMove(0) & "WC "
                                                End If
                                            Else
                                                sCmd = "V4 " & sMove(3) & sMove(2) & sMove(1) & sMove(0) & "WC "
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            tmperr = SendSerialCommand(sCmd)
                            If tmperr <> ProberError.None Then
                                If bFullStep Then SetMotorRate(mgiXYRate)
                                SendSerialCommand("RY ")
                                Return tmperr
                            End If
                    End Select

                    ' After a successful move, a full-step run restores mgiXYRate and sends "RY ".
                    ' That command's result stays in tmperr and is what the function returns when
                    ' bAck is False.
                    If bFullStep Then
                        SetMotorRate(mgiXYRate)
                        tmperr = SendSerialCommand("RY ")
                    End If
                    ' Acknowledge is tried a second time if the first attempt fails, and the
                    ' second attempt's result is returned.
                    If bAck Then
                        tmperr = Acknowledge()
                        If tmperr <> ProberError.None Then tmperr = Acknowledge()
                    End If
                    ' For full-step moves the normal rate is set once more after acknowledgement.
                    If bFullStep Then
                        SetMotorRate(mgiXYRate)
                    End If
                Case Else
                    ' Non-THP types ignore the X2/Y2 distances and bFineRes.
                    tmperr = MoveXYDistance(dX1Distance, dY1Distance, bAck)
            End Select
            Return tmperr
        Catch ex As Exception
            gLastErrorInfo = "Move XYXY Distance Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    ''' <summary>
    ''' Reads one motor's position as a signed count into dLocation. It clears the read buffer,
    ''' sends a query, reads six bytes with a 1000 timeout and parses the last six characters as
    ''' hexadecimal. If the first read fails, the query is sent and read once more; a second read
    ''' failure sets dLocation to zero and returns that error. bInvert negates the final value.
    ''' </summary>
    Private Function QueryMotorSteps(ByVal iMotor As Integer, ByRef dLocation As Double, ByVal bZ As Boolean, Optional ByVal bInvert As Boolean = False) As ProberError

        Dim BytesToRead As Integer, tmperr As ProberError
        Dim sTmp As String = ""

        Try
            ClearSerialReadBuffer()  'clear serial port read buffer
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' For THP with bZ, the motor controller is switched to "1" for the query and
                    ' set back to "0" on the paths that follow.
                    If bZ Then
                        tmperr = SetMotorController("1")
                        If tmperr <> ProberError.None Then Return tmperr
                    End If
                    ' THP always sends "!QE"; bZ only adds the controller switch around it. On a
                    ' send failure the controller is set back before the check below returns the
                    ' error.
                    tmperr = SendSerialCommand("!QE " & iMotor & " WC ")
                    If tmperr <> ProberError.None And bZ Then SetMotorController("0")
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    ' Access-family types send "!QL" for bZ and "!QE" otherwise, with no
                    ' controller switch.
                    If bZ Then
                        tmperr = SendSerialCommand("!QL " & iMotor & " WC ")
                    Else
                        tmperr = SendSerialCommand("!QE " & iMotor & " WC ")
                    End If
            End Select
            If tmperr <> ProberError.None Then Return tmperr
            BytesToRead = 6
            tmperr = RecieveSerialData(BytesToRead, sTmp, 1000)
            If tmperr = ProberError.None Then
                Try
                    ' The "&H" prefix makes CDbl parse the text as hex. A reply that is not valid
                    ' hex returns QueryInvalid, with the motor number, the raw reply and the
                    ' parsed part stored in gLastErrorInfo.
                    dLocation = CDbl("&H" & Strings.Right(sTmp, 6))
                Catch ex As Exception
                    gLastErrorInfo = iMotor.ToString & "[" & sTmp & "][&H" & Strings.Right(sTmp, 6) & "]"
                    Return ProberError.QueryInvalid
                End Try
                ' Six hex digits hold a 24-bit value, which is sign-extended here: anything above
                ' 8388607 is negative in two's complement. For example, "FFFFFE" (16777214)
                ' becomes -(16777215 - 16777214 + 1) = -2, while "000010" stays 16.
                If dLocation > 8388607 Then
                    dLocation = -(16777215 - dLocation + 1)
                End If
            Else
                ClearSerialReadBuffer()  'clear serial port read buffer
                Select Case ptProber
                    Case ProberType.ProberTHP
                        ' The retry for THP sends "QE" without the leading "!". The Access family
                        ' resends "!QE", even when the first attempt used "!QL" for bZ.
                        tmperr = SendSerialCommand("QE " & iMotor & " WC ")
                    Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                        tmperr = SendSerialCommand("!QE " & iMotor & " WC ")
                End Select
                If tmperr <> ProberError.None Then
                    If ptProber = ProberType.ProberTHP And bZ Then
                        SetMotorController("0")
                    End If
                    Return tmperr
                End If
                BytesToRead = 6
                tmperr = RecieveSerialData(BytesToRead, sTmp, 1000)
                If tmperr = ProberError.None Then
                    Try
                        dLocation = CDbl("&H" & Strings.Right(sTmp, 6))
                    Catch ex As Exception
                        gLastErrorInfo = iMotor.ToString & "[" & sTmp & "][&H" & Strings.Right(sTmp, 6) & "]"
                        Return ProberError.QueryInvalid
                    End Try
                    If dLocation > 8388607 Then
                        dLocation = -(16777215 - dLocation + 1)
                    End If
                Else
                    ' A second failed read leaves zero in dLocation rather than the caller's value
                    ' before the error is returned.
                    dLocation = 0
                    If ptProber = ProberType.ProberTHP And bZ Then
                        SetMotorController("0")
                    End If
                    Return tmperr
                End If
            End If
            ' The controller is set back to "0" once a THP bZ read has succeeded. If that fails,
            ' its error is returned even though dLocation already holds the value.
            If ptProber = ProberType.ProberTHP And bZ Then
                tmperr = SetMotorController("0")
                If tmperr <> ProberError.None Then Return tmperr
            End If
            ' Inversion is applied last, after sign extension, so an inverted read of "FFFFFE"
            ' gives 2.
            If bInvert Then
                dLocation = -dLocation
            End If
            Return ProberError.None
        Catch ex As Exception
            ' Exceptions outside the parse blocks become SoftwareError, and a THP bZ query still
            ' tries to set the controller back to "0".
            gLastErrorInfo = "Query Motor Microns Error: " & ex.Message
            If ptProber = ProberType.ProberTHP And bZ Then
                tmperr = SetMotorController("0")
            End If
            Return ProberError.SoftwareError
        End Try

    End Function

End Class
