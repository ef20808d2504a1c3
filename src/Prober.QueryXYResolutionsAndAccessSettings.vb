Imports System.Threading
Imports System.Runtime.InteropServices
Imports DorrovelSerial.Serial

Partial Public Class Prober

#Region "Functions and Subroutines"
    '==============================================================================
    ' Functions and Subroutines
    '==============================================================================
#Region "Main Prober Functions"

#Region "QueryXY"
    ''' <summary>
    ''' Each axis is read with one automatic retry. If the retry also fails, that axis is set to 0
    ''' and the serial error is returned. X is written before Y is queried, so a Y failure can leave
    ''' dXLocation updated and dYLocation zeroed or unchanged. Both outputs are in microns, rounded
    ''' to 10.
    ''' </summary>
    Public Function QueryXY(ByRef dXLocation As Double, ByRef dYLocation As Double, Optional ByVal bUseCorrectionDelay As Boolean = False) As ProberError
        '==============================================================================================
        '   Purpose:    Gets the current stage position in microns.  Code is from THP.
        '       All the querys for the stage axes and their supporting functions are the same.
        '   Inputs:     bUseCorrectionDelay - If true then delay between querys is optimized
        '                           for correction.  If false delay is optimized for manual moves.
        '   Outputs:    dXLocation - Stores the current X stage location in microns.
        '               dYLocation - Stores the current Y stage location in microns.
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================
        Dim iNumBytes As Integer
        Dim infoString As String = ""
        Dim doneChar As String = ""
        Dim tmpRet As ProberError

        Try
            'See if we are initialized
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            'This is done twice for the first data fromt he prober.  We found that since
            ' the serial functions were improved, the first data coming from the prober
            ' sometimes doesn't have the last character from the last read.  We are reading
            ' it again to clean the first one.

            'Cause a delay before we query again so the prober has time to respond
            If bUseCorrectionDelay = True Then
                'Factory query resolution
                If miCorrectQueryDelay > 0 Then
                    ' Thread.Sleep takes milliseconds. The settings routines use 25 ms for
                    ' correction queries and 50 ms for manual ones. A value of 0 or less skips the
                    ' wait.
                    Thread.Sleep(miCorrectQueryDelay)
                End If
            Else
                'User query resolution
                If miQueryDelay > 0 Then
                    Thread.Sleep(miQueryDelay)
                End If
            End If

            'Clear read buffer
            ClearSerialReadBuffer()

            'Send query position command
            Select Case ptProber
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    ' All the settings routines shown use X motor 2 and Y motor 3.
                    tmpRet = SendSerialCommand("!QE " & miXMotor & " WC")
                Case Else

            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If

            'Read data
            iNumBytes = 6
            ' Six characters are expected: the position as six hex digits. Any read error falls
            ' through to the retry branch below.
            tmpRet = RecieveSerialData(iNumBytes, infoString, 1000)


            'This is done twice for the first data fromt he prober.  We found that since
            ' the serial functions were improved, the first data coming from the prober
            ' sometimes doesn't have the last character from the last read.  We are reading
            ' it again to clean the first one.
            If tmpRet = ProberError.None Then
                ' A reply that is not valid hex makes the conversion throw. It is reported as
                ' QueryInvalid, with the raw text kept in gLastErrorInfo.
                Try
                    'Check Done Char
                    If Left(infoString, 1) = "~" Then
                        ' This extra one-byte read happens only when the first char is "~". A
                        ' serial failure here returns at once, without the retry used for the main
                        ' read.
                        tmpRet = RecieveSerialData(1, doneChar, 1000)
                        If tmpRet <> TaltaRio.Prober.ProberError.None Then
                            Return tmpRet
                        End If
                        If (infoString.Length >= 6) And (doneChar.Length >= 1) Then
                            ' The leading "~" is treated as a done char left over from an earlier
                            ' reply, which shifts the six-digit value by one. The extra byte
                            ' finishes it, so "~01A2F" plus "3" becomes "01A2F3". A reply under
                            ' six chars, or an empty extra read, returns QueryInvalid.
                            infoString = Right(infoString, 5) & Left(doneChar, 1)
                        Else
                            gLastErrorInfo = "X[" & infoString & "][" & doneChar & "]"
                            Return ProberError.QueryInvalid
                        End If
                    End If

                    'Retrieve location
                    dXLocation = CType("&H" & Right(infoString, 6), Double)
                Catch ex As Exception
                    gLastErrorInfo = "X[" & infoString & "][&H" & Right(infoString, 6) & "]"
                    Return ProberError.QueryInvalid
                End Try

                'Convert from possible unsigned value
                If dXLocation > 8388607 Then
                    ' The reply is a 24-bit two's complement count. Anything above 8388607
                    ' (&H7FFFFF) is negative and becomes value minus 16777216, so &HFFFFFE
                    ' (16777214) gives -2 and &H000005 stays 5.
                    dXLocation = -(16777215 - dXLocation + 1)
                End If
            Else
                'Clear read buffer
                ClearSerialReadBuffer()

                'Send query position command
                Select Case ptProber
                    Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                        ' Retry after a failed read: the buffer is cleared and the same X command
                        ' is sent again. There is only one retry.
                        tmpRet = SendSerialCommand("!QE " & miXMotor & " WC")
                    Case Else

                End Select
                If tmpRet <> TaltaRio.Prober.ProberError.None Then
                    Return tmpRet
                End If

                'Read data
                iNumBytes = 6
                tmpRet = RecieveSerialData(iNumBytes, infoString, 1000)
                If tmpRet = ProberError.None Then
                    Try
                        'Check Done Char
                        If Left(infoString, 1) = "~" Then
                            tmpRet = RecieveSerialData(1, doneChar, 1000)
                            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                                Return tmpRet
                            End If
                            If (infoString.Length >= 6) And (doneChar.Length >= 1) Then
                                infoString = Right(infoString, 5) & Left(doneChar, 1)
                            Else
                                gLastErrorInfo = "X[" & infoString & "][" & doneChar & "]"
                                Return ProberError.QueryInvalid
                            End If
                        End If

                        'Retrieve location
                        dXLocation = CType("&H" & Right(infoString, 6), Double)
                    Catch ex As Exception
                        gLastErrorInfo = "X2[" & infoString & "][&H" & Right(infoString, 6) & "]"
                        Return ProberError.QueryInvalid
                    End Try

                    'Convert from possible unsigned value
                    If dXLocation > 8388607 Then
                        dXLocation = -(16777215 - dXLocation + 1)
                    End If
                Else
                    'Bad data
                    dXLocation = 0
                    ' The second read also failed, so X is reported as 0 along with the serial
                    ' error.
                    Return tmpRet
                End If
            End If

            'Convert steps to microns
            dXLocation = StepsToMicrons(dXLocation * (1 + mdEncoderXCorrection), mdXYQueryResolutionFactor)

            'Clear read buffer
            ClearSerialReadBuffer()

            'Send query position command
            Select Case ptProber
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    ' At this point dXLocation already holds microns. Any return from here on
                    ' leaves that converted X value in the caller's variable.
                    tmpRet = SendSerialCommand("!QE " & miYMotor & " WC")
                Case Else

            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If


            'Read data
            iNumBytes = 6
            tmpRet = RecieveSerialData(iNumBytes, infoString, 1000)
            If tmpRet = ProberError.None Then
                Try
                    'Check Done Char
                    If Left(infoString, 1) = "~" Then
                        tmpRet = RecieveSerialData(1, doneChar, 1000)
                        If tmpRet <> TaltaRio.Prober.ProberError.None Then
                            Return tmpRet
                        End If
                        If (infoString.Length >= 6) And (doneChar.Length >= 1) Then
                            infoString = Right(infoString, 5) & Left(doneChar, 1)
                        Else
                            gLastErrorInfo = "X[" & infoString & "][" & doneChar & "]"
                            Return ProberError.QueryInvalid
                        End If
                    End If

                    'Retrieve location
                    dYLocation = CType("&H" & Right(infoString, 6), Double)
                Catch ex As Exception
                    gLastErrorInfo = "Y[" & infoString & "][&H" & Right(infoString, 6) & "]"
                    Return ProberError.QueryInvalid
                End Try
                'Convert from possible unsigned value
                If dYLocation > 8388607 Then
                    ' Same 24-bit sign conversion as for X.
                    dYLocation = -(16777215 - dYLocation + 1)
                End If
            Else
                'Clear read buffer
                ClearSerialReadBuffer()


                'Send query position command
                Select Case ptProber
                    Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                        tmpRet = SendSerialCommand("!QE " & miYMotor & " WC")
                    Case Else

                End Select
                If tmpRet <> TaltaRio.Prober.ProberError.None Then
                    Return tmpRet
                End If


                'Read data
                iNumBytes = 6
                tmpRet = RecieveSerialData(iNumBytes, infoString, 1000)
                If tmpRet = ProberError.None Then
                    Try
                        'Check Done Char
                        If Left(infoString, 1) = "~" Then
                            tmpRet = RecieveSerialData(1, doneChar, 1000)
                            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                                Return tmpRet
                            End If
                            If (infoString.Length >= 6) And (doneChar.Length >= 1) Then
                                infoString = Right(infoString, 5) & Left(doneChar, 1)
                            Else
                                gLastErrorInfo = "X[" & infoString & "][" & doneChar & "]"
                                Return ProberError.QueryInvalid
                            End If
                        End If

                        'Retrieve location
                        dYLocation = CType("&H" & Right(infoString, 6), Double)
                    Catch ex As Exception
                        gLastErrorInfo = "Y2[" & infoString & "][&H" & Right(infoString, 6) & "]"
                        Return ProberError.QueryInvalid
                    End Try
                    'Convert from possible unsigned value
                    If dYLocation > 8388607 Then
                        dYLocation = -(16777215 - dYLocation + 1)
                    End If
                Else
                    'Bad data
                    dYLocation = 0
                    ' The Y retry failed, so Y is reported as 0. X keeps the value converted
                    ' above.
                    Return tmpRet
                End If
            End If

            'Convert steps to microns
            dYLocation = StepsToMicrons(dYLocation * (1 + mdEncoderYCorrection), mdXYQueryResolutionFactor)
            ' Both positions have now gone through the encoder correction and the 0.1 query
            ' factor. One count is 10 microns, so 1234 counts report as 12340.
            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Query XY Error: " & ex.Message
            ' Any unexpected exception becomes SoftwareError, with its message in gLastErrorInfo.
            Return ProberError.SoftwareError
        End Try

    End Function
