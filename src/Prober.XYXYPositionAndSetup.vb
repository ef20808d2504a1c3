Imports System.Windows.Forms

Partial Public Class Prober

#Region "THP Specific Functions"

#Region "THP - Getting Information from the Photon Center"

    'Moves to the X and Y position specified on both umbilicals. 
    'Sets flag moment complete when reached.
    Public Function MoveXYXYPosition(ByRef dX1Microns As Double, ByRef dY1Microns As Double, _
     ByRef dX2Microns As Double, ByRef dY2Microns As Double, Optional ByVal bValidate As Boolean = True, _
     Optional ByRef spMessage As StatusBarPanel = Nothing, Optional ByVal bOverrideZ1 As Boolean = False, _
     Optional ByVal bOverrideZ2 As Boolean = False, Optional ByVal bMoveZ1 As Boolean = True, _
     Optional ByVal bMoveZ2 As Boolean = True) As ProberError
        ' Targets are ByRef. On success they hold the clamped values actually commanded. When a
        ' move or correction fails they are zeroed, so the caller never reads back a position that
        ' was not reached.
        Dim lError As ProberError
        Dim dX1Last, dY1Last, dX2Last, dY2Last As Double
        Dim dX1Delta, dY1Delta, dX2Delta, dY2Delta As Double
        Try
            ' Every public entry point returns NotInit before touching the port until gbInit is
            ' set.
            If Not gbInit Then Return ProberError.NotInit
            Select Case ptProber
                Case ProberType.ProberTHP
                    'Read the last position for both umbilicals
                    'Reads the xy position of the photon center.
                    lError = QueryXYXY(dX1Last, dY1Last, dX2Last, dY2Last, False, -1, False)
                    ' If the current position cannot be read, nothing moves. The last positions
                    ' are zeroed and the query error is returned unchanged.
                    If lError = ProberError.None Then
                    Else
                        dX1Last = 0.0
                        dY1Last = 0.0
                        dX2Last = 0.0
                        dY2Last = 0.0
                        Return lError
                    End If

                    'Dont Move Z1
                    If bOverrideZ1 Then
                    Else
                        ' A disabled umbilical gets a target of 0,0 unless bOverrideZ1 forces the
                        ' requested target through.
                        If gZ1Enabled Then
                        Else
                            dX1Microns = 0.0
                            dY1Microns = 0.0
                        End If
                    End If


                    'Dont Move Z2 or reverse conversion factors if disabled
                    If bOverrideZ2 Then
                    Else
                        ' Same rule for the second umbilical. The zeroed target also goes through
                        ' ConvertXY2ToXY1 before clamping.
                        If gZ2Enabled Then
                        Else
                            dX2Microns = 0.0
                            dY2Microns = 0.0
                            ConvertXY2ToXY1(dX2Microns, dY2Microns, False)
                        End If
                    End If

                    'Get the delta of the two positions for both umbilicals
                    If dX1Microns > mdMaxXTravelMicrons Then
                        ' X1 is clamped to 0..mdMaxXTravelMicrons, and the delta is taken against
                        ' the clamped value. For example, with a maximum of 200000, a last X1 of
                        ' 150000 and a request of 250000, the delta is 50000 and the target
                        ' becomes 200000.
                        dX1Delta = mdMaxXTravelMicrons - dX1Last
                        dX1Microns = mdMaxXTravelMicrons
                    ElseIf dX1Microns < 0.0 Then
                        dX1Delta = -dX1Last
                        dX1Microns = 0.0
                    Else
                        dX1Delta = dX1Microns - dX1Last
                    End If
                    ' Y1 is clamped to 0..mdMaxYTravelMicrons the same way. A request of -500 with
                    ' a last Y1 of 3000 gives a delta of -3000 and a target of 0.
                    If dY1Microns > mdMaxYTravelMicrons Then
                        dY1Delta = mdMaxYTravelMicrons - dY1Last
                        dY1Microns = mdMaxYTravelMicrons
                    ElseIf dY1Microns < 0.0 Then
                        dY1Delta = -dY1Last
                        dY1Microns = 0.0
                    Else
                        dY1Delta = dY1Microns - dY1Last
                    End If
                    ' The X2 target is kept between 38000 and mdOffsetDeltaX microns.
                    If dX2Microns > mdOffsetDeltaX Then
                        dX2Delta = dX2Last - mdOffsetDeltaX
                        dX2Microns = mdOffsetDeltaX
                    ElseIf dX2Microns < 38000.0 Then
                        dX2Delta = dX2Last - 38000.0
                        dX2Microns = 38000.0
                    Else
                        dX2Delta = dX2Last - dX2Microns
                    End If

                    ' The Y2 target has mdMaxY2TravelMicrons as its upper limit.
                    If dY2Microns > mdMaxY2TravelMicrons Then
                        dY2Delta = mdMaxY2TravelMicrons - dY2Last
                        dY2Microns = mdMaxY2TravelMicrons
                    ElseIf dY2Microns < mdOffsetDeltaY Then
                        dY2Delta = mdOffsetDeltaY - dY2Last
                        dY2Microns = mdOffsetDeltaY
                    Else
                        dY2Delta = dY2Microns - dY2Last
                    End If
                    'Move umbilicals
                    If Not bMoveZ1 Then
                        ' bMoveZ1 = False overrides all clamping above. The delta becomes zero and
                        ' the target becomes the position just read, so the correction step later
                        ' holds this head where it is.
                        dX1Delta = 0.0
                        dY1Delta = 0.0
                        dX1Microns = dX1Last
                        dY1Microns = dY1Last
                    End If
                    ' Same for the second umbilical when bMoveZ2 = False.
                    If Not bMoveZ2 Then
                        dX2Delta = 0.0
                        dY2Delta = 0.0
                        dX2Microns = dX2Last
                        dY2Microns = dY2Last
                    End If


                    If dX1Delta + dX1Last = 0.0 And dY1Delta + dY1Last = 0.0 And dX2Last + dX2Delta = 0.0 And dY2Last + dY2Delta = 0.0 Then

                        'Move XYXY Distance Without Validation

                        lError = MoveXYXYDistance(dX1Delta, dY1Delta, dX2Delta, dY2Delta, True, False)
                        ' The distance move has failed, so the targets are zeroed before
                        ' returning.
                        If lError <> ProberError.None Then
                            'if there was an invalid postion then return it and reset those positions
                            dX1Microns = 0.0
                            dY1Microns = 0.0
                            dX2Microns = 0.0
                            dY2Microns = 0.0
                            Return lError
                        End If

                        lError = CorrectXYXY(dX1Microns, dY1Microns, dX2Microns, dY2Microns, Nothing, False, True, True)
                        ' PositionAccuracy counts as success here. Only other correction errors
                        ' zero the targets and return.
                        If lError = ProberError.None Or lError = ProberError.PositionAccuracy Then

                        Else
                            'if there was an invalid postion then return it and reset those positions
                            dX1Microns = 0.0
                            dY1Microns = 0.0
                            dX2Microns = 0.0
                            dY2Microns = 0.0
                            Return lError
                        End If
                    Else
                        ' With validation, the move goes through MoveXYXYSegments using absolute
                        ' last and target positions, not the deltas computed above.
                        If bValidate = True Then

                            ' A rejected pair returns InvalidPositions before any motion. In this
                            ' case the targets keep their clamped values and are not zeroed.
                            If ValidatePositions(dX1Microns, dY1Microns, dX2Microns, dY2Microns) Then
                                'Move XYZ Segments With Validation 
                                lError = MoveXYXYSegments(dX1Last, dY1Last, dX1Microns, dY1Microns, dX2Last, dY2Last, dX2Microns, dY2Microns)
                                If lError <> ProberError.None Then
                                    'if there was an invalid postion then return it and reset those positions
                                    dX1Microns = 0.0
                                    dY1Microns = 0.0
                                    dX2Microns = 0.0
                                    dY2Microns = 0.0
                                    Return lError
                                Else
                                    'Do Nothing but continue to check the correction
                                End If
                            Else
                                'the requested positions are not allowed
                                Return ProberError.InvalidPositions
                            End If

                        ElseIf bValidate = False Then
                            'Move XYZ Distance without Validation
                            lError = MoveXYXYDistance(dX1Delta, dY1Delta, dX2Delta, dY2Delta, True, False)
                            ' The unvalidated path sends the clamped deltas directly.
                            If lError <> ProberError.None Then
                                'if there was an invalid postion then return it and reset those positions
                                dX1Microns = 0.0
                                dY1Microns = 0.0
                                dX2Microns = 0.0
                                dY2Microns = 0.0
                                Return lError
                            End If

                        End If

                        'Do correction
                        lError = CorrectXYXY(dX1Microns, dY1Microns, dX2Microns, dY2Microns, Nothing, False, True, True)
                        If lError = ProberError.None Or lError = ProberError.PositionAccuracy Then
                        Else
                            dX1Microns = 0.0
                            dY1Microns = 0.0
                            dX2Microns = 0.0
                            dY2Microns = 0.0
                            Return lError
                        End If
                    End If
                ' Other station models have one head. Only X1/Y1 are used here, and X2/Y2 are
                ' neither clamped nor changed.
                Case Else
                    lError = MoveXYPosition(dX1Microns, dY1Microns)
            End Select
            ' For the THP path this is the correction result. Callers can therefore receive
            ' PositionAccuracy even though the move was completed.
            Return lError
        Catch ex As Exception
            ' Exceptions never escape. The message is kept in gLastErrorInfo and SoftwareError is
            ' returned.
            gLastErrorInfo = "Move XYXY Position Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    ''' <summary>
    ''' Only THP stations are checked; every other model gets True. For THP the pair is rejected
    ''' outright when X2 is below X1 minus mdXYMaximumCrossover, whatever the Y values are.
    ''' </summary>
    Public Function ValidatePositions(ByVal dX1 As Double, ByVal dY1 As Double, _
     ByVal dX2 As Double, ByVal dY2 As Double) As Boolean
        'o	Make sure the crossover separation is not greater than 0.
        'o	Make sure the x-coordinate of the 2nd umbilicial is not much smaller thanthe 1st, if pads  
        'are too close and ends up in the position zero, than light would go through the other box
        'in the desktop. 
        'o	Make sure the spacing between the two umbilicals is not getting too small
        'or violating the cage.
        Dim bValid As Boolean = False
        Dim dSpacing As Double
        Select Case ptProber
            Case ProberType.ProberTHP

                'Lets check for voids first
                'x2 cannot be less than the x1 minus the crossover value
                If dX2 >= dX1 - mdXYMaximumCrossover Then
                    ' Heads separated in Y by more than mdXYMinimumSpacing, on either side, are
                    ' accepted.
                    If dY2 < dY1 - mdXYMinimumSpacing Then
                        bValid = True
                    End If

                    If dY2 > dY1 + mdXYMinimumSpacing Then
                        bValid = True
                    End If
                    ' Straight-line spacing between the heads. For example, heads at 0,0 and
                    ' 3000,4000 are 5000 apart, which is accepted when mdXYMinimumSpacing is 5000
                    ' or less.
                    dSpacing = CalculateDistance(dX1, dY1, dX2, dY2)
                    If dSpacing >= mdXYMinimumSpacing Then
                        bValid = True
                    End If
                End If

            Case Else
                bValid = True
        End Select
        Return bValid
    End Function

    ''' <summary>
    ''' Euclidean distance between two points. For example, 1000,1000 to 4000,5000 gives Sqrt(3000²
    ''' + 4000²) = 5000.
    ''' </summary>
    Private Function CalculateDistance(ByVal dX1 As Double, ByVal dY1 As Double, _
     ByVal dX2 As Double, ByVal dY2 As Double) As Double
        'Returns the Square Root of x squared + y squared
        Return Math.Sqrt(Math.Pow(Math.Abs(dX2 - dX1), 2) + Math.Pow(Math.Abs(dY2 - dY1), 2))
    End Function

    'Sets the power status of the axes on the prober.
    Public Function MotorPowerXYXY(ByVal bX1Motor As Boolean, ByVal bY1Motor As Boolean, _
     ByVal bX2Motor As Boolean, ByVal bY2Motor As Boolean) As ProberError
        'This Method Turns the Motor Power Mode On or Off.  If turned on, then the servo will
        'resist movement. If turned off, the platen can be moved by force by hand.

        Dim lError As ProberError
        Try
            If Not gbInit Then Return ProberError.NotInit
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' Power commands are sent in the order X1, X2, Y1, Y2. The first failure
                    ' returns at once, so the remaining axes keep whatever power state they had.
                    If bX1Motor Then
                        lError = SendSerialCommand("MPY " & miXMotor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miXMotor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError
                    If bX2Motor Then
                        lError = SendSerialCommand("MPY " & miX2Motor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miX2Motor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError
                    If bY1Motor Then
                        lError = SendSerialCommand("MPY " & miYMotor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miYMotor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError
                    If bY2Motor Then
                        lError = SendSerialCommand("MPY " & miY2Motor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miY2Motor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError

                    'Check for Ack
                    lError = Acknowledge()
                    If lError <> ProberError.None Then Return lError
                    Return ProberError.None
                ' Other station models have one head, so bX2Motor and bY2Motor are ignored.
                Case Else
                    lError = MotorPowerXY(bX1Motor, bY1Motor)
            End Select
            Return lError
        Catch ex As Exception
            gLastErrorInfo = "Motor Power XYXY Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    'Sets the power status of the axes on the prober.
    Public Function MotorPowerZZ(ByVal bZ1Motor As Boolean, _
     ByVal bZ2Motor As Boolean) As ProberError
        'This Method Turns the Motor Power Mode On or Off.  If turned on, then the servo will
        'resist movement. If turned off, the platen can be moved by force by hand.

        Dim lError As ProberError
        Try
            If Not gbInit Then Return ProberError.NotInit
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' The Z commands are wrapped between SetMotorController("1") and
                    ' SetMotorController("0"). Any failure before the final call returns with the
                    ' selection still at "1".
                    lError = SetMotorController("1")
                    If lError <> ProberError.None Then Return lError
                    If bZ1Motor Then
                        lError = SendSerialCommand("MPY " & miZMotor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miZMotor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError
                    If bZ2Motor Then
                        lError = SendSerialCommand("MPY " & miZ2Motor & " ")
                    Else
                        lError = SendSerialCommand("MPN " & miZ2Motor & " ")
                    End If
                    If lError <> ProberError.None Then Return lError

                    'Check for Ack
                    lError = Acknowledge()
                    If lError <> ProberError.None Then Return lError
                    lError = SetMotorController("0")
                    If lError <> ProberError.None Then Return lError
                    Return ProberError.None
                ' Other station models only use the Z1 flag.
                Case Else
                    lError = MotorPowerZ(bZ1Motor)
            End Select
            Return lError
        Catch ex As Exception
            gLastErrorInfo = "Motor Power ZZ Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    Private Function THPSetup(ByVal bGetCal As Boolean) As ProberError
        Dim dPTop, dPBottom, dPLeft, dPRight As Double
        Dim lError As ProberError


        'Set Reset Commands for THP Box 1
        'Set the AK to Ascii
        lError = SendSerialCommand("@0 ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("FL ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Set the password to empty
        lError = SendSerialCommand("AB ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Enable Error Reporting
        lError = SendSerialCommand("EN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Write To Flash
        lError = SendSerialCommand("WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Set Reset Commands for THP Box 2
        'Set the AK to Ascii
        lError = SendSerialCommand("@1 ")
        ' Once box 2 is addressed, failure paths send @0 first so box 1 is addressed again before
        ' the port closes.
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If
        lError = SendSerialCommand("FL ")
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If

        'Set the password to empty
        lError = SendSerialCommand("AB ")
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If

        'Enable Error Reporting
        lError = SendSerialCommand("EN ")
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If
        'Write To Flash
        lError = SendSerialCommand("WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Change back to Box 1 Address
        lError = SendSerialCommand("@0 ") 'Box address
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'THP Box 1
        lError = SendSerialCommand("MPY " & miXMotor & " ") 'THP Box 1
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miYMotor & " ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miX2Motor & " ") 'THP Box 2
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miY2Motor & " ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Read in the top, bottom,left and right limits
        lError = QueryXYXY(dPTop, dPLeft, dPBottom, dPRight, False, -1, False)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'set the motor rate
        lError = SendSerialCommand("RY ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SetMotorRate(mgiXYRate)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Turn on Calibration
        lError = SendSerialCommand("RCN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Read in and store calibration.
        'Turn off the Calibration.
        lError = SendSerialCommand("WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        ' When bGetCal is False, a Calibration error is tolerated and setup continues. Any other
        ' error, or a Calibration error when bGetCal is True, closes the port.
        lError = GetCalibrationSettings()
        If lError <> ProberError.None Then
            If bGetCal = False And lError = ProberError.Calibration Then
            Else
                Close()
                Return lError

            End If
        End If

        'Turn off the Cal mode's go to maximum
        lError = SendSerialCommand("LD " & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD " & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD " & miX2Motor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD " & miY2Motor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Read the Z positions
        lError = QueryZZ(dPTop, dPLeft, -1)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Next Setup THP Box 2
        lError = SendSerialCommand("@1 ") 'Box address
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If


        'set the z motor rate
        lError = SendSerialCommand("RY ") 'THP Box 2
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If
        ' Box 2 gets mgiZRate, while box 1 above got mgiXYRate.
        lError = SetMotorRate(mgiZRate)
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If

        'Turn on Calibration
        lError = SendSerialCommand("RCN ")
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If
        'Read in and store calibration.
        'Turn off the Calibration.
        lError = SendSerialCommand("WC ")
        If lError <> ProberError.None Then
            SendSerialCommand("@0 ")
            Close()
            Return lError
        End If

        ' Box 1 is left addressed. The movement and power routines in this class send no box
        ' address of their own.
        lError = SendSerialCommand("@0 ") 'Box address
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
    End Function

    ''' <summary>
    ''' Returns BeenReset when the controller answers the probe with "A" instead of the "~" echo.
    ''' Any other reply, or two failed reads, gives Timeout.
    ''' </summary>
    Private Function IsReset() As ProberError
        Dim lError As ProberError
        Dim sData As String = ""
        Try
            ' FL, AB and WC are sent first so that the reply to the AK~ probe below can tell a
            ' reset controller apart from one waiting for a command.
            lError = SendSerialCommand("FL ") 'sets the accepting a command value to A
            If lError <> ProberError.None Then Return lError

            'Set the password to empty
            lError = SendSerialCommand("AB ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("WC ") ' Last Write to Flash will reset the Name to All
            If lError <> ProberError.None Then Return lError
            ' Both buffers are cleared before every probe, so stray bytes left from the flash
            ' write are not read as the one-character reply.
            lError = ClearSerialReadBuffer() 'Clear Buffer
            If lError <> ProberError.None Then Return lError
            lError = ClearSerialWriteBuffer() 'Clear Buffer
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("AK~ ") 'Send AK to the Com port
            If lError <> ProberError.None Then Return lError

            'The First return value should be the confirmation that the last write to flash
            'worked and what the address name is now set to.
            lError = RecieveSerialData(1, sData, 10000)
            If lError = ProberError.None Then
                If sData = "~" Then
                Else
                    ' A first reply other than "~" earns one more probe. Only the second reply
                    ' decides between BeenReset and Timeout.
                    lError = ClearSerialReadBuffer() 'Clear Buffer
                    If lError <> ProberError.None Then Return lError
                    lError = ClearSerialWriteBuffer() 'Clear Buffer
                    If lError <> ProberError.None Then Return lError
                    lError = SendSerialCommand("AK~ ") 'send AK out to the com port
                    If lError <> ProberError.None Then Return lError
                    lError = RecieveSerialData(1, sData, 10000)
                    If lError = ProberError.None Then
                        If sData = "~" Then
                        Else
                            If sData = "A" Then
                                gLastErrorInfo = "Prober Reset Data = 10000 Command [AK~ ] Data = [" & sData & "]"
                                Return ProberError.BeenReset
                            Else
                                gLastErrorInfo = "Timeout After Wrong Data = 10000 Command [AK~ ] Data = [" & sData & "]"
                                Return ProberError.Timeout
                            End If
                        End If
                    Else
                        gLastErrorInfo &= " AK~" 'Add the Command to the Error Reply
                        Return ProberError.Timeout
                    End If 'End of Second Read Call 
                End If
            Else
                'if there was a data read failure then continue one and not return a
                'failure.
                'THE RETURN CODE SHOULD BE TIMEOUT AND INTERROGATE
                gLastErrorInfo &= " AK~" 'Add the Command to the Error Reply
                ' A failed first read is not an error by itself. The command name is appended to
                ' gLastErrorInfo and the probe is sent once more.
                lError = ClearSerialReadBuffer() 'Clear Buffer
                If lError <> ProberError.None Then Return lError
                lError = ClearSerialWriteBuffer() 'Clear Buffer
                If lError <> ProberError.None Then Return lError
                lError = SendSerialCommand("AK~ ")
                If lError <> ProberError.None Then Return lError
                lError = RecieveSerialData(1, sData, 10000)
                If lError = ProberError.None Then
                    If sData = "~" Then
                    Else
                        If sData = "A" Then
                            gLastErrorInfo = "Prober Reset Data = 10000 Command [AK~ ] Data = [" & sData & "]"
                            Return ProberError.BeenReset
                        Else
                            gLastErrorInfo = "Timeout = 10000 Command [AK~ ] Data = [" & sData & "]"
                            Return ProberError.Timeout
                        End If
                    End If
                Else
                    ' A second failed read is reported as Timeout, with the command name appended
                    ' to gLastErrorInfo.
                    gLastErrorInfo &= " AK~" 'Add the Command to the Error Reply
                    Return ProberError.Timeout
                End If
                ' A "~" on the retry means the controller was not reset.
                Return ProberError.None
            End If
        Catch ex As Exception
            gLastErrorInfo = "Acknowledge Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    ''' <summary>
    ''' Setup for the Access model. Unlike the other setups it does not close the port on failure,
    ''' and it returns NotInit when the port is not open.
    ''' </summary>
    Private Function AccessSetup(ByVal bGetCal As Boolean) As ProberError

        Dim dPosX As Double
        Dim dPosY As Double
        Dim lError As ProberError
        Dim sVersion As String = ""

        If gSPort.SerialIsOpen = True Then
            'Set up the Reset command so that the STRK can tell the difference between 
            'A Reset and A looking for Command
            lError = SendSerialCommand("FL ") 'sets the accepting a command value to A
            If lError <> ProberError.None Then Return lError

            'Set the password to empty
            lError = SendSerialCommand("AB ")
            If lError <> ProberError.None Then Return lError
            ' WC writes to flash after AB, and again after EN below, so each setting is stored
            ' before the next one.
            lError = SendSerialCommand("WC ") ' Last Write to Flash will reset the Name to All
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("EN ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("WC ") ' Last Write to Flash will reset the Name to All
            If lError <> ProberError.None Then Return lError


            lError = QueryXY(dPosX, dPosY, False)
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("MPY " & miXMotor & " WC ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("MPY " & miYMotor & " WC ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("LY ")
            If lError <> ProberError.None Then Return lError
            'Turn on Calibration
            lError = SendSerialCommand("RY ") ' Speed
            If lError <> ProberError.None Then Return lError
            lError = SetMotorRate(mgiXYRate)
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("RCN ")
            If lError <> ProberError.None Then Return lError
            'Read in and store calibration.
            'Turn off the Calibration.
            lError = GetCalibrationSettings()
            If lError <> ProberError.None Then
                ' A Calibration error is tolerated only when bGetCal is False.
                If bGetCal = False And lError = ProberError.Calibration Then
                Else
                    Return lError
                End If
            End If

            'Turn off the Cal mode's go to maximum
            lError = SendSerialCommand("MPY " & miXMotor & " WC ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("MPY " & miYMotor & " WC ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("LD" & miXMotor & " WC ")
            If lError <> ProberError.None Then Return lError
            lError = SendSerialCommand("LD" & miYMotor & " WC ")
            If lError <> ProberError.None Then Return lError

            ' Only the error from the version query is checked.
            lError = QueryVersion(sVersion)
            If lError <> ProberError.None Then Return lError
        Else
            Return ProberError.NotInit
        End If
        Return ProberError.None
    End Function

    ''' <summary>
    ''' Same sequence as AccessSetup, except that it has no open-port check and no version query,
    ''' and it closes the port on every failure. ProberSetup also uses it for the AccessII1Pin
    ''' model.
    ''' </summary>
    Private Function AccessUSBSetup(ByVal bGetCal As Boolean) As ProberError

        Dim dPosX As Double
        Dim dPosY As Double

        Dim lError As ProberError

        'Set up the Reset command so that the STRK can tell the difference between 
        'A Reset and A looking for Command
        lError = SendSerialCommand("FL ") 'sets the accepting a command value to A
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Set the password to empty
        lError = SendSerialCommand("AB ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("WC ") ' Last Write to Flash will reset the Name to All
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        lError = SendSerialCommand("EN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("WC ") ' Last Write to Flash will reset the Name to All
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If


        lError = QueryXY(dPosX, dPosY, False)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LY ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Turn on Calibration
        lError = SendSerialCommand("RY ") ' Speed
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SetMotorRate(mgiXYRate)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("RCN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Read in and store calibration.
        'Turn off the Calibration.
        lError = GetCalibrationSettings()
        If lError <> ProberError.None Then
            ' A Calibration error is tolerated only when bGetCal is False. Any other error closes
            ' the port.
            If bGetCal = False And lError = ProberError.Calibration Then
            Else
                Close()
                Return lError
            End If
        End If

        'Turn off the Cal mode's go to maximum
        lError = SendSerialCommand("MPY " & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD" & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD" & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        Return ProberError.None
    End Function

    ''' <summary>
    ''' Custom model setup. It sends FL, AB and EN without the WC flash writes that the Access
    ''' setups place between them. Each failure closes the port.
    ''' </summary>
    Private Function CustomProberSetup(ByVal bGetCal As Boolean) As ProberError

        Dim dPosX As Double
        Dim dPosY As Double
        Dim lError As ProberError

        lError = SendSerialCommand("FL ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("AB ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        lError = SendSerialCommand("EN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = QueryXY(dPosX, dPosY, False)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LY ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        'Turn on Calibration
        lError = SendSerialCommand("RY ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SetMotorRate(mgiXYRate)
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("RCN ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

        'Read in and store calibration.
        'Turn off the Calibration.
        lError = GetCalibrationSettings()
        If lError <> ProberError.None Then
            ' A Calibration error is tolerated only when bGetCal is False.
            If bGetCal = False And lError = ProberError.Calibration Then
            Else
                Close()
                Return lError
            End If
        End If
        'Turn off the Cal mode's go to maximum
        lError = SendSerialCommand("MPY " & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("MPY " & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD" & miXMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If
        lError = SendSerialCommand("LD" & miYMotor & " WC ")
        If lError <> ProberError.None Then
            Close()
            Return lError
        End If

    End Function

    ''' <summary>
    ''' Dispatches on the type passed in, not on ptProber. ProberAccessUSB and ProberAccessII1Pin
    ''' share one setup routine.
    ''' </summary>
    Private Function ProberSetup(ByVal ptProberType As ProberType, ByVal bGetCal As Boolean) As ProberError
        'This function sets up the prober for first time use. However subsequent calls 
        'will reset the prober. 
        Select Case ptProberType
            Case ProberType.ProberCustom
                Return CustomProberSetup(bGetCal)
            Case ProberType.ProberTHP
                Return THPSetup(bGetCal)
            Case ProberType.ProberAccess
                Return AccessSetup(bGetCal)
            Case ProberType.ProberAccessUSB
                Return AccessUSBSetup(bGetCal)
            Case ProberType.ProberAccessII1Pin
                Return AccessUSBSetup(bGetCal)
        End Select
    End Function
#End Region

#End Region

End Class
