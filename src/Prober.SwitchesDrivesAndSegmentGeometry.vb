Imports System.Threading
Imports DorrovelSerial
Partial Public Class Prober
    ''' <summary>
    ''' On a ProberTHP all four X/Y motors are handled in the order X, Y, X2, Y2. Each motor gets an
    ''' LE command when its flag is True and an LD command when it is False, and each command is
    ''' followed by its own Acknowledge. The first failing send or acknowledge returns at once.
    ''' Motors before it keep their new setting, and the motors after it are not sent anything.
    ''' Other prober types pass only the X1 and Y1 flags on to LimitSwitchXY and ignore the X2 and
    ''' Y2 flags.
    ''' </summary>
    Public Function LimitSwitchXYXY(bX1Switch As Boolean, bY1Switch As Boolean, bX2Switch As Boolean, bY2Switch As Boolean, Optional ByVal bSetResolution As Boolean = False) As ProberError
        Dim eStatus As ProberError
        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' The optional resolution change runs before any switch command, in the same
                    ' X, Y, X2, Y2 order, and every axis gets miXYLongResolution. A failure here
                    ' returns before any limit switch is touched.
                    If bSetResolution = True Then
                        eStatus = SetXResolution(miXYLongResolution)
                        If eStatus <> ProberError.None Then
                            Return eStatus
                        End If
                        eStatus = SetYResolution(miXYLongResolution)
                        If eStatus <> ProberError.None Then
                            Return eStatus
                        End If
                        eStatus = SetX2Resolution(miXYLongResolution)
                        If eStatus <> ProberError.None Then
                            Return eStatus
                        End If
                        eStatus = SetY2Resolution(miXYLongResolution)
                        If eStatus <> ProberError.None Then
                            Return eStatus
                        End If
                    End If
                    ' Sending and then acknowledging one motor at a time keeps the reply stream in
                    ' step with the commands. A second command is never sent while the first
                    ' motor's reply is still unread.
                    If bX1Switch = True Then
                        eStatus = SendSerialCommand("LE " & miXMotor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miXMotor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    eStatus = Acknowledge()
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    If bY1Switch = True Then
                        eStatus = SendSerialCommand("LE " & miYMotor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miYMotor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    eStatus = Acknowledge()
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    If bX2Switch = True Then
                        eStatus = SendSerialCommand("LE " & miX2Motor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miX2Motor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    eStatus = Acknowledge()
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    If bY2Switch = True Then
                        eStatus = SendSerialCommand("LE " & miY2Motor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miY2Motor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    eStatus = Acknowledge()
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    'We operate in Setup menu with just X and Y axis so we need to check X and Y only.
                Case Else
                    eStatus = LimitSwitchXY(bX1Switch, bY1Switch)
            End Select
            ' In the ProberTHP branch eStatus can only be None here, because every failure has
            ' already returned. In the Case Else branch it is whatever LimitSwitchXY reported.
            Return eStatus
        Catch ex As Exception
            gLastErrorInfo = "Limit Switch XYXY Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' On a ProberTHP this selects motor controller "1", sends the Z and Z2 switch commands (LE
    ''' when a flag is True, LD when it is False), and then selects controller "0" again. Unlike
    ''' LimitSwitchXYXY, only one Acknowledge is read, after both commands have gone out. Other
    ''' prober types pass only bZ1Switch on to LimitSwitchZ, so bZ2Switch has no effect there.
    ''' </summary>
    Public Function LimitSwitchZZ(bZ1Switch As Boolean, bZ2Switch As Boolean) As ProberError
        Dim eStatus As ProberError
        Try
            If Not gbInit Then
                Return ProberError.NotInit
            End If
            Select Case ptProber
                Case ProberType.ProberTHP
                    eStatus = SetMotorController("1")
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                    If bZ1Switch = True Then
                        eStatus = SendSerialCommand("LE " & miZMotor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miZMotor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        ' On an error the controller is switched back to "0" before returning. The
                        ' result of that call is ignored, so the caller sees the original error
                        ' rather than the cleanup's status.
                        SetMotorController("0")
                        Return eStatus
                    End If
                    If bZ2Switch = True Then
                        eStatus = SendSerialCommand("LE " & miZ2Motor & " WC ")
                    Else
                        eStatus = SendSerialCommand("LD " & miZ2Motor & " WC ")
                    End If
                    If eStatus <> ProberError.None Then
                        SetMotorController("0")
                        Return eStatus
                    End If
                    ' A single Acknowledge is read for the two commands just sent. A failure here
                    ' still restores controller "0" before the error is returned.
                    eStatus = Acknowledge()
                    If eStatus <> ProberError.None Then
                        SetMotorController("0")
                        Return eStatus
                    End If
                    ' This is the last step on the success path, so a failure to restore
                    ' controller "0" is returned even though both switch commands were already
                    ' sent and acknowledged.
                    eStatus = SetMotorController("0")
                    If eStatus <> ProberError.None Then
                        Return eStatus
                    End If
                Case Else
                    eStatus = LimitSwitchZ(bZ1Switch)
            End Select
            Return eStatus
        Catch ex As Exception
            gLastErrorInfo = "Limit Switch ZZ Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
#Region " TEST Pins over limit switch (short Test to Gnd) "
    ''' <summary>
    ''' Unlike the limit-switch methods, this does not check gbInit. On a ProberTHP it sends a fixed
    ''' series of "!OB 2 ..." writes chosen by the three flags, then pauses. Every send overwrites
    ''' eStatus, so the status returned is that of the last write only. Other prober types send
    ''' nothing and return None.
    ''' </summary>
    Public Function TrackerConnection(bInternal As Boolean, bChannelA As Boolean, bSignal As Boolean) As ProberError
        Dim eStatus As ProberError
        Try
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' These two %FF writes are always sent first, whatever the flags are. The
                    ' single-output writes below each send the value 0 to one output number.
                    eStatus = SendSerialCommand("!OB 2 1 8 %FF ")
                    eStatus = SendSerialCommand("!OB 2 11 4 %FF ")

                    ' bInternal picks one of two groups of three outputs to write 0 to: 8, 7 and 6
                    ' when it is True, or 3, 2 and 1 when it is False.
                    If bInternal Then
                        eStatus = SendSerialCommand("!OB 2 8 1 0 ")
                        eStatus = SendSerialCommand("!OB 2 7 1 0 ")
                        eStatus = SendSerialCommand("!OB 2 6 1 0 ")
                    Else
                        eStatus = SendSerialCommand("!OB 2 3 1 0 ")
                        eStatus = SendSerialCommand("!OB 2 2 1 0 ")
                        eStatus = SendSerialCommand("!OB 2 1 1 0 ")
                    End If

                    ' Four combinations are possible. Signal with channel A writes outputs 5 and
                    ' then 12. Signal with channel B writes 13 and then 12. No signal with channel
                    ' A writes 4 and then 14. No signal with channel B writes 11 and then 14.
                    If bSignal Then
                        If bChannelA Then
                            eStatus = SendSerialCommand("!OB 2 5 1 0 ")
                        Else
                            eStatus = SendSerialCommand("!OB 2 13 1 0 ")
                        End If
                        eStatus = SendSerialCommand("!OB 2 12 1 0 ")
                    Else
                        If bChannelA Then
                            eStatus = SendSerialCommand("!OB 2 4 1 0 ")
                        Else
                            eStatus = SendSerialCommand("!OB 2 11 1 0 ")
                        End If
                        eStatus = SendSerialCommand("!OB 2 14 1 0 ")
                    End If

                    ' This fixed 100 ms pause follows the last write, and nothing is read back
                    ' from the controller before the method returns.
                    System.Threading.Thread.Sleep(100)
                Case Else
                    eStatus = ProberError.None
            End Select
            Return eStatus
        Catch ex As Exception
            gLastErrorInfo = "Tracker Connection Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
#End Region
#Region " Drive Enable 5V "
    ''' <summary>
    ''' The 4-bit value starts at &amp;HF, and each True flag subtracts its own bit (1, 2, 4 or 8),
    ''' so a driven output ends up as a cleared bit. For example, bDrive1 and bDrive3 True give 15 -
    ''' 1 - 4 = 10, and with iZHead 1 the command is "!OB 4 2 4 %A ". Any iZHead other than 1
    ''' selects "6". Other prober types send nothing and return None, and gbInit is not checked.
    ''' </summary>
    Public Function DriveEnable5V(iZHead As Integer, bDrive1 As Boolean, bDrive2 As Boolean, bDrive3 As Boolean, bDrive4 As Boolean) As ProberError
        Dim eStatus As ProberError = ProberError.None
        Dim pCMD As String
        Dim iDriveBit As Integer
        ' The value always stays between 0 and 15, so Hex gives exactly one digit: all flags False
        ' gives "%F" and all flags True gives "%0".
        iDriveBit = &HF
        Try
            Select Case ptProber
                Case ProberType.ProberTHP
                    If bDrive1 Then
                        iDriveBit = iDriveBit - 1
                    End If
                    If bDrive2 Then
                        iDriveBit = iDriveBit - 2
                    End If
                    If bDrive3 Then
                        iDriveBit = iDriveBit - 4
                    End If
                    If bDrive4 Then
                        iDriveBit = iDriveBit - 8
                    End If
                    If iZHead = 1 Then
                        pCMD = "2"
                    Else
                        pCMD = "6"
                    End If
                    eStatus = SendSerialCommand("!OB 4 " & pCMD & " 4 %" & Hex(iDriveBit) & " ")
            End Select
            Return eStatus
        Catch ex As Exception
            gLastErrorInfo = "Drive Enable 5V Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
#End Region
#Region " Drive Enable 24V "
    Public Function DriveEnable24V(iZHead As Integer, bDrive1 As Boolean, bDrive2 As Boolean, bDrive3 As Boolean, bAir As Boolean) As ProberError
        Dim eStatus As ProberError = ProberError.None
        Dim pCMD As String
        Dim iDriveBit As Integer
        iDriveBit = &HF
        Try
            Select Case ptProber
                Case ProberType.ProberTHP
                    If bDrive1 Then
                        iDriveBit = iDriveBit - 1
                    End If
                    If bDrive2 Then
                        iDriveBit = iDriveBit - 2
                    End If
                    If bDrive3 Then
                        iDriveBit = iDriveBit - 4
                    End If
                    If bAir Then
                        iDriveBit = iDriveBit - 8
                    End If
                    If iZHead = 1 Then
                        pCMD = "2"
                    Else
                        pCMD = "6"
                    End If

                    ' "@0" is still sent even when "@1" itself failed. Its result is ignored so
                    ' that the "@1" error is what gets returned.
                    eStatus = SendSerialCommand("@1")
                    If eStatus <> ProberError.None Then
                        SendSerialCommand("@0")
                        Return eStatus
                    End If

                    eStatus = SendSerialCommand("!OB 4 " & pCMD & " 4 %" & Hex(iDriveBit) & " ")
                    If eStatus <> ProberError.None Then
                        SendSerialCommand("@0")
                        Return eStatus
                    End If

                    ' The status returned on the success path comes from "@0", so the method
                    ' reports success only if that final command also succeeds.
                    eStatus = SendSerialCommand("@0")
            End Select
            Return eStatus
        Catch ex As Exception
            gLastErrorInfo = "Driver Enable 24V Error: " & ex.Message
            ' The exception path also sends "@0" and discards its status, always returning
            ' SoftwareError.
            SendSerialCommand("@0")
            Return ProberError.SoftwareError
        End Try
    End Function
#End Region
#Region " Find Point to Segment Distance "
    ''' <summary>
    ''' The nearest point comes from projecting (px, py) onto the line through the two end points,
    ''' then clamping to the segment. For example, the point (1, 1) against the segment (0, 0)-(2,
    ''' 0) gives dx = 2, dy = 0 and t = (1*2 + 1*0) / 4 = 0.5. The nearest point is then (1, 0), at
    ''' a distance of 1. DistBetweenSegments uses this for its endpoint tests.
    ''' </summary>
    Private Function DistToSegment(px As Double, py As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, ByRef near_x As Double, ByRef near_y As Double) As Double
        ' This function computes the distance from point px,py to the
        ' segment joining points x1,y1 and x2,y2. It also sets
        ' near_x and near_y to the point on the segment that is
        ' nearest to this one.
        Dim dx As Double
        Dim dy As Double
        Dim t As Double
        Try

            ' Compute dx and dy.

            dx = X2 - X1
            dy = Y2 - Y1
            ' The degenerate test uses exact equality. Without it, the t calculation would divide
            ' by zero when the two end points coincide.
            If (dx = 0 And dy = 0) Then
                ' This point is a special case.
                ' The segment is just point X1, Y1.
                dx = px - X1
                dy = py - Y1
                near_x = X1
                near_y = Y1
                Return Math.Sqrt(dx * dx + dy * dy)
            End If

            ' Find the t that minimizes
            ' the distance to the point.
            t = ((px - X1) * dx + (py - Y1) * dy) / (dx * dx + dy * dy)
            ' t is the fraction of the way from (X1, Y1) to (X2, Y2). Values outside 0 to 1 fall
            ' beyond an end, so that end point is the nearest one. For the point (3, 1) against
            ' the segment (0, 0)-(2, 0), t = 6 / 4 = 1.5, so near is (2, 0) and the distance is
            ' sqrt(2).
            If (t < 0) Then
                ' Point (X1, Y1) is closest
                dx = px - X1
                dy = py - Y1
                near_x = X1
                near_y = Y1
            ElseIf (t > 1) Then
                ' Point (X2, Y2) is closest.
                dx = px - X2
                dy = py - Y2
                near_x = X2
                near_y = Y2
            Else
                ' Point (near_x, near_y) on the
                ' segment is closest.
                near_x = X1 + t * dx
                near_y = Y1 + t * dy
                dx = px - near_x
                dy = py - near_y
            End If

            ' Every branch above leaves dx and dy holding the offset from the nearest point to
            ' (px, py), so this one expression gives the distance for all three cases.
            Return Math.Sqrt(dx * dx + dy * dy)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' This solves both segments' line equations at once. e1 is the fraction along the A/B segment
    ''' and e2 the fraction along the X/Y segment, and both must lie between 0 and 1 inclusive, so
    ''' touching at an end point counts. A zero denominator (parallel lines, collinear or
    ''' overlapping segments, or a segment of zero length) returns False. For example, (0, 0)-(2, 0)
    ''' against (1, -1)-(1, 1) gives denominator -4 and e1 = e2 = 0.5, so the segments cross at (1,
    ''' 0).
    ''' </summary>
    Private Function SegmentsIntersect(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, A1 As Double, B1 As Double, A2 As Double, B2 As Double) As Boolean
        Try
            ' Find the denominator.
            Dim denominator As Double
            Dim dx As Double = X2 - X1
            Dim dy As Double = Y2 - Y1
            Dim da As Double = A2 - A1
            Dim db As Double = B2 - B1

            ' If denominator = 0, the lines are parallel.
            denominator = (da * dy - db * dx)
            If (denominator = 0) Then Return False

            ' Find e1 and e2.
            Dim e1 As Double
            e1 = (dx * (B1 - Y1) + dy * (X1 - A1)) / denominator
            Dim e2 As Double
            e2 = (da * (Y1 - B1) + db * (A1 - X1)) / -denominator

            ' Check e1 and e2.
            Return e1 >= 0 And e1 <= 1 And e2 >= 0 And e2 <= 1
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Crossing segments give a distance of 0, with both near points set to the crossing point.
    ''' Otherwise the result is the smallest of the end-point-to-segment distances, and the near
    ''' points are filled in from whichever pair wins. The ByRef near points are only written on a
    ''' path that finds a result.
    ''' </summary>
    Private Function DistBetweenSegments( _
        X11 As Double, Y11 As Double, X12 As Double, Y12 As Double, X21 As Double, Y21 As Double, X22 As Double, Y22 As Double, ByRef near_x1 As Double, ByRef near_y1 As Double, ByRef near_x2 As Double, ByRef near_y2 As Double) As Double
        Try
            ' dist starts at Double.MaxValue so that the first finite test distance always
            ' replaces it.
            Dim dist As Double = Double.MaxValue
            Dim test_dist As Double
            Dim test_near_x As Double
            Dim test_near_y As Double

            ' See if the line segments intersect.
            If SegmentsIntersect(X11, Y11, X12, Y12, X21, Y21, X22, Y22) Then
                ' The segments cross at the share t of segment one.
                Dim t As Double = ((X21 - X11) * (Y22 - Y21) - (Y21 - Y11) * (X22 - X21)) / ((X12 - X11) * (Y22 - Y21) - (Y12 - Y11) * (X22 - X21))
                ' t is the fraction along segment one at the crossing. Its denominator cannot be
                ' zero here, because SegmentsIntersect already returned False for that case. For
                ' (0, 0)-(2, 0) against (1, -1)-(1, 1), t = 2 / 4 = 0.5, giving (1, 0).
                near_x1 = X11 + t * (X12 - X11)
                near_y1 = Y11 + t * (Y12 - Y11)
                near_x2 = near_x1
                near_y2 = near_y1
                Return 0
            End If
            ' See if the lines intersect at one of the
            ' end points. They wouldn't have to be the
            ' same end points but let us try them anyway
            ' since we must make this computation
            ' anyway to make sure there's no intersection.

            ' See how far the end points are from
            ' the other segments.

            If ((X11 - X12 = 0 And Y11 - Y12 = 0)) Then
                ' X1, Y1 to segment two
                If ((X21 - X22 = 0 And Y21 - Y22 = 0)) Then
                    'Points match no distance
                Else
                    ' Segment one is a single point here, so its one end point measured against
                    ' segment two is the whole answer. When both segments are single points, the
                    ' empty branch above instead falls through to the four tests below, which then
                    ' yield the distance between the two points.
                    test_dist = DistToSegment(X11, Y11, X21, Y21, X22, Y22, test_near_x, test_near_y)
                    If test_dist < dist Then
                        dist = test_dist
                        near_x1 = X11
                        near_y1 = Y11
                        near_x2 = test_near_x
                        near_y2 = test_near_y
                    End If
                    Return dist
                End If
            ElseIf (X21 - X22 = 0 And Y21 - Y22 = 0) Then
                ' X21, Y21 to segment one
                test_dist = DistToSegment(X21, Y21, _
                    X11, Y11, X12, Y12, test_near_x, test_near_y)
                If (test_dist < dist) Then
                    dist = test_dist
                    near_x1 = test_near_x
                    near_y1 = test_near_y
                    near_x2 = X21
                    near_y2 = Y21
                End If
                Return dist
            End If

            ' See how far the other segments are from the
            ' end points.

            ' X11, Y11 to segment 2.
            test_dist = DistToSegment(X11, Y11, _
                X21, Y21, X22, Y22, test_near_x, test_near_y)
            ' Each of the four end points is measured against the other segment. The comparison is
            ' a strict <, so on a tie the earlier test's near points are kept.
            If test_dist < dist Then
                dist = test_dist
                near_x1 = X11
                near_y1 = Y11
                near_x2 = test_near_x
                near_y2 = test_near_y
            End If

            ' X12, Y12 to segment 2.
            test_dist = DistToSegment(X12, Y12, _
                X21, Y21, X22, Y22, test_near_x, test_near_y)
            If test_dist < dist Then
                dist = test_dist
                near_x1 = X12
                near_y1 = Y12
                near_x2 = test_near_x
                near_y2 = test_near_y
            End If

            ' X21, Y21 to segment 1.
            test_dist = DistToSegment(X21, Y21, _
                X11, Y11, X12, Y12, test_near_x, test_near_y)
            If test_dist < dist Then
                dist = test_dist
                near_x1 = test_near_x
                near_y1 = test_near_y
                near_x2 = X21
                near_y2 = Y21
            End If

            ' X22, Y22 to segment 1.
            test_dist = DistToSegment(X22, Y22, _
                X11, Y11, X12, Y12, test_near_x, test_near_y)
            If test_dist < dist Then
                dist = test_dist
                near_x1 = test_near_x
                near_y1 = test_near_y
                near_x2 = X22
                near_y2 = Y22
            End If

            Return dist
        Catch ex As Exception
            ' Any exception ends with a distance of 0, the same value returned for crossing
            ' segments.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' This finds where a move from the current point to the new one switches from equal X and Y
    ''' steps to a straight run along the longer axis. The shorter axis's change is applied to both
    ''' axes first. For example, going from (0, 0) to (10, 4), the change point is (0 + 4, 4) = (4,
    ''' 4), and the remaining move to (10, 4) is along X only. Equal changes make the target itself
    ''' the change point. The method returns True unless an exception occurs.
    ''' </summary>
    Private Function FindDirectionChange(dXCurrent As Double, dYCurrent As Double, dXNew As Double, dYNew As Double, ByRef dXChange As Double, ByRef dYChange As Double) As Boolean
        Dim dXCHg As Double
        Dim dYCHg As Double
        Try
            dXCHg = Math.Abs(dXCurrent - dXNew)
            dYCHg = Math.Abs(dYCurrent - dYNew)
            If (dXCHg = dYCHg) Then
                dXChange = dXNew
                dYChange = dYNew
            ElseIf (dXCHg > dYCHg) Then
                dYChange = dYNew
                If dXCurrent > dXNew Then
                    dXChange = dXCurrent - dYCHg
                Else
                    dXChange = dXCurrent + dYCHg
                End If
            Else
                dXChange = dXNew
                If (dYCurrent > dYNew) Then
                    dYChange = dYCurrent - dXCHg
                Else
                    dYChange = dYCurrent + dXCHg
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
End Class