#End Region

#End Region
#Region "Supporting Prober Functions"

#Region "Initialize Stage Function"
    ''' <summary>
    ''' The Access family uses the stepper number from the settings (11 for X). ProberTHP uses fixed
    ''' numbers. For any other prober type, no command is sent.
    ''' </summary>
    Private Function SetXResolution(ByRef iResolution As Integer) As ProberError
        '==============================================================================================
        '   Purpose:    Sets the X resolution power.  Ramp generators enabled.
        '   Inputs:     iResolution - Value determines the resolution power used.
        '   Outputs:    None
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================
        Dim tmpRet As ProberError

        Try
            'See if we are initialized
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            'Set Resolution

            Select Case ptProber
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    ' With miXStepper 11 and the short resolution 9, this sends "OB 2 11 4 9 WC".
                    tmpRet = SendSerialCommand("OB 2 " & miXStepper & " 4 " & iResolution & " WC")

                Case ProberType.ProberTHP
                    tmpRet = SendSerialCommand("OB 2 24 1 " & iResolution & " WC")
            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set X Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Only ProberTHP has a command here. For every other type, no command is sent.
    ''' </summary>
    Private Function SetX2Resolution(ByRef iResolution As Integer) As ProberError
        '==============================================================================================
        '   Purpose:    Sets the X2 resolution power.  Ramp generators enabled.
        '   Inputs:     iResolution - Value determines the resolution power used.
        '   Outputs:    None
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================
        Dim tmpRet As ProberError

        Try
            'See if we are initialized
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            'Set Resolution
            Select Case ptProber
                Case ProberType.ProberTHP
                    tmpRet = SendSerialCommand("OB 2 26 1 " & iResolution & " WC")
            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set X2 Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    Private Function SetYResolution(ByRef iResolution As Integer) As ProberError
        '==============================================================================================
        '   Purpose:    Sets the Y resolution power.  Ramp generators enabled.
        '   Inputs:     iResolution - Value determines the resolution power used.
        '   Outputs:    None
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================
        Dim tmpRet As ProberError

        Try
            'See if we are initialized
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            'Set Resolution
            Select Case ptProber
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom
                    ' With miYStepper 15 and resolution 10, this sends "OB 2 15 4 10 WC".
                    tmpRet = SendSerialCommand("OB 2 " & miYStepper & " 4 " & iResolution & " WC")
                Case ProberType.ProberTHP
                    tmpRet = SendSerialCommand("OB 2 25 1 " & iResolution & " WC")
            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Y Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

    ''' <summary>
    ''' Only ProberTHP has a command here. For every other type, no command is sent.
    ''' </summary>
    Private Function SetY2Resolution(ByRef iResolution As Integer) As ProberError
        '==============================================================================================
        '   Purpose:    Sets the Y2 resolution power.  Ramp generators enabled.
        '   Inputs:     iResolution - Value determines the resolution power used.
        '   Outputs:    None
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================
        Dim tmpRet As ProberError

        Try
            'See if we are initialized
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            'Set Resolution
            Select Case ptProber
                Case ProberType.ProberTHP
                    tmpRet = SendSerialCommand("OB 2 10 1 " & iResolution & " WC")
            End Select
            If tmpRet <> TaltaRio.Prober.ProberError.None Then
                Return tmpRet
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Y2 Resolution Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function

