' Holds the prober's error, slot, port and type enumerations plus methods that store calibration
' and accuracy values, report camera pixel sizes, read a motor limit status and clear motor
' encoders. The settings methods only write class fields that other parts of Prober read later.
' GetLimitStatus and ClearEncoders talk to the hardware through SendSerialCommand,
' RecieveSerialData and SetMotorController, and stop at the first call that does not return
' ProberError.None. ClearEncoders also needs gbInit set and ptProber chosen, since the prober type
' decides which motors and controllers it touches.
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class Prober

    ''' <summary>
    ''' Result codes returned by the serial and calibration methods; None is 0 and each later member
    ''' counts up by one, so callers compare against ProberError.None rather than treating any
    ''' nonzero value specially.
    ''' </summary>
    Enum ProberError
        None = 0
        SoftwareError
        NotInit
        AlreadyInit
        InitFailure
        Timeout
        Reset
        PortUnavailable
        Calibration
        SerialNumber
        ClearRead
        ClearWrite
        InvalidParameter
        InvalidPositions
        QueryInvalid
        BeenReset
        PositionAccuracy
        Read
        Write
    End Enum
    ''' <summary>
    ''' Slot numbers run from 1 to 4, with None as 0 for no slot chosen.
    ''' </summary>
    Enum ProberSlot
        None = 0
        Top = 1
        Middle = 2
        Bottom = 3
        Base = 4
    End Enum
    ''' <summary>
    ''' Each member's value equals its COM port number, so COM3 converts to 3; None is 0.
    ''' </summary>
    Enum ProberPort
        None = 0
        COM1 = 1
        COM2 = 2
        COM3 = 3
        COM4 = 4
        COM5 = 5
        COM6 = 6
        COM7 = 7
        COM8 = 8
        COM9 = 9
        COM10 = 10
    End Enum
    ''' <summary>
    ''' The prober type chooses the branch taken in GetImagePixelSizes, EnabledProbes and
    ''' ClearEncoders.
    ''' </summary>
    Enum ProberType
        None = 0
        ProberAccess = 1
        ProberAccessUSB = 2
        ProberAccessII1Pin = 3
        ProberCustom = 4
        ProberTHP = 5
    End Enum

    ''' <summary>
    ''' Stores both accuracy values without any range check and always returns True.
    ''' </summary>
    Public Function SetAccuracy(ByVal iXYAccuracy As Integer, ByVal iZAccuracy As Integer) As Boolean
        mgiXYAccuracy = iXYAccuracy
        mgiZAccuracy = iZAccuracy

        Return True
    End Function
    ''' <summary>
    ''' Only a ProberTHP prober takes the two probe flags; for any other type nothing is stored and
    ''' the function falls through to the default return value of False.
    ''' </summary>
    Public Function EnabledProbes(ByVal bZ1Enabled As Boolean, ByVal bZ2Enabled As Boolean) As Boolean

        Select Case ptProber
            Case ProberType.ProberTHP
                gZ1Enabled = bZ1Enabled
                gZ2Enabled = bZ2Enabled
                Return True
        End Select

    End Function
    ''' <summary>
    ''' Reads one limit input for the given motor: the motor picks an input number, the I/O card is
    ''' set up, the input is queried, and four bytes are read back with a 1000 timeout.
    ''' </summary>
    Private Function GetLimitStatus(ByVal iMotor As Integer) As Boolean
        Dim iDirection As Integer
        Dim erReturn As ProberError
        Dim psData As String = ""
        Dim iNumBytesRead As Integer

        ' Only the X, Y, X2 and Y2 motors have a limit input here; any other motor number returns
        ' False before anything is sent.
        Select Case iMotor
            Case miXMotor
                iDirection = 12
            Case miYMotor
                iDirection = 15
            Case miX2Motor
                iDirection = 18
            Case miY2Motor
                iDirection = 21
            Case Else
                Return False
        End Select

        'Setup I/O Card 
        erReturn = SendSerialCommand("!IIO 2 %81 ")
        If erReturn <> ProberError.None Then
            Return False
        End If
        erReturn = SendSerialCommand("!IB 1 " & iDirection & " 1 ")
        If erReturn <> ProberError.None Then
            Return False
        End If

        ' Asks for exactly four bytes, which matches the four hex digits taken from the reply
        ' below.
        iNumBytesRead = 4
        erReturn = RecieveSerialData(iNumBytesRead, psData, 1000)

        ' If the receive fails, the function returns its default value of False. A reply of "0001"
        ' becomes &H0001, which is 1 and so True; "0000" gives False; text that is not hex throws
        ' inside CBool and is caught as False.
        If erReturn = ProberError.None Then
            Try
                GetLimitStatus = CBool("&H" & Right(psData, 4))
            Catch ex As System.Exception
                GetLimitStatus = False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Puts eight tab-separated pixel size values into sMeasurement for the known prober types, and
    ''' into sMeasurement2 as well for ProberTHP. It returns True for those five types and False for
    ''' any other value.
    ''' </summary>
    Public Function GetImagePixelSizes(ByVal ptProber As ProberType, ByVal bGreyCamera As Boolean, ByVal bDFK As Boolean, ByRef sMeasurement As String, ByRef sMeasurement2 As String) As Boolean
        ' The ptProber parameter hides the class field, so the choice follows the caller's value
        ' and Case Else changes only the local copy.
        Select Case ptProber
            Case ProberType.ProberAccess
                sMeasurement = "31.3531" & vbTab & "31.2208" & vbTab & "38.8938" & vbTab & "38.8938" & vbTab & _
                                "42.4656" & vbTab & "42.5979" & vbTab & "0" & vbTab & "0"
            Case ProberType.ProberAccessUSB
                If bGreyCamera Then
                    sMeasurement = "32.2659375" & vbTab & "31.943278125" & vbTab & "40.16375" & vbTab & "40.1108333" & vbTab & _
                        "43.97375" & vbTab & "43.867916666" & vbTab & "0" & vbTab & "0"
                Else
                    sMeasurement = "30.9563" & vbTab & "30.6917" & vbTab & "38.9731" & vbTab & "38.5233" & vbTab & _
                                    "42.9419" & vbTab & "42.6058" & vbTab & "0" & vbTab & "0"
                End If
            Case ProberType.ProberAccessII1Pin
                ' The bDFK flag is checked before bGreyCamera, so when both are True the DFK
                ' values win.
                If bDFK Then
                    sMeasurement = "34.28008" & vbTab & "33.30443" & vbTab & "41.54785" & vbTab & "40.34895" & vbTab & _
                       "45.19336" & vbTab & "44.02005" & vbTab & "60.89551" & vbTab & "59.29974"
                Else
                    If bGreyCamera Then
                        sMeasurement = "32.2659375" & vbTab & "32.385" & vbTab & "40.084375" & vbTab & "40.2695833" & vbTab & _
                            "44.053125" & vbTab & "44.29125" & vbTab & "60.721875" & vbTab & "60.854166"
                    Else
                        sMeasurement = "31.0753" & vbTab & "30.8504" & vbTab & "39.0525" & vbTab & "38.5763" & vbTab & _
                                        "42.9419" & vbTab & "42.6508" & vbTab & "59.6900" & vbTab & "59.5313"

                    End If

                End If
            ' Only this branch writes sMeasurement2, which gets the same eight values as
            ' sMeasurement; other branches leave that ByRef argument as the caller passed it.
            Case ProberType.ProberTHP
                sMeasurement = "21.580" & vbTab & "21.167" & vbTab & "28.972" & vbTab & "28.840" & vbTab & _
                                "36.190" & vbTab & "36.132" & vbTab & "47.377" & vbTab & "47.129"
                sMeasurement2 = "21.580" & vbTab & "21.167" & vbTab & "28.972" & vbTab & "28.840" & vbTab & _
                                "36.190" & vbTab & "36.132" & vbTab & "47.377" & vbTab & "47.129"
            Case ProberType.ProberCustom
                If bGreyCamera Then
                    sMeasurement = "30.9959375" & vbTab & "30.95625" & vbTab & "39.0921875" & vbTab & "38.89375" & vbTab & _
                                    "42.8625" & vbTab & "42.7566666" & vbTab & "60.245625" & vbTab & "59.901666"
                Else
                    sMeasurement = "31.0753" & vbTab & "30.8504" & vbTab & "39.0525" & vbTab & "38.5763" & vbTab & _
                                    "42.9419" & vbTab & "42.6508" & vbTab & "59.6900" & vbTab & "59.5313"

                End If

            ' Unknown types leave both ByRef strings untouched, and the return below turns this
            ' reset into False.
            Case Else
                ptProber = ProberType.None
        End Select
        Return ptProber <> ProberType.None

    End Function
    ''' <summary>
    ''' Stores the slot without checking it, so ProberSlot.None is accepted.
    ''' </summary>
    Public Sub SetSlot(ByVal psSlot As ProberSlot)
        mpsSlot = psSlot
    End Sub
    ''' <summary>
    ''' Clears the encoders of the chosen motors with one "CE &lt;motor&gt;" command each and
    ''' returns the first error it meets, so motors later in the order stay uncleared. Each bool
    ''' selects an axis; for non-THP types only the Z1 X and Y flags have any effect.
    ''' </summary>
    Public Function ClearEncoders(ByVal sSecure As String, ByVal bZ1X As Boolean, ByVal bZ1Y As Boolean, _
        ByVal bZ1Z As Boolean, ByVal bZ2X As Boolean, ByVal bZ2Y As Boolean, ByVal bZ2Z As Boolean) As ProberError

        Dim erReturn As ProberError

        Try

            'ensure that this can only be called by our own TaltaRioCalibration class
            If sSecure <> "MFGRV1" Then
                Return ProberError.Calibration
            End If
            ' The secure check runs before the init check, so a wrong string reports Calibration
            ' even when the prober is not initialised.
            If gbInit = False Then
                Return ProberError.NotInit
            End If

            ' ProberType.None, or any type without a case, sends nothing and falls through to
            ' return None.
            Select Case ptProber
                Case ProberType.ProberTHP
                    ' The X and Y encoders of both heads are cleared with motor controller "0"
                    ' selected.
                    erReturn = SetMotorController("0")
                    If erReturn <> ProberError.None Then
                        Return erReturn
                    End If

                    If bZ1X Then
                        erReturn = SendSerialCommand("CE " & miXMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                    If bZ1Y Then
                        erReturn = SendSerialCommand("CE " & miYMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                    If bZ2X Then
                        erReturn = SendSerialCommand("CE " & miX2Motor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                    If bZ2Y Then
                        erReturn = SendSerialCommand("CE " & miY2Motor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If

                    ' The Z encoders need controller "1". If a Z clear fails, the controller is
                    ' put back to "0" before returning (that call's result is ignored), so it is
                    ' left on "0" after the method ends.
                    erReturn = SetMotorController("1")
                    If erReturn <> ProberError.None Then
                        Return erReturn
                    End If

                    If bZ1Z Then
                        erReturn = SendSerialCommand("CE " & miZMotor & " ")
                        If erReturn <> ProberError.None Then
                            SetMotorController("0")
                            Return erReturn
                        End If
                    End If
                    If bZ2Z Then
                        erReturn = SendSerialCommand("CE " & miZ2Motor & " ")
                        If erReturn <> ProberError.None Then
                            SetMotorController("0")
                            Return erReturn
                        End If
                    End If

                    erReturn = SetMotorController("0")
                    If erReturn <> ProberError.None Then
                        Return erReturn
                    End If

                ' The Access types clear only the first head's X and Y, even when Z or second-head
                ' flags are set.
                Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin
                    If bZ1X Then
                        erReturn = SendSerialCommand("CE " & miXMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                    If bZ1Y Then
                        erReturn = SendSerialCommand("CE " & miYMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                Case ProberType.ProberCustom
                    If bZ1X Then
                        erReturn = SendSerialCommand("CE " & miXMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If
                    If bZ1Y Then
                        erReturn = SendSerialCommand("CE " & miYMotor & " ")
                        If erReturn <> ProberError.None Then
                            Return erReturn
                        End If
                    End If

            End Select
            Return ProberError.None
        Catch ex As System.Exception
            gLastErrorInfo = "Clear Encoders Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try

    End Function
    ''' <summary>
    ''' Stores the first head's Z calibration after checking the secure string. Nothing reaches
    ''' hardware here; the stored fields are read elsewhere in Prober.
    ''' </summary>
    Public Function SetZ1Cal(ByVal sSecure As String, ByVal dEncoder As Double, ByVal dMotor As Double, ByVal dMoveBack As Double) As ProberError

        If sSecure <> "MFGRV1" Then
            Return ProberError.Calibration
        End If

        mdEncoderZCorrection = dEncoder
        ' Example: dMotor = 0.6 gives 1 / 26 ≈ 0.03846. With dMotor = -25.4 the Double division
        ' gives Infinity and no exception is raised.
        mdZResolutionFactor = 1 / (25.4 + dMotor)
        mdZHomeMoveBackMicrons = dMoveBack

        Return ProberError.None
    End Function
    ''' <summary>
    ''' Stores the first head's X and Y calibration: the encoder corrections and move-back distances
    ''' are copied as given, and the three resolution factors for each axis are computed from the
    ''' motor values.
    ''' </summary>
    Public Function SetZ1CalXY(ByVal sSecure As String, ByVal dEncoderX As Double, ByVal dEncoderY As Double, _
           ByVal dMotorLongX As Double, ByVal dMotorLongY As Double, _
           ByVal dMotorShortX As Double, ByVal dMotorShortY As Double, _
           ByVal dMoveBackX As Double, ByVal dMoveBackY As Double) As ProberError


        If sSecure <> "MFGRV1" Then
            Return ProberError.Calibration
        End If

        mdEncoderXCorrection = dEncoderX
        ' Example: dMotorLongX = 0 gives 1 / 100 = 0.01 for both the short and the long factor,
        ' since both use dMotorLongX.
        mdXShortResolutionFactor = (1 / (100 + dMotorLongX))
        mdXLongResolutionFactor = (1 / (100 + dMotorLongX))
        ' Example: dMotorShortX = 0.1 gives 1 / 0.5 = 2.
        mdXCorrectionResolutionFactor = 1 / (0.4 + dMotorShortX)
        mdXHomeMoveBackMicrons = dMoveBackX

        mdEncoderYCorrection = dEncoderY
        mdYShortResolutionFactor = (1 / (100 + dMotorLongY))
        mdYLongResolutionFactor = (1 / (100 + dMotorLongY))
        mdYCorrectionResolutionFactor = 1 / (0.4 + dMotorShortY)
        mdYHomeMoveBackMicrons = dMoveBackY

        Return ProberError.None
    End Function
    ''' <summary>
    ''' Same work as SetZ1Cal, but for the second head's Z fields, so dMotor = 0.6 gives
    ''' mdZ2ResolutionFactor ≈ 0.03846.
    ''' </summary>
    Public Function SetZ2Cal(ByVal sSecure As String, ByVal dEncoder As Double, ByVal dMotor As Double, ByVal dMoveBack As Double) As ProberError

        If sSecure <> "MFGRV1" Then
            Return ProberError.Calibration
        End If

        mdEncoderZ2Correction = dEncoder
        mdZ2ResolutionFactor = 1 / (25.4 + dMotor)
        mdZ2HomeMoveBackMicrons = dMoveBack

        Return ProberError.None
    End Function
    ''' <summary>
    ''' Mirrors SetZ1CalXY for the second head's X2 and Y2 fields, with the same formulas. Example:
    ''' dMotorLongY = 0 gives 0.01, and dMotorShortY = 0.1 gives 2.
    ''' </summary>
    Public Function SetZ2CalXY(ByVal sSecure As String, ByVal dEncoderX As Double, ByVal dEncoderY As Double, _
           ByVal dMotorLongX As Double, ByVal dMotorLongY As Double, _
           ByVal dMotorShortX As Double, ByVal dMotorShortY As Double, _
           ByVal dMoveBackX As Double, ByVal dMoveBackY As Double) As ProberError


        If sSecure <> "MFGRV1" Then
            Return ProberError.Calibration
        End If

        mdEncoderX2Correction = dEncoderX
        mdX2ShortResolutionFactor = (1 / (100 + dMotorLongX))
        mdX2LongResolutionFactor = (1 / (100 + dMotorLongX))
        mdX2CorrectionResolutionFactor = 1 / (0.4 + dMotorShortX)
        mdX2HomeMoveBackMicrons = dMoveBackX

        mdEncoderY2Correction = dEncoderY
        mdY2ShortResolutionFactor = (1 / (100 + dMotorLongY))
        mdY2LongResolutionFactor = (1 / (100 + dMotorLongY))
        mdY2CorrectionResolutionFactor = 1 / (0.4 + dMotorShortY)
        mdY2HomeMoveBackMicrons = dMoveBackY

        Return ProberError.None
    End Function

End Class
