' Drives a probing station's motion controller over a serial link by sending short text commands
' and confirming each group with an acknowledge handshake. Every command routine first checks
' gbInit, sends one or more commands through SendSerialCommand, and then calls Acknowledge before
' reporting success. On an exception, each routine writes a message to gLastErrorInfo and returns
' SoftwareError. THPSettings loads the THP station's fixed calibration, travel, offset and spacing
' values into shared fields, choosing the geometry from two mounted flags. The getters and setters
' here expose some of those fields. CorrectXYXY repeatedly queries and moves both XY probe pairs
' until they are within accuracy.
Imports System.IO.Ports
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports DorrovelSerial

Partial Public Class Prober

    ''' <summary>
    ''' Sends a controller-select command only when ptProber is THP, then clears the read buffer.
    ''' Every other prober type sends nothing and returns None. The ByRef argument is only read,
    ''' never assigned. Unlike the motor and switch routines, this one does not call Acknowledge.
    ''' </summary>
    Private Function SetMotorController(ByRef sController As String) As ProberError
        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' The controller selector is the argument prefixed with "@"; a send failure is
                    ' returned unchanged and the buffer is left as it was.
                    Dim peError As ProberError = SendSerialCommand("@" + sController)
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                    ' Clears any bytes queued before or during the select so that the next
                    ' response read is not mixed with older data. The result of the clear is not
                    ' checked.
                    ClearSerialReadBuffer()
            End Select
            SetMotorController = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Set Motor Controller Error: " + ex.Message
            SetMotorController = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Performs the handshake that confirms the controller has processed the commands sent before
    ''' it. It clears both buffers, sends "AK~ ", and reads one character with a 10000 ms limit,
    ''' expecting "~". A failed read or a wrong character triggers exactly one repeat of the clear,
    ''' send and read sequence. If the repeat also fails, the result is Timeout. Any failure while
    ''' clearing or sending is returned at once. If the first or second attempt sees "~", the result
    ''' is None.
    ''' </summary>
    Public Function Acknowledge() As ProberError
        Dim peError As ProberError
        Dim sResponse As String = ""
        Try
            If constLogging Then
                ' When constLogging is set, each step opens the log file in append mode, writes a
                ' stamped line through WriteString, then flushes and closes it. Each log line is
                ' therefore written to disk before the next serial action begins.
                tsStream = New StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString(Now.ToLongTimeString & " : " & Now.Millisecond.ToString & " " + "Clear Read Buffer")
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If
            ' Both buffers are emptied before the request so that a stale "~" left over from an
            ' earlier exchange is not taken as this reply.
            peError = ClearSerialReadBuffer()
            If peError <> ProberError.None Then
                Return peError
            End If
            If constLogging Then
                tsStream = New StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString(Now.ToLongTimeString & " : " & Now.Millisecond.ToString & " " + "Clear Write Buffer")
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If
            peError = ClearSerialWriteBuffer()
            If peError <> ProberError.None Then
                Return peError
            End If
            ' The trailing space is part of every command string sent in this file, and each
            ' command is sent in this form.
            peError = SendSerialCommand("AK~ ")
            If peError <> ProberError.None Then
                Return peError
            End If
            If constLogging Then
                tsStream = New StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString(Now.ToLongTimeString & " : " & Now.Millisecond.ToString & " " + "AK~ Sent")
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If
            ' Reads exactly one character, allowing up to 10000 ms; sResponse holds whatever
            ' arrived.
            peError = RecieveSerialData(1, sResponse, 10000)
            If peError <> ProberError.None Then
                ' The read's own error text is kept, and " AK~" is appended to it so the failing
                ' command can be identified.
                gLastErrorInfo += " AK~"
                peError = ClearSerialReadBuffer()
                If peError <> ProberError.None Then
                    Return peError
                End If
                peError = ClearSerialWriteBuffer()
                If peError <> ProberError.None Then
                    Return peError
                End If
                ' Second and last attempt after a failed read, using the same clear, send and read
                ' order as the first attempt.
                peError = SendSerialCommand("AK~ ")
                If peError <> ProberError.None Then
                    Return peError
                End If
                peError = RecieveSerialData(1, sResponse, 10000)
                If peError = ProberError.None Then
                    ' A successful read of any character other than "~" is still reported as
                    ' Timeout, with the received data shown in brackets in gLastErrorInfo.
                    If sResponse <> "~" Then
                        gLastErrorInfo = "Timeout = " + 10000.ToString + " Command [AK~ ] Data = [" + sResponse + "]"
                        Return ProberError.Timeout
                    End If
                Else
                    gLastErrorInfo += " AK~"
                    Return ProberError.Timeout
                End If
            Else
                ' The first read succeeded but returned something other than "~", for example a
                ' leftover reply byte. The buffers are flushed and the request is sent once more.
                If sResponse <> "~" Then
                    peError = ClearSerialReadBuffer()
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                    peError = ClearSerialWriteBuffer()
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                    peError = SendSerialCommand("AK~ ")
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                    peError = RecieveSerialData(1, sResponse, 10000)
                    If peError = ProberError.None Then
                        If sResponse <> "~" Then
                            ' The message text differs from the failed-read path, so the log shows
                            ' whether the first failure was a timeout or wrong data.
                            gLastErrorInfo = "Timeout After Wrong Data = " + 10000.ToString + " Command [AK~ ] Data = [" + sResponse + "]"
                            Return ProberError.Timeout
                        End If
                    Else
                        gLastErrorInfo += " AK~"
                        Return ProberError.Timeout
                    End If
                End If
            End If
            ' Reached only when one of the two attempts received "~".
            Return ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Acknowledge Error: " + ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function
    ''' <summary>
    ''' Returns the stored limit; THPSettings sets it according to which of the two heads are
    ''' mounted.
    ''' </summary>
    Public Function GetMaximumXTravelMicrons() As Double
        Return mdMaxXTravelMicrons
    End Function

    Public Function GetMaximumYTravelMicrons() As Double
        Return mdMaxYTravelMicrons
    End Function
    ''' <summary>
    ''' Overwrites the value THPSettings chose, with no range check. A later call to THPSettings
    ''' resets it.
    ''' </summary>
    Public Sub SetMaximumXTravelMicrons(ByVal dXMax As Double)
        mdMaxXTravelMicrons = dXMax
    End Sub
    Public Sub SetMaximumYTravelMicrons(ByVal dYMax As Double)
        mdMaxYTravelMicrons = dYMax
    End Sub
    ''' <summary>
    ''' Maps a slot to its Z travel limit. THPSettings stores these as negative microns, for example
    ''' Top is -35000 and Base is -123900.
    ''' </summary>
    Public Function GetMaximumZTravelMicrons(ByVal psSlot As ProberSlot) As Double
        Select Case psSlot
            Case ProberSlot.Top
                Return mdMaxZTopTravelMicrons
            Case ProberSlot.Middle
                Return mdMaxZMiddleTravelMicrons
            Case ProberSlot.Bottom
                Return mdMaxZBottomTravelMicrons
            Case ProberSlot.Base
                Return mdMaxZBaseTravelMicrons
        End Select
        ' A slot that matches no case gets 0.0, which callers cannot tell apart from a real zero
        ' limit.
        Return 0.0
    End Function
    ''' <summary>
    ''' Sends a power-on ("MPY") or power-off ("MPN") command for the X motor and then for the Y
    ''' motor, followed by one Acknowledge covering both. For example, with miXMotor 0 and miYMotor
    ''' 1, passing (True, False) sends "MPY 0 " and then "MPN 1 ".
    ''' </summary>
    Public Function MotorPowerXY(ByVal bXMotor As Boolean, ByVal bYMotor As Boolean) As ProberError
        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Dim peError As ProberError
            If bXMotor Then
                ' If the X command fails, the method returns before the Y command is sent, so Y
                ' keeps its previous power state.
                peError = SendSerialCommand("MPY " + miXMotor.ToString + " ")
            Else
                peError = SendSerialCommand("MPN " + miXMotor.ToString + " ")
            End If
            If peError <> ProberError.None Then
                Return peError
            End If
            If bYMotor Then
                peError = SendSerialCommand("MPY " + miYMotor.ToString + " ")
            Else
                peError = SendSerialCommand("MPN " + miYMotor.ToString + " ")
            End If

            If peError <> ProberError.None Then
                Return peError
            End If
            ' One handshake confirms both commands, so a reply problem cannot be traced to either
            ' axis alone.
            peError = Acknowledge()
            If peError <> ProberError.None Then
                Return peError
            End If
            MotorPowerXY = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Motor Power XY Error: " + ex.Message
            MotorPowerXY = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as MotorPowerXY for the single Z motor. With THPSettings, miZMotor is 0, which
    ''' is the same number as miXMotor; the two are told apart only by the controller selected
    ''' earlier.
    ''' </summary>
    Public Function MotorPowerZ(ByVal bZMotor As Boolean) As ProberError
        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Dim peError As ProberError
            If bZMotor Then
                peError = SendSerialCommand("MPY " + miZMotor.ToString + " ")
            Else
                peError = SendSerialCommand("MPN " + miZMotor.ToString + " ")
            End If
            If peError <> ProberError.None Then
                Return peError
            End If
            peError = Acknowledge()
            If peError <> ProberError.None Then
                Return peError
            End If
            MotorPowerZ = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Motor Power Z Error: " + ex.Message
            MotorPowerZ = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Enables ("LE") or disables ("LD") the limit switches for the X motor and then the Y motor,
    ''' each followed by " WC ", and then confirms with one Acknowledge. A failure on X leaves Y
    ''' unchanged.
    ''' </summary>
    Public Function LimitSwitchXY(ByVal bXSwitch As Boolean, ByVal bYSwitch As Boolean) As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Dim peError As ProberError
            If bXSwitch Then
                ' For example, with miXMotor 0 and bXSwitch True, the string sent is "LE 0 WC ".
                peError = SendSerialCommand("LE " + miXMotor.ToString + " WC ")
            Else
                peError = SendSerialCommand("LD " + miXMotor.ToString + " WC ")
            End If
            If peError <> ProberError.None Then
                Return peError
            End If
            If bYSwitch Then
                peError = SendSerialCommand("LE " + miYMotor.ToString + " WC ")
            Else
                peError = SendSerialCommand("LD " + miYMotor.ToString + " WC ")
            End If

            If peError <> ProberError.None Then
                Return peError
            End If
            peError = Acknowledge()
            If peError <> ProberError.None Then
                Return peError
            End If
            LimitSwitchXY = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Limit Switch XY Error: " + ex.Message
            LimitSwitchXY = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Single-axis version of LimitSwitchXY for the Z motor, with the same command form and one
    ''' Acknowledge.
    ''' </summary>
    Public Function LimitSwitchZ(ByVal bZSwitch As Boolean) As ProberError

        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Dim peError As ProberError
            If bZSwitch Then
                peError = SendSerialCommand("LE " + miZMotor.ToString + " WC ")
            Else
                peError = SendSerialCommand("LD " + miZMotor.ToString + " WC ")
            End If
            If peError <> ProberError.None Then
                Return peError
            End If
            peError = Acknowledge()
            If peError <> ProberError.None Then
                Return peError
            End If
            LimitSwitchZ = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "limit Switch Z Error: " + ex.Message
            LimitSwitchZ = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Converts two common-line numbers, each from 0 to 4, into a 4-bit output value and sends it
    ''' with an "!OB" command, then confirms with Acknowledge. Zero means no line. Choosing the same
    ''' line twice is the same as choosing it once. If iCommon2 is above 4, it is treated as 0. If
    ''' iCommon1 is outside 0 to 4, no case matches, and iBit keeps its initial value of 0.
    ''' </summary>
    Public Function SetCommons(ByVal iCommon1 As Integer, ByVal iCommon2 As Integer) As ProberError
        Try
            Dim iBit As Integer
            Dim peError As ProberError
            'Set common lines on serial bus
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            ' The two prober families use opposite bit patterns and a different second number in
            ' the "!OB" command.
            Select Case ptProber
                Case ProberType.ProberTHP
                    Select Case iCommon1
                        Case 0
                            Select Case iCommon2
                                Case 0
                                    iBit = 15
                                Case 1
                                    iBit = 7
                                Case 2
                                    iBit = 11
                                Case 3
                                    iBit = 13
                                Case 4
                                    iBit = 14
                                Case Else
                                    iBit = 15
                            End Select
                        Case 1
                            Select Case iCommon2
                                Case 0
                                    iBit = 7
                                Case 1
                                    iBit = 7
                                Case 2
                                    iBit = 3
                                Case 3
                                    iBit = 5
                                Case 4
                                    iBit = 6
                                Case Else
                                    iBit = 7
                            End Select
                        Case 2
                            Select Case iCommon2
                                Case 0
                                    iBit = 11
                                Case 1
                                    iBit = 3
                                Case 2
                                    iBit = 11
                                Case 3
                                    iBit = 9
                                Case 4
                                    iBit = 10
                                Case Else
                                    iBit = 11
                            End Select
                        Case 3
                            Select Case iCommon2
                                Case 0
                                    iBit = 13
                                Case 1
                                    iBit = 5
                                Case 2
                                    iBit = 9
                                Case 3
                                    iBit = 13
                                Case 4
                                    iBit = 12
                                Case Else
                                    iBit = 13
                            End Select
                        Case 4
                            Select Case iCommon2
                                Case 0
                                    iBit = 14
                                Case 1
                                    iBit = 6
                                Case 2
                                    iBit = 10
                                Case 3
                                    iBit = 12
                                Case 4
                                    iBit = 14
                                Case Else
                                    iBit = 14
                            End Select
                    End Select
                    ' For the THP, the command's fourth field is 15. With iBit 9, the string sent
                    ' is "!OB 2 15 4 9 ".
                    peError = SendSerialCommand("!OB 2 15 4 " + iBit.ToString + " ")
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                Case Else
                    Select Case iCommon1
                        Case 0
                            Select Case iCommon2
                                Case 0
                                    iBit = 0
                                Case 1
                                    iBit = 1
                                Case 2
                                    iBit = 2
                                Case 3
                                    iBit = 4
                                Case 4
                                    iBit = 8
                                Case Else
                                    iBit = 0
                            End Select
                        Case 1
                            Select Case iCommon2
                                Case 0
                                    iBit = 1
                                Case 1
                                    iBit = 1
                                Case 2
                                    iBit = 3
                                Case 3
                                    iBit = 5
                                Case 4
                                    iBit = 9
                                Case Else
                                    iBit = 1
                            End Select
                        Case 2
                            Select Case iCommon2
                                Case 0
                                    iBit = 2
                                Case 1
                                    iBit = 3
                                Case 2
                                    iBit = 2
                                Case 3
                                    iBit = 6
                                Case 4
                                    iBit = 10
                                Case Else
                                    iBit = 2
                            End Select
                        Case 3
                            Select Case iCommon2
                                Case 0
                                    iBit = 4
                                Case 1
                                    iBit = 5
                                Case 2
                                    iBit = 6
                                Case 3
                                    iBit = 4
                                Case 4
                                    iBit = 12
                                Case Else
                                    iBit = 4
                            End Select
                        Case 4
                            Select Case iCommon2
                                Case 0
                                    iBit = 8
                                Case 1
                                    iBit = 9
                                Case 2
                                    iBit = 10
                                Case 3
                                    iBit = 12
                                Case 4
                                    iBit = 8
                                Case Else
                                    iBit = 8
                            End Select
                    End Select
                    peError = SendSerialCommand("!OB 2 1 4 " + iBit.ToString + " ")
                    If peError <> ProberError.None Then
                        Return peError
                    End If
            End Select
            ' The handshake runs for both prober families, after whichever "!OB" command was sent.
            peError = Acknowledge()
            If peError <> ProberError.None Then
                Return peError
            End If
            SetCommons = ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Set Prober Commons Error: " + ex.Message
            SetCommons = ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' Sends the rate command and returns the send result directly. No Acknowledge follows, so the
    ''' rate is confirmed only by a later handshake. CorrectXYXY uses this to restore mgiXYRate
    ''' after its correction loop.
    ''' </summary>
    Public Function SetMotorRate(ByVal iMotorRate As Integer) As ProberError
        Try
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            ' With the THP XY rate of 3000, the string sent is "R 3000 RY WC ".
            Return SendSerialCommand("R " + iMotorRate.ToString + " RY WC ")
        Catch ex As Exception
            gLastErrorInfo = "Set Motor Rate Error: " + ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' The default offsets and the second set (Default2) depend on the mounted heads, as chosen in
    ''' THPSettings.
    ''' </summary>
    Public Function GetXOffsetDefault() As Double
        Return mdXOffsetDefault
    End Function
    Public Function GetYOffsetDefault() As Double
        Return mdYOffsetDefault
    End Function
    Public Function GetXOffsetDefault2() As Double
        Return mdXOffsetDefault2
    End Function
    Public Function GetYOffsetDefault2() As Double
        Return mdYOffsetDefault2
    End Function
    ''' <summary>
    ''' In THPSettings these bounds are 0 to 101600 for X and Y, and 0 to -80000 for Z.
    ''' </summary>
    Public Function GetXOffsetMinimum() As Double
        Return mdXOffsetMinimum
    End Function
    Public Function GetXOffsetMaximum() As Double
        Return mdXOffsetMaximum
    End Function
    Public Function GetYOffsetMinimum() As Double
        Return mdYOffsetMinimum
    End Function
    Public Function GetYOffsetMaximum() As Double
        Return mdYOffsetMaximum
    End Function
    Public Function GetZOffsetMinimum() As Double
        Return mdZOffsetMinimum
    End Function
    Public Function GetZOffsetMaximum() As Double
        Return mdZOffsetMaximum
    End Function
    ''' <summary>
    ''' Replaces both delays that THPSettings set to 100 and 50 ms. Call it after THPSettings,
    ''' because THPSettings resets both values. CorrectXYXY passes miCorrectQueryDelay to QueryXYXY.
    ''' </summary>
    Public Sub SetQueryDelay(ByVal iQueryDelayMilliseconds As Integer, ByVal iCorrectionDelayMilliseconds As Integer)
        miQueryDelay = iQueryDelayMilliseconds
        miCorrectQueryDelay = iCorrectionDelayMilliseconds

    End Sub
    ''' <summary>
    ''' Loads the THP station's fixed configuration into shared fields: motor and stepper numbers,
    ''' baud rate, serial-number prefixes, correction and resolution factors, home move-back
    ''' distances, rates, Z travel per slot and travel bounds. The last block depends on
    ''' gZ1NFSAMounted and gZ2NFSAMounted, so those flags must be set before this runs. Every
    ''' combination of the two flags sets the XY travel, default offsets, second-head deltas and
    ''' spacing limits. It returns None unless assigning a field throws.
    ''' </summary>
    Private Function THPSettings() As ProberError
        Try
            ' Serial address and motor information
            miQueryDelay = 100
            ' Both delays are reset here on every call, which overwrites any values set earlier
            ' through SetQueryDelay.
            miCorrectQueryDelay = 50
            miXStepper = 0
            miYStepper = 0
            miZStepper = 0
            miX2Stepper = 0 ' not on current prober
            miY2Stepper = 0 ' not on current prober
            miZ2Stepper = 0 ' not on current prober
            ' X and Y use motor numbers 0 and 1, and Z also uses 0. These numbers are added to the
            ' MP and LE/LD commands above.
            miXMotor = 0
            miYMotor = 1
            miX2Motor = 2 ' not on current prober
            miY2Motor = 3 ' not on current probers
            miZMotor = 0
            miZ2Motor = 1 ' not on current prober
            miRStepper = 0 ' not on current probers
            miSStepper = 0 ' not on current probers
            miRMotor = 0 ' not on current probers
            miSMotor = 0 ' not on current probers
            miREncoder = 0 ' not on current probers
            miSEncoder = 0 ' not on current probers

            ' This value is only stored here; whatever opens the port reads it.
            miBaudRate = 19200       ' Baud rate for workstation serial link
            msSerialNumberPrefix = "670-"
            msSerialNumberWithTrackerPrefix = "670-"
            msSerialNumberAlternatePrefix = "670-"
            msSerialNumberAlternate2Prefix = "670-"

            'XY correction criteria
            mdXYShortDistanceMicrons = 25400 ' at what distance long correction is used
            ' In this setup, moves of 25400 microns or more count as long, and a long correction
            ' uses a 1000-micron step.
            mdXYCorrectionDistanceMicrons = 1000 ' what correction distance is used for long corrections
            miXYCorrectionResolution = 1 ' number of steps correction distance is resolved into
            miXYShortResolution = 0    ' number of steps short correction distance is resolved into
            miXYLongResolution = 0    ' number of steps long correction distance is resolved into

            'XY correction resolution factors
            'X and Y resolution factors
            '(calculated after query of actual probe position) -gives backlash correction, and number of correction steps.
            mdXCorrectionResolutionFactor = 2.5188916876574305
            mdYCorrectionResolutionFactor = 2.5188916876574305
            mdX2CorrectionResolutionFactor = 2.5188916876574305
            mdY2CorrectionResolutionFactor = 2.5188916876574305

            'Short corrections
            mdXShortResolutionFactor = 1.0 / 100 ' auto-set indicators
            ' Each factor is 1.0 / 100, which is 0.01.
            mdXLongResolutionFactor = 1.0 / 100 ' auto-set indicators
            mdYShortResolutionFactor = 1.0 / 100 ' auto-set indicators
            mdYLongResolutionFactor = 1.0 / 100 ' auto-set indicators

            mdX2ShortResolutionFactor = 1.0 / 100 ' auto-set indicators
            mdX2LongResolutionFactor = 1.0 / 100 ' auto-set indicators
            mdY2ShortResolutionFactor = 1.0 / 100 ' auto-set indicators
            mdY2LongResolutionFactor = 1.0 / 100 ' auto-set indicators

            'Z and Z2 resolution factors
            mdZResolutionFactor = 1.0 / 25.4
            mdZ2ResolutionFactor = 1.0 / 25.4


            'X and Y encoder correction factors
            mdEncoderXCorrection = 0
            mdEncoderYCorrection = 0

            'X2 and Y2 encoder correction factors
            mdEncoderX2Correction = 0
            mdEncoderY2Correction = 0

            'Z and Z2 encoder correction factors
            mdEncoderZCorrection = 0
            mdEncoderZ2Correction = 0

            ' Home sense distances.
            mdXHomeMoveBackMicrons = -20000
            ' Negative values on X and Y and positive values on Z mean the home back-off moves in
            ' opposite directions on those axes.
            mdYHomeMoveBackMicrons = -10000
            mdZHomeMoveBackMicrons = 8000
            mdX2HomeMoveBackMicrons = -17000
            mdY2HomeMoveBackMicrons = -10000
            mdZ2HomeMoveBackMicrons = 8000

            ' Max allowed speeds (in measured encoder counts / SECOND)
            'max speed for X and Y is 100 000 usteps / 21 sec (measured)
            mgiXYRate = 3000  '14285 ustep/s --> 3000 quanta
            ' max speed for Z is 564000 counts / 35 sec (measured)
            mgiZRate = 16000  '28 286 ustep/s --> 16000 quanta
            ' max travel without SLOWING FOR STAGE HEAT and FOR Z WOBBLE in microns
            mdMaxZTopTravelMicrons = -35000 'microns
            ' Each slot's limit is more negative than the one above it, so Top has the shortest
            ' travel: -35000, -60400, -85800 and -123900.
            mdMaxZMiddleTravelMicrons = -60400
            mdMaxZBottomTravelMicrons = -85800
            mdMaxZBaseTravelMicrons = -123900

            'Query Resolution Factors (used to reduce number of queries asked).   These
            ' indicate how many motor steps each encoder count represents.
            mdXYQueryResolutionFactor = 0.5
            mdZQueryResolutionFactor = 0.7874015748031495 '0.005 mm

            ' Stepper Rotational / Sattelite Factors!
            mgiRotationRate = 0
            'Rotational limits
            mdMaxRotationTravelDegrees = 0
            mdMaxSatelliteTravelDegrees = 0

            'Resolution settings
            mdRotationResolution = 0
            mdSatelliteResolution = 0

            'Query Resolution Factors (used to reduce number of queries asked).   These
            ' indicate how many motor steps each encoder count represents.
            mdRotationResolutionFactor = 0
            mdSatelliteResolutionFactor = 0
            mdEncoderRotationCorrection = 0
            mdEncoderSatelliteCorrection = 0

            'Distance Between Probe Tips and resulting Crossover Limits
            mdXYMinimumSpacing = 1905 ' approximated to microns
            mdXYMaximumCrossover = 1270

            'Loaded Prober Z Corrections setting (so that tips remain parallel for file test)
            miZCorrections = 0


            'Boundaries that prober will refuse to travel beyond
            mdXOffsetMinimum = 0
            ' The X and Y bounds are equal, from 0 to 101600 microns.
            mdXOffsetMaximum = 101600
            mdYOffsetMinimum = 0
            mdYOffsetMaximum = 101600
            mdZOffsetMinimum = 0
            ' This evaluates to -80000.0, so the Z limit lies in the negative direction, as the Z
            ' travel limits above do.
            mdZOffsetMaximum = -8000000.0 / 100

            'Offs am&fm distance from OG to FA1
            mdOffsetDeltaX = 402000
            mdOffsetDeltaY = -108000
            mdOffsetDeltaZ = 0
            mdOffsetDeltaProbeX = 365000 ' Between 6" laser and FA images
            mdOffsetDeltaProbeY = -70000

            'Distance between package and atack spots for 6" FAs
            If gZ1NFSAMounted Then
                ' Both heads mounted: this is the narrowest X travel (219080) and needs the widest
                ' spacing (minimum 27940, crossover -27940).
                If gZ2NFSAMounted Then
                    ' Max allowed travel in microns for: X, Y, X2, Y2
                    mdMaxXTravelMicrons = 219080
                    mdMaxYTravelMicrons = 457200
                    mdMaxX2TravelMicrons = 224160
                    mdMaxY2TravelMicrons = 457200
                    'Typical default offset values
                    mdXOffsetDefault = 59940
                    mdYOffsetDefault = -84640
                    mdXOffsetDefault2 = 60940
                    mdYOffsetDefault2 = 83640
                    'typical deltas used when Probing second FA
                    mdXOffsetDeltaDefault = 400000 ' for 6" FAs
                    mdYOffsetDeltaDefault = -110000
                    mdZOffsetDeltaDefault = 0
                    'Spacing limits for X and Y:
                    mdXYMinimumSpacing = 27940
                    mdXYMaximumCrossover = -27940
                Else
                    ' FA = 11.5"
                    ' Max allowed travel in microns for: X, Y, X2, Y2
                    mdMaxXTravelMicrons = 260990
                    mdMaxYTravelMicrons = 457200
                    mdMaxX2TravelMicrons = 266070
                    mdMaxY2TravelMicrons = 457200
                    'Typical default offset values
                    mdXOffsetDefault = 59940
                    mdYOffsetDefault = -84640
                    mdXOffsetDefault2 = 33000
                    mdYOffsetDefault2 = 43000
                    'typical deltas used when Probing second FA
                    mdXOffsetDeltaDefault = 348120
                    mdYOffsetDeltaDefault = -105000
                    mdZOffsetDeltaDefault = 0
                    'Spacing limits for X and Y:
                    mdXYMinimumSpacing = 15240
                    mdXYMaximumCrossover = -12700
                End If
            Else
                ' Only the second head is mounted: X travel matches the first-head-only case
                ' (260990), but the default offsets match the no-head case for probe 1 and the
                ' both-heads case for probe 2.
                If gZ2NFSAMounted Then
                    'No FA on Z.
                    ' Max allowed travel in microns for: X, Y, X2, Y2
                    mdMaxXTravelMicrons = 260990
                    mdMaxYTravelMicrons = 457200
                    mdMaxX2TravelMicrons = 266070
                    mdMaxY2TravelMicrons = 457200
                    'Typical default offset values
                    mdXOffsetDefault = 32000
                    mdYOffsetDefault = -44000
                    mdXOffsetDefault2 = 60940
                    mdYOffsetDefault2 = 83640
                    'typical deltas used when Probing second FA
                    mdXOffsetDeltaDefault = 376060
                    mdYOffsetDeltaDefault = -79600
                    mdZOffsetDeltaDefault = 0
                    'Spacing limits for X and Y:
                    mdXYMinimumSpacing = 15240
                    mdXYMaximumCrossover = -12700
                Else
                    'No FAs
                    ' Max allowed travel in microns
                    mdMaxXTravelMicrons = 335920
                    ' No heads mounted: this is the widest X travel (335920 and 375150). The
                    ' spacing values 1905 and 1270 are the same as the ones set before the flag
                    ' checks.
                    mdMaxYTravelMicrons = 457200
                    mdMaxX2TravelMicrons = 375150
                    mdMaxY2TravelMicrons = 457200
                    'Typical default offset values
                    mdXOffsetDefault = 32000
                    mdYOffsetDefault = -37000
                    mdXOffsetDefault2 = 33000
                    mdYOffsetDefault2 = 38000
                    'typical deltas used when Probing second FA
                    mdXOffsetDeltaDefault = 402000
                    mdYOffsetDeltaDefault = -108000
                    mdZOffsetDeltaDefault = 0
                    'Spacing limits for X and Y:
                    mdXYMinimumSpacing = 1905
                    mdXYMaximumCrossover = 1270
                End If
            End If
            ' Reached only when all assignments complete; nothing is sent to the controller here.
            Return ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "THP  Settings Error: " + ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function
    ''' <summary>
    ''' For the THP, repeatedly moves both XY probe pairs toward the target positions. Each pass
    ''' queries the positions, computes the clamped remaining deltas, and stops once the selected
    ''' pairs are within mgiXYAccuracy. Otherwise it calls MoveXYXYDistance and loops again, up to
    ''' miXYCorrections passes. Other prober types call CorrectXY for the first pair only. The
    ''' target arguments are ByRef but are never assigned here. spMessage is accepted but not used.
    ''' </summary>
    Private Function CorrectXYXY(ByRef dX1Position As Double, ByRef dY1Position As Double, ByRef dX2Position As Double, ByRef dY2Position As Double, Optional ByRef spMessage As StatusBarPanel = Nothing, Optional ByVal bProbe As Boolean = False, Optional ByVal bCorrectZ1 As Boolean = True, Optional ByVal bCorrectZ2 As Boolean = True) As ProberError
        Try
            Dim peError As ProberError
            If gbInit = False Then
                Return ProberError.NotInit
            End If
            Select Case ptProber
                Case ProberType.ProberTHP
                    Dim dXDelta As Double, dYDelta As Double, dX2Delta As Double, dY2Delta As Double
                    Dim dX1Current As Double, dY1Current As Double, dX2Current As Double, dY2Current As Double
                    Dim bComplete As Boolean
                    Dim iCorrection As Integer
                    ' If miXYCorrections is below 1, the loop body never runs, bComplete stays
                    ' False, and the final check below can report PositionAccuracy.
                    For iCorrection = 1 To miXYCorrections
                        'Query XY position to find delta.
                        peError = QueryXYXY(dX1Current, dY1Current, dX2Current, dY2Current, False, miCorrectQueryDelay, bProbe)
                        ' A failed query ends the correction at once. The motor rate is then not
                        ' reset by the SetMotorRate call after the loop.
                        If peError <> ProberError.None Then
                            Return peError
                        End If
                        'Calculate X, Y corrections.
                        dXDelta = dX1Position - dX1Current
                        ' Each correction is clamped to -mcMaxCorrectionXY to mcMaxCorrectionXY
                        ' per pass, so a large error is closed over several passes. Example: target
                        ' 10000 with current 40000 gives -30000, clamped to -25400, and the next
                        ' pass sees -4600.
                        If dXDelta < -mcMaxCorrectionXY Then
                            dXDelta = -mcMaxCorrectionXY
                        End If
                        If dXDelta > mcMaxCorrectionXY Then
                            dXDelta = mcMaxCorrectionXY
                        End If
                        ' Y1 and Y2 use target minus current, as X1 does. For example, a target of
                        ' 5000 with current 4800 gives +200.
                        dYDelta = dY1Position - dY1Current
                        If dYDelta < -mcMaxCorrectionXY Then
                            dYDelta = -mcMaxCorrectionXY
                        End If
                        If dYDelta > mcMaxCorrectionXY Then
                            dYDelta = mcMaxCorrectionXY
                        End If
                        ' X2 takes current minus target, the reverse of the other three axes. A
                        ' probe-2 X target of 1000 with current 1500 gives +500, and that value is
                        ' passed on as is to MoveXYXYDistance.
                        dX2Delta = dX2Current - dX2Position
                        If dX2Delta < -mcMaxCorrectionXY Then
                            dX2Delta = -mcMaxCorrectionXY
                        End If
                        If dX2Delta > mcMaxCorrectionXY Then
                            dX2Delta = mcMaxCorrectionXY
                        End If
                        dY2Delta = dY2Position - dY2Current
                        If dY2Delta < -mcMaxCorrectionXY Then
                            dY2Delta = -mcMaxCorrectionXY
                        End If
                        If dY2Delta > mcMaxCorrectionXY Then
                            dY2Delta = mcMaxCorrectionXY
                        End If
                        ' Only the pairs whose flag is True must be within accuracy. The
                        ' comparison is strict, so a delta equal to mgiXYAccuracy still needs
                        ' another pass.
                        bComplete = False
                        ' When bCorrectZ1 is False, the first pair's deltas are not part of the
                        ' completion test, but they are still passed to MoveXYXYDistance with the
                        ' others.
                        If bCorrectZ1 Then
                            If bCorrectZ2 Then
                                If Math.Abs(dXDelta) < mgiXYAccuracy And Math.Abs(dYDelta) < mgiXYAccuracy And Math.Abs(dX2Delta) < mgiXYAccuracy And Math.Abs(dY2Delta) < mgiXYAccuracy Then
                                    bComplete = True
                                End If
                            Else
                                If Math.Abs(dXDelta) < mgiXYAccuracy And Math.Abs(dYDelta) < mgiXYAccuracy Then
                                    bComplete = True
                                End If
                            End If
                        Else
                            If bCorrectZ2 Then
                                If Math.Abs(dX2Delta) < mgiXYAccuracy And Math.Abs(dY2Delta) < mgiXYAccuracy Then
                                    bComplete = True
                                End If
                            Else
                                ' With both flags False, the first pass ends the loop right after
                                ' the query, so no move is made.
                                bComplete = True
                            End If
                        End If

                        If bComplete = True Then
                            Exit For
                        End If
                        'Resolve corrections into motor steps and numbers of queries.
                        peError = MoveXYXYDistance(dXDelta, dYDelta, dX2Delta, dY2Delta, True, True)
                        ' A move failure is returned at once, and no final query is made.
                        If peError <> ProberError.None Then
                            Return peError
                        End If
                    Next iCorrection
                    ' Restores the normal XY rate after the correction moves; its return value is
                    ' not checked.
                    SetMotorRate(mgiXYRate)
                    ' The final query reads the positions into the local variables only and checks
                    ' that the controller still answers. Its values are not compared with the
                    ' targets again.
                    peError = QueryXYXY(dX1Current, dY1Current, dX2Current, dY2Current, False, miCorrectQueryDelay, bProbe)
                    If peError <> ProberError.None Then
                        Return peError
                    End If
                    ' bComplete keeps the value from the last pass. It is False either when the
                    ' passes ran out or when the loop never ran. The result is an accuracy error
                    ' only when gbAccuracyErrors is set; otherwise it is None.
                    If gbAccuracyErrors And bComplete = False Then
                        peError = ProberError.PositionAccuracy
                    End If
                Case Else
                    ' Other prober types ignore the second pair and the bProbe and Z flags.
                    peError = CorrectXY(dX1Position, dY1Position)
            End Select
            ' For the THP, peError here is None or PositionAccuracy, because every earlier error
            ' was returned directly.
            Return peError
        Catch ex As Exception
            gLastErrorInfo = "Correct XYXY Error: " + ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

End Class