#End Region

#Region "Prober Conversion Functions"

    ''' <summary>
    ''' The result is rounded to the nearest whole step, with halves going to even. With the 0.02
    ''' long factor, 15000 microns is 300 steps. With the 0.25 correction factor, 120 microns is 30
    ''' steps.
    ''' </summary>
    Private Function MicronsToSteps(ByVal dMicrons As Double, ByVal dResolutionFactor As Double) As Integer
        '==============================================================================================
        '   Purpose:    Converts microns to steps for a movement command.
        '   Inputs:     dMicrons - Value determines distance in microns to move.
        '               dResolutionFactor - steps per microns.
        '   Outputs:    Function result - Number of steps the stage will move.
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================

        Try
            Return CInt(dMicrons * dResolutionFactor)
        Catch
            ' Overflow beyond the Integer range, or a NaN product, returns 0 steps. Callers get
            ' the same result as for a zero-length move.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' dSteps is a Double, so the caller can apply an encoder correction before converting. With
    ''' bRound10 False, the result is rounded to the nearest whole micron instead of the nearest 10.
    ''' </summary>
    Private Function StepsToMicrons(ByVal dSteps As Double, ByVal dResolutionFactor As Double, Optional ByVal bRound10 As Boolean = True) As Double
        '==============================================================================================
        '   Purpose:    Converts steps to position in microns.
        '   Inputs:     dSteps - Value determines current stage position steps.
        '               dResolutionFactor - steps per microns.
        '   Outputs:    Function result - Number of microns from home.
        '   Assumptions: Instance has been initialized. Serial connection past chatter and functional.
        '               Stage is powered up. Done flag is set.
        '==============================================================================================

        Try
            Dim tmpRet As Double

            ' A zero factor, as in the rotation and satellite settings, gives Infinity or NaN. The
            ' Long conversion then throws, and the Catch returns 0 microns.
            tmpRet = dSteps / dResolutionFactor
            If bRound10 = True Then
                ' This rounds to the nearest 10 microns. CType to Long rounds halves to even: 12345
                ' becomes 1234.5, then 1234, then 12340; 12355 becomes 1235.5, then 1236, then 12360.
                tmpRet = CType(tmpRet / 10, Long) * 10
            Else
                tmpRet = CType(tmpRet, Long)
            End If

            Return tmpRet
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' This assigns every motion, conversion and limit field used by the query and conversion
    ''' routines. It must run before them, because a factor left at 0 makes conversions return 0.
    ''' </summary>
    Private Function AccessSettings() As ProberError
        '==============================================================================================
        '   Purpose:    Configures object to access prober.  Populates the the variables that
        '               are used in the specific prober functions.
        '   Inputs:     None
        '   Outputs:    None
        '   Assumptions: None
        '==============================================================================================
        Try

            'Access system parameters
            miQueryDelay = 50
            ' These are milliseconds, passed to Thread.Sleep in QueryXY. The correction delay is
            ' the shorter of the two.
            miCorrectQueryDelay = 25
            miRStepper = 11
            miSStepper = 15
            miXStepper = 11
            miYStepper = 15
            miZStepper = 5


            miXMotor = 2
            miYMotor = 3
            miZMotor = 0
            miRMotor = 0
            miSMotor = 0
            miREncoder = 0
            miSEncoder = 0

            miBaudRate = 9600
            ' This model uses the same prefix for all four serial number variants.
            msSerialNumberPrefix = "480-"
            msSerialNumberWithTrackerPrefix = "480-"
            msSerialNumberAlternatePrefix = "480-"
            msSerialNumberAlternate2Prefix = "480-"


            mdXYShortDistanceMicrons = 15000
            mdXYCorrectionDistanceMicrons = 120
            miXYCorrectionResolution = 10
            miXYShortResolution = 9
            miXYLongResolution = 0
            mdXCorrectionResolutionFactor = 0.25
            mdYCorrectionResolutionFactor = 0.25
            ' 15000 microns times this factor is 1499.97, which rounds to 1500 steps.
            mdXShortResolutionFactor = 0.0999980000399992
            mdXLongResolutionFactor = 0.02
            mdYShortResolutionFactor = 0.0999980000399992
            mdYLongResolutionFactor = 0.02
            ' 10160 microns times this factor is 50 steps.
            mdZResolutionFactor = 0.004921259842519685

            mdEncoderXCorrection = 0
            mdEncoderYCorrection = 0
            mdMaxXTravelMicrons = 419100

            mdMaxYTravelMicrons = 330200

            mdXHomeMoveBackMicrons = -14250
            mdYHomeMoveBackMicrons = -14370
            ' 400 times 25.4 is 10160 microns.
            mdZHomeMoveBackMicrons = 400 * 25.4

            mgiXYRate = 5000
            mgiZRate = 1200
            ' Z limits are negative while X and Y limits are positive. Any comparison against them
            ' has to follow that sign.
            mdMaxZTopTravelMicrons = -30162
            mdMaxZMiddleTravelMicrons = -55562
            mdMaxZBottomTravelMicrons = -68262
            mdMaxZBaseTravelMicrons = -68262

            ' 10 / 100 is 0.1, so one queried count converts to 10 microns.
            mdXYQueryResolutionFactor = 10 / 100

            mgiRotationRate = 0

            ' Rotation and satellite are not used on this model. Their factors are 0, so
            ' conversions with them return 0.
            mdMaxRotationTravelDegrees = 0
            mdMaxSatelliteTravelDegrees = 0
            mdRotationResolution = 0
            mdSatelliteResolution = 0
            mdRotationResolutionFactor = 0
            mdSatelliteResolutionFactor = 0

            mdEncoderRotationCorrection = 0
            mdEncoderSatelliteCorrection = 0

            'Set the dimensions
            mdXOffsetDefault = 30480
            ' 330200 / 2 / 65 is 2540 microns.
            mdYOffsetDefault = 330.200 * 1000 / 2 / 65

            mdXOffsetMinimum = 0
            mdXOffsetMaximum = 76200
            mdYOffsetMinimum = 0
            mdYOffsetMaximum = 76200
            mdZOffsetMinimum = 0
            ' The Z maximum is negative, so it is numerically below the minimum of 0.
            mdZOffsetMaximum = -31800

            mdXYMinimumSpacing = 0

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Access Settings Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

    ''' <summary>
    ''' Only the baud rate and the serial number prefixes differ from AccessSettings. All motion,
    ''' conversion and limit values are the same.
    ''' </summary>
    Private Function AccessUSBSettings() As ProberError
        '==============================================================================================
        '   Purpose:    Configures object to access prober.  Populates the the variables that
        '               are used in the specific prober functions.
        '               This version is for the USB version of the prober which goes 19200 baud.
        '   Inputs:     None
        '   Outputs:    None
        '   Assumptions: None
        '==============================================================================================
        Try

            'Access system parameters
            miQueryDelay = 50
            miCorrectQueryDelay = 25
            miRStepper = 11
            miSStepper = 15
            miXStepper = 11
            miYStepper = 15
            miZStepper = 5


            miXMotor = 2
            miYMotor = 3
            miZMotor = 0
            miRMotor = 0
            miSMotor = 0
            miREncoder = 0
            miSEncoder = 0

            ' 19200 baud, against 9600 in AccessSettings.
            miBaudRate = 19200
            msSerialNumberPrefix = "530-"
            msSerialNumberWithTrackerPrefix = "540-"
            msSerialNumberAlternatePrefix = "555-"
            msSerialNumberAlternate2Prefix = "660-"


            mdXYShortDistanceMicrons = 15000
            mdXYCorrectionDistanceMicrons = 120
            miXYCorrectionResolution = 10
            miXYShortResolution = 9
            miXYLongResolution = 0
            mdXCorrectionResolutionFactor = 0.25
            mdYCorrectionResolutionFactor = 0.25
            mdXShortResolutionFactor = 0.0999980000399992
            mdXLongResolutionFactor = 0.02
            mdYShortResolutionFactor = 0.0999980000399992
            mdYLongResolutionFactor = 0.02
            mdZResolutionFactor = 0.004921259842519685

            mdEncoderXCorrection = 0
            mdEncoderYCorrection = 0

            mdMaxXTravelMicrons = 419100
            mdMaxYTravelMicrons = 330200

            mdXHomeMoveBackMicrons = -14250
            mdYHomeMoveBackMicrons = -14370
            mdZHomeMoveBackMicrons = 400 * 25.4

            mgiXYRate = 5000
            mgiZRate = 1200
            mdMaxZTopTravelMicrons = -30162
            mdMaxZMiddleTravelMicrons = -55562
            mdMaxZBottomTravelMicrons = -68262
            mdMaxZBaseTravelMicrons = -68262

            mdXYQueryResolutionFactor = 10 / 100

            mgiRotationRate = 0

            mdMaxRotationTravelDegrees = 0
            mdMaxSatelliteTravelDegrees = 0
            mdRotationResolution = 0
            mdSatelliteResolution = 0
            mdRotationResolutionFactor = 0
            mdSatelliteResolutionFactor = 0

            mdEncoderRotationCorrection = 0
            mdEncoderSatelliteCorrection = 0

            'Set the dimensions
            mdXOffsetDefault = 30480
            mdYOffsetDefault = 330.200 * 1000 / 2 / 65

            mdXOffsetMinimum = 0
            mdXOffsetMaximum = 76200
            mdYOffsetMinimum = 0
            mdYOffsetMaximum = 76200
            mdZOffsetMinimum = 0
            mdZOffsetMaximum = -31800

            mdXYMinimumSpacing = 0

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Access USB Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function


    ''' <summary>
    ''' This differs from the USB settings in travel, home move-back, XY and Z rates, Z limits and
    ''' the Y offset minimum. mdXYMinimumSpacing is not assigned here, so it keeps any value set
    ''' earlier.
    ''' </summary>
    Private Function AccessII1PinSettings() As ProberError
        '==============================================================================================
        '   Purpose:    Configures object to access prober.  Populates the the variables that
        '               are used in the specific prober functions.
        '               This version is for the USB version of the prober which goes 19200 baud.
        '   Inputs:     None
        '   Outputs:    None
        '   Assumptions: None
        '==============================================================================================
        Try

            'Access system parameters
            miQueryDelay = 50
            miCorrectQueryDelay = 25
            miRStepper = 11
            miSStepper = 15
            miXStepper = 11
            miYStepper = 15
            miZStepper = 5


            miXMotor = 2
            miYMotor = 3
            miZMotor = 0
            miRMotor = 0
            miSMotor = 0
            miREncoder = 0
            miSEncoder = 0

            miBaudRate = 19200
            msSerialNumberPrefix = "520-"
            msSerialNumberWithTrackerPrefix = "550-"
            msSerialNumberAlternatePrefix = "690-"
            msSerialNumberAlternate2Prefix = "665-"


            mdXYShortDistanceMicrons = 15000
            mdXYCorrectionDistanceMicrons = 120
            miXYCorrectionResolution = 10
            miXYShortResolution = 9
            miXYLongResolution = 0
            mdXCorrectionResolutionFactor = 0.25
            mdYCorrectionResolutionFactor = 0.25
            mdXShortResolutionFactor = 0.0999980000399992
            mdXLongResolutionFactor = 0.02
            mdYShortResolutionFactor = 0.0999980000399992
            mdYLongResolutionFactor = 0.02
            mdZResolutionFactor = 0.004921259842519685

            mdEncoderXCorrection = 0
            mdEncoderYCorrection = 0

            ' 19500 times 25.4 is 495300 microns, and 22500 times 25.4 is 571500 microns.
            mdMaxXTravelMicrons = 19500 * 25.4
            mdMaxYTravelMicrons = 22500 * 25.4

            ' This gives -5080 microns for X and -3429 for Y.
            mdXHomeMoveBackMicrons = -200 * 25.4
            mdYHomeMoveBackMicrons = -135 * 25.4
            mdZHomeMoveBackMicrons = 400 * 25.4

            ' The rates are Short, so values must stay within 32767.
            mgiXYRate = 4000
            mgiZRate = 2000
            mdMaxZTopTravelMicrons = -18010
            mdMaxZMiddleTravelMicrons = -43200
            mdMaxZBottomTravelMicrons = -56410
            ' Unlike the other models, the base limit here is separate from the bottom limit.
            mdMaxZBaseTravelMicrons = -114760

            mdXYQueryResolutionFactor = 10 / 100

            mgiRotationRate = 0

            mdMaxRotationTravelDegrees = 0
            mdMaxSatelliteTravelDegrees = 0
            mdRotationResolution = 0
            mdSatelliteResolution = 0
            mdRotationResolutionFactor = 0
            mdSatelliteResolutionFactor = 0

            mdEncoderRotationCorrection = 0
            mdEncoderSatelliteCorrection = 0

            'Set the dimensions
            mdXOffsetDefault = 30480
            mdYOffsetDefault = 330.200 * 1000 / 2 / 65

            mdXOffsetMinimum = 0
            mdXOffsetMaximum = 76200
            ' This is the only shown model that allows a negative Y offset.
            mdYOffsetMinimum = -10000
            mdYOffsetMaximum = 76200
            mdZOffsetMinimum = 0
            mdZOffsetMaximum = -31800
            ' mdXYMinimumSpacing keeps its previous value, because this routine never sets it.
            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Access 2 Settings Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function

#End Region


#End Region

#End Region
End Class
