' Reads calibration data from the prober's motion controller over the serial link, lets callers
' adjust correction-step counts, and writes a fixed startup program to controller location 0.
' GetCalibrationSettings branches on ptProber. The Access-family types read one PX1 reply. THP
' reads XY values, a PX10–PX39 head-tilt table and Z values, switching between two motor
' controllers with SetMotorController. Parsed values land in shared fields: GetHomeY and GetHomeZ
' read the home move-back fields, so they report real values only after a successful calibration
' read. The two private SetProgramlocation0 routines each send a fixed command script, stop at the
' first failed send and finish with Reset.
Imports System.Math
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports DorrovelSerial

Partial Public Class Prober


    ''' <summary>
    ''' The largest single rotation or satellite correction step, as mcMaxCorrectionXY and
    ''' mcMaxCorrectionZ are for XY and Z.
    ''' </summary>
    Private Const mcMaxCorrectionRS As Double = 10.0



    ''' <summary>
    ''' Builds the Y home move-back text from the fields GetCalibrationSettings fills. THP reports
    ''' both Y axes joined by "|"; the single-axis types report one value.
    ''' </summary>
    Public Function GetHomeY() As String
        Try
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' The Y fields hold negated controller values, so replies 250 and 300 come out
                    ' as "-250.0|-300.0" with one decimal each.
                    Return Format(mdYHomeMoveBackMicrons, "0.0") & "|" & Format(mdY2HomeMoveBackMicrons, "0.0")
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(mdYHomeMoveBackMicrons, "0.0")
                Case Else
                    ' An unknown ptProber returns this readable text, not an error code, so
                    ' callers have to compare strings to detect it.
                    Return "Invalid Prober Type"
            End Select
        Catch
            ' A failed format returns an empty string, which callers can tell apart from the
            ' "Invalid Prober Type" text.
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Same shape as GetHomeY, but for Z. THP reports Z and Z2 joined by "|"; the single-axis types
    ''' report Z only.
    ''' </summary>
    Public Function GetHomeZ() As String
        Try
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' Z values are stored without negation, so a controller reply of 120 is
                    ' reported as "120.0".
                    Return Format(mdZHomeMoveBackMicrons, "0.0") & "|" & Format(mdZ2HomeMoveBackMicrons, "0.0")
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    Return Format(mdZHomeMoveBackMicrons, "0.0")
                Case Else
                    Return "Invalid Prober Type"
            End Select
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Each argument has its own rule for "leave unchanged". XY and RS stay as they are only when
    ''' passed -1. Z stays unless the value is above 0. Nothing here checks the values against a
    ''' maximum such as mcMaxCorrectionRS.
    ''' </summary>
    Public Function SetCorrectionSteps(ByVal iXYCorrections As Integer, Optional ByVal iRSCorrections As Integer = 0, Optional ByVal iZCorrections As Integer = 0) As ProberError


        Try

            If iXYCorrections <> -1 Then
                Me.miXYCorrections = iXYCorrections
            End If


            ' Zero or negative Z counts are ignored, so the default of 0 keeps the current
            ' miZCorrections.
            If iZCorrections > 0 Then
                Me.miZCorrections = iZCorrections
            End If

            ' The RS default is 0, not -1. A call such as SetCorrectionSteps(5) therefore sets
            ' miXYCorrections to 5 and also resets miRSCorrections to 0.
            If iRSCorrections <> -1 Then
                Me.miRSCorrections = iRSCorrections
            End If

            Return ProberError.None

        Catch ex As Exception
            Me.gLastErrorInfo = "Set Correction Steps Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Fills the encoder, resolution, home move-back and serial-number fields from controller
    ''' replies, then checks the serial-number prefix. It returns NotInit before any traffic and
    ''' Calibration for bad or blank data. A failed send or receive gives Calibration on the Access
    ''' branch but passes the error through on the THP branch. Any exception gives SoftwareError.
    ''' </summary>
    Public Function GetCalibrationSettings() As ProberError

        Dim Items() As String
        Dim iItem As Integer, iLocation As Integer, iSlot As Integer, iHead As Integer, iPos As Integer, iXY As Integer
        Dim rError As ProberError
        Dim sItem As String
        Dim sCommand As String
        Dim sResult As String = ""

        Try

            ' The serial link is only used after initialisation has set gbInit, so no commands go
            ' out before that.
            If Me.gbInit = False Then
                Return ProberError.NotInit
            End If

            Select Case Me.ptProber

                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    'Call PX1 to get conversion factors
                    ClearSerialReadBuffer()
                    ' The read buffer is cleared first, so the reply parsed below belongs to this
                    ' PX1 command and not to earlier traffic.
                    rError = SendSerialCommand("PX1 ")
                    If rError <> ProberError.None Then
                        Return ProberError.Calibration
                    End If

                    rError = RecieveSerialData(80, sResult, 2000)
                    ' Only Timeout and Read get a single resend. Other receive errors, or a second
                    ' failure, fall through to the Else branch and return Calibration.
                    If rError = ProberError.Timeout Or rError = ProberError.Read Then
                        'try resend
                        ClearSerialReadBuffer()
                        rError = SendSerialCommand("PX1 ")
                        If rError <> ProberError.None Then
                            Return ProberError.Calibration
                        End If

                        rError = RecieveSerialData(80, sResult, 2000)
                    End If

                    ' Items are taken in reply order. A reply with more than ten items ignores the
                    ' extra ones, and a shorter reply leaves the remaining fields at their earlier
                    ' values.
                    If rError = ProberError.None Then
                        Items = sResult.Split(","c)
                        iItem = 0
                        For Each sItem In Items
                            ' Any empty item stops the parse, including one produced by a trailing
                            ' comma, and fields already set by earlier items stay set.
                            If sItem = "" Then
                                Return ProberError.Calibration
                            End If
                            Select Case iItem
                                Case 0 'Serial Number
                                    Me.msSerialNumber = sItem
                                Case 1 'Encoder X correction
                                    ' Val reads the leading number, so a reply of "123" gives an
                                    ' encoder correction of 0.00123. Non-numeric text gives 0.
                                    Me.mdEncoderXCorrection = Val(sItem) * 0.00001
                                Case 2 'Encoder Y Correction
                                    Me.mdEncoderYCorrection = Val(sItem) * 0.00001
                                Case 3 'X Short Resolution
                                    ' The short factor is the reciprocal of 10 plus the reply in
                                    ' units of 0.0001. For example, "5000" gives 1/(10+0.5) ≈
                                    ' 0.0952.
                                    Me.mdXShortResolutionFactor = 1 / (10 + (Val(sItem) * 0.0001))
                                Case 4 'Y Short Resolution
                                    Me.mdYShortResolutionFactor = 1 / (10 + (Val(sItem) * 0.0001))
                                Case 5 'X Long Resolution
                                    ' Long factors use a base of 50 instead of 10, so "5000" gives
                                    ' 1/50.5 ≈ 0.0198.
                                    Me.mdXLongResolutionFactor = 1 / (50 + (Val(sItem) * 0.0001))
                                Case 6 'Y Long Resolution
                                    Me.mdYLongResolutionFactor = 1 / (50 + (Val(sItem) * 0.0001))
                                Case 7 'X Home Move Back Steps-microns
                                    ' X and Y move-back values are stored negated, so a reply of
                                    ' 250 is held as -250. GetHomeY reports Y with that sign.
                                    Me.mdXHomeMoveBackMicrons = -(Val(sItem))
                                Case 8 'Y Home Move Back Steps-microns
                                    Me.mdYHomeMoveBackMicrons = -(Val(sItem))
                                Case 9 'Z Home Move Back Steps-microns
                                    ' Z keeps the controller's sign, unlike X and Y.
                                    Me.mdZHomeMoveBackMicrons = (Val(sItem))
                            End Select

                            iItem = iItem + 1
                        Next sItem
                    Else
                        Return ProberError.Calibration
                    End If

                Case ProberType.ProberTHP
                    'Call PX1 to get conversion factors
                    ClearSerialReadBuffer()

                    ' Controller "0" is selected before the XY PX1 request. The Z values are read
                    ' later from controller "1".
                    rError = Me.SetMotorController("0")
                    If rError <> ProberError.None Then
                        Return rError
                    End If

                    rError = SendSerialCommand("PX1 ")
                    If rError <> ProberError.None Then
                        Return rError
                    End If

                    rError = RecieveSerialData(120, sResult, 2000)
                    If rError = ProberError.None Then
                        Items = sResult.Split(","c)
                        iItem = 0
                        For Each sItem In Items
                            If sItem = "" Then
                                ' The failing item index and the whole raw reply are kept in
                                ' gLastErrorInfo so a bad reply can be inspected after the
                                ' Calibration error.
                                Me.gLastErrorInfo = "XY Calibration Value Blank " & iItem.ToString & " [" & sResult & "]"
                                Return ProberError.Calibration
                            End If
                            Select Case iItem
                                Case 0 'Serial Number
                                    Me.msSerialNumber = sItem
                                Case 1 'Encoder X correction
                                    ' THP encoder values use a scale of 0.000001, ten times finer
                                    ' than the Access branch, so "123" gives 0.000123.
                                    Me.mdEncoderXCorrection = Val(sItem) * 0.000001
                                Case 2 'Encoder Y Correction
                                    Me.mdEncoderYCorrection = Val(sItem) * 0.000001
                                Case 3 'Encoder X2 correction
                                    Me.mdEncoderX2Correction = Val(sItem) * 0.000001
                                Case 4 'Encoder Y2 Correction
                                    Me.mdEncoderY2Correction = Val(sItem) * 0.000001
                                Case 5 'X Short and Long Resolution
                                    ' On THP one reply value sets both the short and the long
                                    ' factor, with a base of 100. For example, "5000" gives
                                    ' 1/100.5 ≈ 0.00995 for each.
                                    Me.mdXShortResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                    Me.mdXLongResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                Case 6 'Y Short and Long Resolution
                                    Me.mdYShortResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                    Me.mdYLongResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                Case 7 'X2 Short and Long Resolution
                                    Me.mdX2ShortResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                    Me.mdX2LongResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                Case 8 'Y2 Short and Long Resolution
                                    Me.mdY2ShortResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                    Me.mdY2LongResolutionFactor = 1 / (100 + (Val(sItem) * 0.0001))
                                Case 9 'X Fine Resolution
                                    ' Fine-resolution factors use a base of 0.4, so "5000" gives
                                    ' 1/(0.4+0.5) ≈ 1.111 and "0" gives 2.5.
                                    Me.mdXCorrectionResolutionFactor = 1 / (0.4 + (Val(sItem) * 0.0001))
                                Case 10 'Y Fine Resolution
                                    Me.mdYCorrectionResolutionFactor = 1 / (0.4 + (Val(sItem) * 0.0001))
                                Case 11 'X2 Fine Resolution
                                    Me.mdX2CorrectionResolutionFactor = 1 / (0.4 + (Val(sItem) * 0.0001))
                                Case 12 'Y2 Fine Resolution
                                    Me.mdY2CorrectionResolutionFactor = 1 / (0.4 + (Val(sItem) * 0.0001))
                                Case 13 'X Home Move Back Steps-microns
                                    ' The same sign rule as the Access branch applies here: X, Y,
                                    ' X2 and Y2 move-backs are stored negated.
                                    Me.mdXHomeMoveBackMicrons = -(Val(sItem))
                                Case 14 'Y Home Move Back Steps-microns
                                    Me.mdYHomeMoveBackMicrons = -(Val(sItem))
                                Case 15 'X2 Home Move Back Steps-microns
                                    Me.mdX2HomeMoveBackMicrons = -(Val(sItem))
                                Case 16 'Y2 Home Move Back Steps-microns
                                    Me.mdY2HomeMoveBackMicrons = -(Val(sItem))
                            End Select

                            iItem = iItem + 1
                        Next sItem
                    Else
                        Return rError
                    End If

                    'call PX10 to get head tilt calibration
                    sCommand = "PX10 "
                    ' The reply to this first PX10 only decides whether the head-tilt table is
                    ' read at all. Its data is not parsed.
                    rError = SendSerialCommand(sCommand)
                    If rError <> ProberError.None Then
                        Return rError
                    End If

                    rError = RecieveSerialData(200, sResult, 2000)
                    ' If this receive fails, the whole miaDHPositionOffsets table keeps its
                    ' earlier contents and the method goes on to the Z read without reporting an
                    ' error.
                    If rError = ProberError.None Then
                        For iSlot = 0 To 1
                            For iHead = 0 To 1
                                For iPos = 0 To 2
                                    For iXY = 0 To 1
                                        ' Location of one head-tilt table, as in
                                        ' SetCalibrationPointOffsets: iSlot, iHead, iPos and iXY
                                        ' count in steps of 16, 8, 2 and 1, plus 10. iPos*2+iXY
                                        ' stops at 5, so PX16, PX17, PX24, PX25, PX32 and PX33 are
                                        ' never sent, and numbers run from PX10 to PX39. Example:
                                        ' iSlot=1, iHead=0, iPos=2, iXY=1 gives 16+0+4+1+10 = 31,
                                        ' sent as "PX31 ".
                                        ' The first pass, all zeros, sends PX10 again.
                                        iLocation = iSlot * 16 + iHead * 8 + iPos * 2 + iXY + 10
                                        sCommand = "PX" & iLocation.ToString & " "
                                        rError = SendSerialCommand(sCommand)
                                        If rError <> ProberError.None Then
                                            Return rError
                                        End If
                                        rError = RecieveSerialData(200, sResult, 2000)
                                        ' The receive status inside the loop is not checked. A
                                        ' location's rows are written whenever sResult holds text,
                                        ' and a failed send still ends the method.
                                        If sResult <> "" Then

                                            Items = sResult.Split(","c)
                                            iItem = 0

                                            For Each sItem In Items
                                                ' Items fill rows six wide: item iItem goes to row
                                                ' iItem \ 6, column iItem Mod 6, so item 13 lands in
                                                ' row 2, column 1. Blank or non-numeric items become
                                                ' 0 through Val instead of aborting as in the PX1
                                                ' parsing. An index beyond the array's bounds
                                                ' raises, and the catch returns SoftwareError.
                                                Me.miaDHPositionOffsets(iSlot, iHead, iPos, iItem \ 6, iItem Mod 6, iXY) = CInt(Val(sItem))

                                                iItem = iItem + 1
                                            Next sItem

                                        End If
                                    Next
                                Next
                            Next
                        Next

                    End If

                    ' Both buffers are cleared before switching to controller "1", so leftover XY
                    ' or table traffic does not mix with the Z reply.
                    ClearSerialReadBuffer()
                    ClearSerialWriteBuffer()

                    ' The Z calibration lives on controller "1". From here on, every failing exit
                    ' tries to switch back to "0" before returning.
                    rError = Me.SetMotorController("1")
                    If rError <> ProberError.None Then
                        Return rError
                    End If

                    rError = SendSerialCommand("PX1 ")
                    If rError <> ProberError.None Then
                        ' The restore call's own result is ignored, so the error returned is
                        ' always the one from the failed Z step.
                        Me.SetMotorController("0")
                        Return rError
                    End If

                    rError = RecieveSerialData(120, sResult, 2000)

                    If rError <> ProberError.None Then
                        Me.SetMotorController("0")
                        Return rError
                    End If


                    ' Z items follow the same blank-item and Val rules as the XY reply, but index
                    ' 0 is the Z encoder correction because this reply carries no serial number.
                    If rError = ProberError.None Then
                        Items = sResult.Split(","c)
                        iItem = 0
                        For Each sItem In Items
                            If sItem = "" Then
                                Me.gLastErrorInfo = "Z Calibration Value Blank " & iItem.ToString & " [" & sResult & "]"
                                Me.SetMotorController("0")
                                Return ProberError.Calibration
                            End If
                            Select Case iItem
                                Case 0 'Encoder Z correction
                                    Me.mdEncoderZCorrection = Val(sItem) * 0.000001
                                Case 1 'Encoder Z2 Correction
                                    Me.mdEncoderZ2Correction = Val(sItem) * 0.000001
                                Case 2 'Z Resolution
                                    ' Z resolution uses a base of 25.4, so "5000" gives
                                    ' 1/(25.4+0.5) ≈ 0.0386.
                                    Me.mdZResolutionFactor = 1 / (25.4 + (Val(sItem) * 0.0001))
                                Case 3 'Z2 Resolution
                                    Me.mdZ2ResolutionFactor = 1 / (25.4 + (Val(sItem) * 0.0001))
                                Case 4 'Z Home Move Back Steps-microns
                                    ' As on the Access branch, Z and Z2 move-backs keep their
                                    ' sign.
                                    Me.mdZHomeMoveBackMicrons = (Val(sItem))
                                Case 5 'Z2 Home Move Back Steps-microns
                                    Me.mdZ2HomeMoveBackMicrons = (Val(sItem))
                            End Select

                            iItem = iItem + 1
                        Next sItem

                        ' A successful Z parse also switches back to controller "0", so the THP
                        ' branch always finishes on "0" when it reaches the prefix check.
                        Me.SetMotorController("0")
                    Else
                        Me.SetMotorController("0")
                        Return rError
                    End If

            End Select


            ' Whatever is still unread from either branch is dropped before the method returns.
            ClearSerialReadBuffer()

            Select Case Me.ptProber
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom, ProberType.ProberTHP
                    ' The first four characters of the serial number must match one of four
                    ' prefixes. A serial number shorter than four characters makes Substring
                    ' throw, and the catch turns that into SoftwareError instead of SerialNumber.
                    If Me.msSerialNumber.Substring(0, 4) <> Me.msSerialNumberPrefix And _
                    Me.msSerialNumber.Substring(0, 4) <> Me.msSerialNumberWithTrackerPrefix And _
                    Me.msSerialNumber.Substring(0, 4) <> Me.msSerialNumberAlternatePrefix And _
                    Me.msSerialNumber.Substring(0, 4) <> Me.msSerialNumberAlternate2Prefix Then
                        Return ProberError.SerialNumber
                    End If
            End Select

            Return ProberError.None

        Catch ex As Exception
            Me.gLastErrorInfo = "Get Calibration Settings Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function


    Private Function SetProgramlocation0THP() As ProberError

        Dim rError As ProberError
        Dim sResult As String = ""
        Try

            ' Every send is checked straight away, so a failure stops the script at that command
            ' and later commands are never sent.
            rError = SendSerialCommand("PL0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("E1 ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("EN ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("!IIO 2 %81 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 1 8 %FF ")
            If rError <> ProberError.None Then
                Return rError
            End If
            rError = SendSerialCommand("!OB 2 10 1 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("!OB 2 11 8 %FF ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 24 1 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 25 1 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 26 1 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("!OB 4 2 8 %FF ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("SR 10 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("RH %63 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' The first stage sets the motor rate to 3000 through SetMotorRate. The second stage
            ' uses 4000.
            rError = Me.SetMotorRate(3000)
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("RY ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("ANG1 ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("NCL ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("LM %B6D ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("LD 0 LD 1 LD 2 LD 3 WC ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("MPY 0 MPY 1 MPY 2 MPY 3 WC ")
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("EY ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand(". ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' The one-character receive that follows waits up to 10000, much longer than the 2000
            ' used for calibration replies. A timeout there ends the method before the second
            ' stage starts.
            rError = SendSerialCommand("SAV 1 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = RecieveSerialData(1, sResult, 10000)
            If rError <> ProberError.None Then
                Return rError
            End If

            ' From here on, most failing steps send "@0 " before returning. The result of that
            ' extra send is ignored and the original error is returned.
            rError = SendSerialCommand("@1 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("PL0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("E0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If


            rError = SendSerialCommand("EN ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If


            rError = SendSerialCommand("!IIO 2 %81 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            ' The second stage repeats the first stage's output-bit commands, but items 1 and 11
            ' are sent with 0 instead of %FF.
            rError = SendSerialCommand("!OB 2 1 8 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If
            rError = SendSerialCommand("!OB 2 10 1 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If


            rError = SendSerialCommand("!OB 2 11 8 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 24 1 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 25 1 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("!OB 2 26 1 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("!OB 4 2 8 %FF ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("RH %33 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = Me.SetMotorRate(4000)
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("RY ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("ANG1 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("NCL ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            ' This LM mask, %FF6, differs from the first stage's %B6D.
            rError = SendSerialCommand("LM %FF6 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("PX2 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand(". ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("PL2 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If


            rError = SendSerialCommand("LD 0 LD 1 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("MPY 0 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("MPY 1 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("D 500 ")
            If rError <> ProberError.None Then
                Return rError
            End If
            rError = SendSerialCommand("LE 0 WC LE 1 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If
            rError = SendSerialCommand("D 1000 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' The second stage brackets the LE and V2 commands with D 500 and D 1000 delays and
            ' runs V2 at 7000 and then at 300 for axes 0 and 1.
            rError = SendSerialCommand("V2 0 7000 1 7000 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("LD 0 LD 1 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("V2 0 300 1 300 WC ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If


            rError = SendSerialCommand("EY ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand(". ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            rError = SendSerialCommand("SAV 1 ")
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            ' This receive waits for the second stage's SAV 1 the same way the first stage did,
            ' with a 10000 limit.
            rError = RecieveSerialData(1, sResult, 10000)
            If rError <> ProberError.None Then
                SendSerialCommand("@0 ")
                Return rError
            End If

            ' "@0 " is sent only after both saves have replied, and Reset then runs on the
            ' controller that "@0 " selects.
            rError = SendSerialCommand("@0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' A failing Reset is returned as is, so a caller may get a Reset error even though
            ' both stages were saved.
            rError = Reset()
            If rError <> ProberError.None Then
                Return rError
            End If

            Return ProberError.None

        Catch ex As Exception
            ' Exceptions become SoftwareError, and the message is kept in gLastErrorInfo with the
            ' same prefix the Access version uses.
            Me.gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' The single-controller script. It has one stage, is bracketed by MUC/MUD at the start and
    ''' MPC/MPD at the end, and has no SAV or receive step. Like the THP version, it stops at the
    ''' first failed send and finishes with Reset.
    ''' </summary>
    Private Function SetProgramlocation0Access() As ProberError

        Dim rError As ProberError

        Try

            rError = SendSerialCommand("MUC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("MUD ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("PL0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("EN ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' This !IIO mask, %89, differs from the THP script's %81.
            rError = SendSerialCommand("!IIO 2 %89 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("RY ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' The rate is set to 1200 early in the script and raised to 5000 later through
            ' SetMotorRate.
            rError = Me.SetMotorRate(1200)
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("RH %33 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("D 500 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("MPY 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("LE 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' This single !OB command writes 0 to four bits starting at 5. The THP script uses
            ' eight-bit writes instead.
            rError = SendSerialCommand("!OB 2 5 4 0 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' V1 runs at 300, then LD 0 WC follows, and V1 then runs at 50.
            rError = SendSerialCommand("V1 0 300 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("LD 0 WC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("V1 0 50 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("LY ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = Me.SetMotorRate(5000)
            If rError <> ProberError.None Then
                Return rError
            End If


            rError = SendSerialCommand("ANG1 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' V2 here takes pairs 3 1 and 2 1, unlike the THP script's axis-speed pairs.
            rError = SendSerialCommand("V2 3 1 2 1 ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("EY ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand(". ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("MPC ")
            If rError <> ProberError.None Then
                Return rError
            End If

            rError = SendSerialCommand("MPD ")
            If rError <> ProberError.None Then
                Return rError
            End If

            ' Reset runs only after MPC and MPD have both been sent successfully, and its result
            ' is the method's final result.
            rError = Reset()
            If rError <> ProberError.None Then
                Return rError
            End If

            Return ProberError.None

        Catch ex As Exception
            ' Uses the same error text prefix as the THP version, so gLastErrorInfo does not show
            ' which prober-type script failed.
            Me.gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function


End Class
