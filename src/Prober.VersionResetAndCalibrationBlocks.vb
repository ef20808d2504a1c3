' Reads the controller firmware version, resets the controllers, and writes calibration text
' blocks into controller parameter locations for each supported prober type. It also formats
' stored correction, resolution and home values as strings. All serial exchanges go through
' SendSerialCommand, RecieveSerialData and ClearSerialReadBuffer. A THP system has two
' controllers, selected with SetMotorController: "0" for the system (X/Z) controller and "1" for
' X2. THP sequences switch to "1" only as needed and, on most paths, switch back to "0" before
' returning, so later calls start on the system controller. Calibration writers need gbInit set
' and the exact passphrase, and they report failures as ProberError codes.
Option Explicit On

Imports System
Imports System.Threading

Imports System.IO.Ports
Imports System.Runtime.InteropServices


Partial Public Class Prober

    ''' <summary>
    ''' Tries the newer query first and falls back to the older one if the reply does not arrive. In
    ''' both cases only the first four reply characters are used, as two-digit major and minor
    ''' fields.
    ''' </summary>
    Public Function QueryVersion(ByRef sVersion As String) As ProberError

        Dim iError As ProberError
        Dim sData As String = ""

        Try
            If gbInit = False Then Return ProberError.NotInit

            ' Clearing the buffer before each query keeps stale bytes from being read as the
            ' reply.
            ClearSerialReadBuffer()

            'New Style !QV? had 4 bytes data
            iError = SendSerialCommand("!QV" + CStr(miZMotor))
            If iError <> ProberError.None Then Return iError

            ' A receive failure of any kind, not just a timeout, sends control to the older query
            ' below.
            iError = RecieveSerialData(4, sData, 1000)
            If iError = ProberError.None Then
                ' Val drops leading zeros, so the reply "0102" gives "1.2" and "0210" gives
                ' "2.10". A reply shorter than four characters makes Substring throw, and the
                ' Catch returns SoftwareError.
                sVersion = Val(sData.Substring(0, 2)).ToString + "." + Val(sData.Substring(2, 2)).ToString
            Else

                'Old Style !QL? has 6 bytes data
                ClearSerialReadBuffer()
                ' The older query returns six bytes, but only the first four are parsed, in the
                ' same way as above.
                iError = SendSerialCommand("!QL" + CStr(miZMotor))
                If iError <> ProberError.None Then Return iError

                iError = RecieveSerialData(6, sData, 1000)
                If iError = ProberError.None Then
                    sVersion = Val(sData.Substring(0, 2)).ToString + "." + Val(sData.Substring(2, 2)).ToString
                Else
                    Return iError
                End If

            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Query Version Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try


    End Function

    ''' <summary>
    ''' For THP, resets the system controller, then X2, then reselects the system controller,
    ''' blocking for at least ten seconds. The Access and Custom types get a single reset. Any other
    ''' type does nothing and returns None.
    ''' </summary>
    Public Function Reset() As ProberError

        Dim iError As ProberError
        Dim sCmd As String

        Try
            If gbInit = False Then Return ProberError.NotInit

            Select Case ptProber

                Case ProberType.ProberTHP 'ProberTHP

                    'Reset Error
                    sCmd = "PX0 "
                    ' Each "PX0 " is followed by a fixed five-second sleep before the acknowledge
                    ' query.
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Delay 5 seconds for "Powerup" reset time
                    Thread.Sleep(5000)

                    'Recieve Serial Data
                    ClearSerialReadBuffer()

                    ' The buffer was cleared after the sleep, so anything the controller printed
                    ' while restarting is discarded before this query. The three-byte reply read
                    ' that follows is not checked, so the sequence goes on whatever it returns.
                    iError = SendSerialCommand("AK~ ")
                    If iError <> ProberError.None Then Return iError

                    'Recieve Serial Data
                    iError = RecieveSerialData(3, sCmd, 1000)


                    'Set Motor Controller to X2 with command
                    iError = SetMotorController("1")
                    ' From here on, each failure reselects controller "0" before returning, so the
                    ' caller is not left on X2.
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If


                    'Reset Error
                    sCmd = "PX0 "
                    ' Repeats the same reset and acknowledge steps, now on the X2 controller.
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If

                    'Delay 5 seconds for "Powerup" reset time
                    Thread.Sleep(5000)

                    'Recieve Serial Data
                    ClearSerialReadBuffer()

                    iError = SendSerialCommand("AK~ ")

                    'Recieve Serial Data
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If

                    ' As with the first controller, this read's result is replaced by the next
                    ' assignment, so only the switch back to "0" decides the outcome.
                    iError = RecieveSerialData(3, sCmd, 1000)

                    ' Set back to Z
                    iError = SetMotorController("0")
                    If iError <> ProberError.None Then Return iError

                ' These types reply to the acknowledge query with one byte instead of three.
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom

                    'Reset Error
                    sCmd = "PX0 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Delay 5 seconds for "Powerup" reset time
                    Thread.Sleep(5000)

                    'Recieve Serial Data
                    ClearSerialReadBuffer()

                    iError = SendSerialCommand("AK~ ")
                    If iError <> ProberError.None Then Return iError

                    'Recieve Serial Data
                    iError = RecieveSerialData(1, sCmd, 1000)
                    ' One byte

            End Select

            Return ProberError.None


        Catch ex As Exception
            gLastErrorInfo = "Reset Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try


    End Function


    ''' <summary>
    ''' Writes free-text information into parameter location 1 and, except where noted per case,
    ''' saves it with "SAV 1 ". THP writes sInfo to the system controller and sInfo2 to X2, each
    ''' padded to 120 characters; the other types write sInfo padded to 80. Because sInfo and sInfo2
    ''' are ByRef, the caller gets back the padded strings.
    ''' </summary>
    Public Function SetCalibrationSettings(ByVal sSecure As String, ByRef sInfo As String, Optional ByRef sInfo2 As String = "") As ProberError

        Dim iError As ProberError
        Dim sData As String = ""
        Dim sCmd As String

        Try
            ' The exact, case-sensitive passphrase is checked before the init check, so a wrong
            ' passphrase returns Calibration even when uninitialised.
            If sSecure <> "MFGRV1" Then Return ProberError.Calibration

            If gbInit = False Then Return ProberError.NotInit


            Select Case ptProber

                Case ProberType.ProberTHP 'THP ProberTHP
                    ' the Infomation block is associated with a system, not a motor controller
                    ' so need to switch to the motor controller associated with the system.
                    ' For the THP Prober System this is the System Controller...

                    'Set Motor Controller to X (Z) with command
                    ' System Controller...
                    iError = SetMotorController("0")
                    If iError <> ProberError.None Then Return iError


                    sCmd = "PL1 OSS " + Chr(34)
                    ' PadRight only lengthens the string, so text over 120 characters is sent in
                    ' full, not truncated.
                    sInfo = sInfo.PadRight(120)
                    sCmd = sCmd + sInfo + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Save Settings
                    ClearSerialReadBuffer()
                    sCmd = "SAV 1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError
                    ' The save reply gets a 10-second timeout, compared with 1 second for ordinary
                    ' queries.
                    iError = RecieveSerialData(1, sData, 10000)
                    If iError <> ProberError.None Then Return iError


                    'Set Motor Controller to X2 with command
                    iError = SetMotorController("1")
                    ' On this path a failed switch to X2 returns at once. After that, each failure
                    ' reselects "0" first.
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL1 OSS " + Chr(34)
                    sInfo2 = sInfo2.PadRight(120)
                    sCmd = sCmd + sInfo2 + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If

                    'Save Settings
                    ClearSerialReadBuffer()
                    sCmd = "SAV 1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If
                    iError = RecieveSerialData(1, sData, 10000)
                    If iError <> ProberError.None Then
                        SetMotorController("0")
                        Return iError
                    End If


                    'Set Motor Controller back to X (Z) with command
                    SetMotorController("0")

                ' Plain Access sends "MUC MUD " and the 80-character block, but no "SAV 1 " and no
                ' acknowledge read.
                Case ProberType.ProberAccess 'Access
                    'MUC MUD

                    sCmd = "MUC MUD "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL1 OSS " + Chr(34)
                    sInfo = sInfo.PadRight(80)
                    sCmd = sCmd + sInfo + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                ' Same as Access, followed by a save and its one-byte acknowledgement.
                Case ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin

                    sCmd = "MUC MUD "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL1 OSS " + Chr(34)
                    sInfo = sInfo.PadRight(80)
                    sCmd = sCmd + sInfo + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Save Settings
                    ClearSerialReadBuffer()
                    sCmd = "SAV 1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError
                    iError = RecieveSerialData(1, sData, 10000)
                    If iError <> ProberError.None Then Return iError


                Case ProberType.ProberCustom

                    ' For the one serial number matched in this Select, the "MUC MUD " prefix is
                    ' skipped. Every other Custom unit sends it.
                    Select Case msSerialNumber 'consts are strings

                        Case constMicroSystemsEngPCI1 '599-01004
                            '----------------------------------------------------------------------------
                            ' 3) Align the GR MAIN probe tip detents (1) to the index marks (2) on both sides.
                            '----------------------------------------------------------------------------

                        Case Else

                            sCmd = "MUC MUD "
                            iError = SendSerialCommand(sCmd)
                            If iError <> ProberError.None Then Return iError

                    End Select

                    sCmd = "PL1 OSS " + Chr(34)
                    sInfo = sInfo.PadRight(80)
                    sCmd = sCmd + sInfo + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError


                    Select Case msSerialNumber 'consts are strings

                        ' For that serial number, "MPC " and "MPD " are sent in place of the save,
                        ' and no reply is read.
                        Case constMicroSystemsEngPCI1 '599-01004
                            '----------------------------------------------------------------------------
                            ' 4) Set the current Suggested Encoder Correction Factors for both the main actuator and the vernier actuator.
                            ' These values should have been determined in a previous procedure.
                            '----------------------------------------------------------------------------
                            iError = SendSerialCommand("MPC ")
                            If iError <> ProberError.None Then Return iError
                            iError = SendSerialCommand("MPD ")
                            If iError <> ProberError.None Then Return iError
                        '----------------------------------------------------------------------------

                        Case Else

                            'Save Settings
                            ClearSerialReadBuffer()

                            ' All other Custom units save and wait up to 10 seconds for a one-byte
                            ' reply.
                            sCmd = "SAV 1 "
                            iError = SendSerialCommand(sCmd)
                            If iError <> ProberError.None Then Return iError
                            iError = RecieveSerialData(1, sData, 10000)
                            If iError <> ProberError.None Then Return iError

                    End Select



            End Select


            Return ProberError.None


        Catch ex As Exception
            gLastErrorInfo = "Set Calibration Settings Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function


    ''' <summary>
    ''' THP only; other types pass the passphrase and init checks, then return None without sending
    ''' anything. The target location comes from the slot, head, position and axis indexes, and the
    ''' text is padded to 200 characters. The save is included in the same command.
    ''' </summary>
    Public Function SetCalibrationPointOffsets(ByVal sSecure As String, ByVal iSlot As Integer, ByVal iHead As Integer, ByVal iPos As Integer, ByVal iXY As Integer, ByVal sInfo As String) As ProberError


        Dim iError As ProberError
        Dim sData As String = ""
        Dim sCmd As String
        Dim iPosition As Integer

        Try

            If sSecure <> "MFGRV1" Then Return ProberError.Calibration

            If gbInit = False Then Return ProberError.NotInit

            ' Positions again based on Configuration...
            'X (Default):              0
            '  Head = 0 (1st)
            '  Slot = 0 (1st)
            '    Pos = 0 (Short), 1 (Long)
            'X2 (default after main)   MS + 8
            '  Head = 0 (1st)
            '  Slot = 0 (1st)
            '    Pos = 0 (Short), 1 (Long)
            'X (Daughter):             MS + 16
            '  Head = 0 (1st), 1 (2nd)
            '  Slot = 0 (1st), 1 (2nd)
            '    Pos = 0 (Short), 1 (Long)
            'X2 (Daughter)            MS + 16 + 8
            '  Head = 0 (1st), 1 (2nd)
            '  Slot = 0 (1st), 1 (2nd)
            '    Pos = 0 (Short), 1 (Long)

            Select Case ptProber

                Case ProberType.ProberTHP
                    '  Head = 0 (1st), 1 (2nd)
                    '  Slot = 0 (1st), 1 (2nd)
                    '    Pos = 0 (Short), 1 (Long)
                    iPosition = iSlot * 16 + iHead * 8 + iPos * 2 + iXY + 10
                    sCmd = "PL" + iPosition.ToString + " OSS" + Chr(34)
                    sInfo = sInfo.PadRight(200)
                    sCmd = sCmd + sInfo + Chr(34)
                    ' Adding ". SAV1 " to the same command saves right after the write, so only
                    ' one acknowledge byte is read.
                    sCmd = sCmd + ". SAV1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Recieve data
                    iError = RecieveSerialData(1, sData, 10000)
                    If iError <> ProberError.None Then Return iError

                Case Else
                    'Null
            End Select

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Calibration Point Offsets Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' THP only. Selects the controller given by iController, writes sInfo padded to 240 characters
    ''' to location iLocation and saves in the same command. It then always reselects controller
    ''' "0", whether the send or the read failed. For example, iController 1 and iLocation 7 send
    ''' "PL7 OSS" followed by the quoted block and ". SAV1 " to X2.
    ''' </summary>
    Public Function SetCalibrationLocation(ByVal sSecure As String, ByVal iController As Integer, ByVal iLocation As Integer, ByVal sInfo As String) As ProberError


        Dim iError As ProberError
        Dim sData As String = ""
        Dim sCmd As String

        Try

            If sSecure <> "MFGRV1" Then Return ProberError.Calibration

            If gbInit = False Then Return ProberError.NotInit


            Select Case ptProber

                Case ProberType.ProberTHP 'THP

                    'Set Motor Controller to X (Z) with command
                    ' System Controller...
                    iError = SetMotorController(iController.ToString)
                    ' If the switch itself fails, no switch back is tried.
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL" + iLocation.ToString + " OSS" + Chr(34)
                    sInfo = sInfo.PadRight(240)
                    sCmd = sCmd + sInfo + Chr(34)
                    sCmd = sCmd + ". SAV1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then SetMotorController("0") : Return iError

                    'Recieve data
                    iError = RecieveSerialData(1, sData, 10000)
                    ' Reselects the system controller before the read result is checked, so it
                    ' runs on success and on failure.
                    SetMotorController("0")
                    If iError <> ProberError.None Then Return iError

                Case Else
                    'Null
            End Select

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Calibration Point Offsets Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' THP counterpart of SetCalibrationLocation. It selects iController, sends "PX" with the
    ''' location number and a quote, and reads the reply into sInfo. It then reselects controller
    ''' "0" on every path after a successful switch.
    ''' </summary>
    Public Function GetCalibrationLocation(ByVal sSecure As String, ByVal iController As Integer, ByVal iLocation As Integer, ByRef sInfo As String) As ProberError


        Dim iError As ProberError
        Dim sCmd As String

        Try

            If sSecure <> "MFGRV1" Then Return ProberError.Calibration

            If gbInit = False Then Return ProberError.NotInit


            Select Case ptProber

                Case ProberType.ProberTHP 'THP

                    ' Clearing sInfo first means that on an early failure the caller gets an empty
                    ' string, not its old value.
                    sInfo = ""
                    'Set Motor Controller to X (Z) with command
                    ' System Controller...
                    iError = SetMotorController(iController.ToString)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PX" + iLocation.ToString + Chr(34)
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then SetMotorController("0") : Return iError

                    'Recieve data
                    iError = RecieveSerialData(-1, sInfo, 10000)
                    SetMotorController("0")
                    If iError <> ProberError.None Then Return iError

                Case Else
                    'Null
            End Select

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Calibration Point Offsets Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function


    ''' <summary>
    ''' THP only. Writes the X, Y, X2 and Y2 crosshair strings to locations 2, 3, 4 and 5 on the
    ''' system controller, each padded to 120 characters. It then saves all four with a single "SAV
    ''' 1 " and one acknowledge byte. A failure partway through leaves the earlier locations written
    ''' but unsaved.
    ''' </summary>
    Public Function SetCalibrationCrosshairs(ByVal sSecure As String, ByVal sXCrosshairs As String, ByVal sYCrosshairs As String, ByVal sX2Crosshairs As String, ByVal sY2Crosshairs As String) As ProberError

        Dim iError As ProberError
        Dim sData As String = ""
        Dim sCmd As String

        Try

            If sSecure <> "MFGRV1" Then Return ProberError.Calibration

            If gbInit = False Then Return ProberError.NotInit

            Select Case ptProber

                Case ProberType.ProberTHP
                    ' the Infomation block is associated with a system, not a motor controller
                    ' so need to switch to the motor controller associated with the system.
                    ' For the THP Prober System this is the System Controller...

                    'Set Motor Controller to X (Z) with command
                    ' System Controller...
                    iError = SetMotorController("0")
                    If iError <> ProberError.None Then Return iError


                    sCmd = "PL2 OSS " + Chr(34)
                    sXCrosshairs = sXCrosshairs.PadRight(120)
                    sCmd = sCmd + sXCrosshairs + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL3 OSS " + Chr(34)
                    ' sXCrosshairs serves as a scratch buffer for each padded value. The
                    ' parameters are ByVal, so the caller's strings are not changed.
                    sXCrosshairs = sYCrosshairs.PadRight(120)
                    sCmd = sCmd + sXCrosshairs + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL4 OSS " + Chr(34)
                    sXCrosshairs = sX2Crosshairs.PadRight(120)
                    sCmd = sCmd + sXCrosshairs + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    sCmd = "PL5 OSS " + Chr(34)
                    sXCrosshairs = sY2Crosshairs.PadRight(120)
                    sCmd = sCmd + sXCrosshairs + Chr(34)
                    sCmd = sCmd + " ."
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Save Settings
                    ClearSerialReadBuffer()

                    sCmd = "SAV 1 "
                    iError = SendSerialCommand(sCmd)
                    If iError <> ProberError.None Then Return iError

                    'Recieve data
                    iError = RecieveSerialData(1, sData, 10000)
                    If iError <> ProberError.None Then Return iError


                ' Non-THP types return None without writing anything.
                Case Else
                    'Null
            End Select


            Return ProberError.None


        Catch ex As Exception
            gLastErrorInfo = "Set Calibration Crosshairs Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try


    End Function


    ''' <summary>
    ''' Every listed type returns the same msSerialNumber field. An unlisted type gets the text
    ''' "Invalid Prober Type", and any exception gives "".
    ''' </summary>
    Public Function GetSerialNumber() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP ProberTHP
                    Return msSerialNumber 'NEW returning Main Serial Number, not system

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return msSerialNumber

                Case Else
                    'Null
                    Return "Invalid Prober Type"

            End Select

        Catch
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' THP returns the system and X2 values joined by "|", for example "1.000100|0.999900". The
    ''' other listed types return one six-decimal value. An unlisted type, including None, gets
    ''' "Invalid Prober Type".
    ''' </summary>
    Public Function GetEncoderXCorrection() As String

        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(mdEncoderXCorrection, "0.000000") + "|" + Format(mdEncoderX2Correction, "0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(mdEncoderXCorrection, "0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    Public Function GetEncoderYCorrection() As String

        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(mdEncoderYCorrection, "0.000000") + "|" + Format(mdEncoderY2Correction, "0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(mdEncoderYCorrection, "0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    Public Function GetEncoderZCorrection() As String

        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(mdEncoderZCorrection, "0.000000") + "|" + Format(mdEncoderZ2Correction, "0.000000")

                ' Unlike the X and Y getters, None is listed here and returns "", as do the
                ' single-controller types, which have no Z value to report.
                Case ProberType.None, ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return ""

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Reports the reciprocal of each stored factor with six decimals, for example a factor of 0.5
    ''' gives "2.000000". THP joins its system and X2 values with "|". The same pattern is used by
    ''' all the resolution getters below.
    ''' </summary>
    Public Function GetShortXResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdXShortResolutionFactor, "###0.000000") + "|" + Format(1 / mdX2ShortResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdXShortResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    Public Function GetShortYResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdYShortResolutionFactor, "###0.000000") + "|" + Format(1 / mdY2ShortResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdYShortResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    Public Function GetLongXResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdXLongResolutionFactor, "###0.000000") + "|" + Format(1 / mdX2LongResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdXLongResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function

    Public Function GetCorrectionXResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdXCorrectionResolutionFactor, "###0.000000") + "|" + Format(1 / mdX2CorrectionResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdXCorrectionResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    Public Function GetLongYResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdYLongResolutionFactor, "###0.000000") + "|" + Format(1 / mdY2LongResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdYLongResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function
    Public Function GetCorrectionYResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdYCorrectionResolutionFactor, "###0.000000") + "|" + Format(1 / mdY2CorrectionResolutionFactor, "###0.000000")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(1 / mdYCorrectionResolutionFactor, "###0.000000")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Only THP reports Z resolution, as a "|"-joined pair of reciprocals. None and the
    ''' single-controller types get "".
    ''' </summary>
    Public Function GetZResolutionFactor() As String


        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(1 / mdZResolutionFactor, "###0.000000") + "|" + Format(1 / mdZ2ResolutionFactor, "###0.000000")

                Case ProberType.None, ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return ""

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Home move-back distances are formatted to one decimal, so 12.34 becomes "12.3". THP again
    ''' joins the system and X2 values with "|".
    ''' </summary>
    Public Function GetHomeX() As String

        Try
            Select Case ptProber

                Case ProberType.ProberTHP 'THP
                    Return Format(mdXHomeMoveBackMicrons, "0.0") + "|" + Format(mdX2HomeMoveBackMicrons, "0.0")

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(mdXHomeMoveBackMicrons, "0.0")

                Case Else
                    'Null
                    Return "Invalid Prober Type"
            End Select

        Catch
            Return ""

        End Try

    End Function


End Class
