' Drives a motorised prober stage over a serial link held in gSPort, a DorrovelSerial object,
' converting micron targets into stepper commands. Init must run first: it loads the type-specific
' settings into the fields, opens the COM port, optionally checks a reset, clears both serial
' buffers and runs ProberSetup, and only a successful port open sets gbInit, which every move
' method checks. Position moves query the current XY (and Z) position, clamp targets to the travel
' limits, turn them into relative distances and hand them to MoveXYDistance before calling
' CorrectXY. MoveXYDistance picks a resolution tier per axis, sends one V1 or V2 command and waits
' for an acknowledge, retrying once. Failures return a ProberError code, and caught exceptions put
' their message in gLastErrorInfo.
Imports System.Runtime.InteropServices
Imports System.IO
<Guid("15C81745-2143-4edd-90EB-D8650F5270F3"), ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)>
Partial Public Class Prober
  ''' <summary>
  ''' Holds the sActivationSerialNumber passed to Init; it is assigned before the settings routine
  ''' runs.
  ''' </summary>
  Private msSerialNumber As String

  Private miRStepper As Integer
  Private miSStepper As Integer
  Private miXStepper As Integer
  Private miYStepper As Integer
  Private miZStepper As Integer
  Private miRMotor As Integer
  Private miSMotor As Integer
  Private miREncoder As Integer
  Private miSEncoder As Integer
  ''' <summary>
  ''' Motor numbers written verbatim into the V1/V2 move strings built by MoveXYDistance and
  ''' MoveXYDistanceCal, so they must hold the attached stage's motor ids before any XY move.
  ''' </summary>
  Private miXMotor As Integer
  Private miYMotor As Integer
  Private miZMotor As Integer
  Private miX2Stepper As Integer
  Private miY2Stepper As Integer
  Private miZ2Stepper As Integer
  Private miZ2Motor As Integer
  Private miX2Motor As Integer
  Private miY2Motor As Integer

  ''' <summary>
  ''' Baud rate handed to SerialInit; Init reads it only after the type-specific settings call has
  ''' run.
  ''' </summary>
  Private miBaudRate As Integer
  Private msSerialNumberPrefix As String
  Private msSerialNumberWithTrackerPrefix As String
  Private msSerialNumberAlternatePrefix As String
  Private msSerialNumberAlternate2Prefix As String
  Private mComPort As IntPtr

  Private miXYCorrections As Integer
  Private miZCorrections As Integer
  Private miRSCorrections As Integer

  ''' <summary>
  ''' X and Y target positions are clamped to the range 0 to these limits by MoveXYPosition and
  ''' MoveZXYZPosition before distances are computed.
  ''' </summary>
  Private mdMaxXTravelMicrons As Double
  Private mdMaxYTravelMicrons As Double
  ''' <summary>
  ''' One Z limit per ProberSlot; MoveZXYZPosition selects one by slot and clamps each Z target
  ''' between that limit and zero.
  ''' </summary>
  Private mdMaxZTopTravelMicrons As Double
  Private mdMaxZMiddleTravelMicrons As Double
  Private mdMaxZBottomTravelMicrons As Double
  Private mdMaxZBaseTravelMicrons As Double
  Private mgiXYRate As Short
  Private mgiZRate As Short
  Private mgiXYAccuracy As Short
  Private mgiZAccuracy As Short
  Private mgiRotationRate As Short
  Private miQueryDelay As Integer
  Private miCorrectQueryDelay As Integer
  Private mdXHomeMoveBackMicrons As Double
  Private mdYHomeMoveBackMicrons As Double
  Private mdZHomeMoveBackMicrons As Double


  Private mdXYStepsPerMicron As Double
  ''' <summary>
  ''' Distance thresholds for the three-tier resolution choice: an axis moving farther than the
  ''' short distance uses the long tier, farther than the correction distance uses the short tier,
  ''' and anything else uses the correction tier.
  ''' </summary>
  Private mdXYShortDistanceMicrons As Double
  Private mdXYCorrectionDistanceMicrons As Double
  ''' <summary>
  ''' Resolution codes sent through SetXResolution/SetYResolution; each one is paired with the
  ''' matching per-axis factor below in MicronsToSteps, so a code and its factor must stay
  ''' consistent or step counts will not match the selected resolution.
  ''' </summary>
  Private miXYCorrectionResolution As Integer
  Private miXYShortResolution As Integer
  Private miXYLongResolution As Integer
  Private mdXCorrectionResolutionFactor As Double
  Private mdX2CorrectionResolutionFactor As Double
  Private mdXShortResolutionFactor As Double
  Private mdXLongResolutionFactor As Double
  Private mdYCorrectionResolutionFactor As Double
  Private mdY2CorrectionResolutionFactor As Double
  Private mdYShortResolutionFactor As Double
  Private mdYLongResolutionFactor As Double
  Private mdZResolutionFactor As Double
  Private mdZ2ResolutionFactor As Double
  Private mdMaxRotationTravelDegrees As Double
  Private mdMaxSatelliteTravelDegrees As Double
  Private mdRotationResolution As Double
  Private mdSatelliteResolution As Double
  Private mdRotationResolutionFactor As Double
  Private mdSatelliteResolutionFactor As Double
  Private mdEncoderXCorrection As Double
  Private mdEncoderYCorrection As Double
  Private mdEncoderZCorrection As Double
  Private mdEncoderRotationCorrection As Double
  Private mdEncoderSatelliteCorrection As Double
  ''' <summary>
  ''' Each tier has separate X and Y factors, so the two axes can convert the same micron distance
  ''' into different step counts.
  ''' </summary>
  Private mdXYQueryResolutionFactor As Double    'Factors for large move queries
  Private mdZQueryResolutionFactor As Double

  Private mdXOffsetDefault As Double
  Private mdYOffsetDefault As Double
  Private mdXOffsetDefault2 As Double
  Private mdYOffsetDefault2 As Double
  Private mdXOffsetMinimum As Double
  Private mdXOffsetMaximum As Double
  Private mdYOffsetMinimum As Double
  Private mdYOffsetMaximum As Double
  Private mdZOffsetMinimum As Double
  Private mdZOffsetMaximum As Double

  Private mdX2ShortResolutionFactor As Double
  Private mdX2LongResolutionFactor As Double
  Private mdY2ShortResolutionFactor As Double
  Private mdY2LongResolutionFactor As Double
  Private mdEncoderX2Correction As Double
  Private mdEncoderY2Correction As Double
  Private mdEncoderZ2Correction As Double

  Private mdMaxX2TravelMicrons As Double
  Private mdMaxY2TravelMicrons As Double
  Private mdX2HomeMoveBackMicrons As Double
  Private mdY2HomeMoveBackMicrons As Double
  Private mdZ2HomeMoveBackMicrons As Double

  Private mdXYMinimumSpacing As Double 'Optional spacing
  Private mdXYMaximumCrossover As Double 'Optional crossover

  Private mdOffsetDeltaX As Double     'Change in current value
  Private mdOffsetDeltaY As Double
  Private mdOffsetDeltaProbeX As Double     'Change in current value
  Private mdOffsetDeltaProbeY As Double
  Private mdOffsetDeltaZ As Double
  Private mdXOffsetDeltaDefault As Double
  Private mdYOffsetDeltaDefault As Double
  Private mdZOffsetDeltaDefault As Double

  'DollarDorrovel 2 Position Offsets
  Private miaDHPositionOffsets(1, 1, 3, 3, 5, 1) As Integer

  'DollarDorrovel 2 Calibration
  Private miDHCalPos00X As Integer
  ''' <summary>
  ''' Declared with upper bounds, so each dimension holds one more element than its number, e.g. 3 x
  ''' 3 x 25 x 17 x 3 entries here.
  ''' </summary>
  Private miDHCalPos00Y As Integer
  Private miaDHCalValues(2, 2, 24, 16, 2) As Integer

  Private mReadBuffer As String

  'A normal correction is 5080 microns, my guess is a previous jump was less than that so subtract its jump
  'Any jump larger requires a new correction
  '10% error per one correction Z=500, X,Y=2500 so 5080.
  'Note Z correction would not work if X,Y files not merged
  'Note Z error can stick from changing tips
  Private mpsSlot As ProberSlot = ProberSlot.Top

  ''' <summary>
  ''' True only after Init has opened the port; Init refuses a second call with AlreadyInit, and
  ''' each move method returns NotInit while it is False.
  ''' </summary>
  Private gbInit As Boolean

  ''' <summary>
  ''' Shared by FindPort and Init; Init always closes and replaces any existing instance, while
  ''' FindPort reuses one if present.
  ''' </summary>
  Private gSPort As DorrovelSerial.DorrovelSerial
  ''' <summary>
  ''' Last failure text, prefixed with the name of the method that caught the exception.
  ''' </summary>
  Private gLastErrorInfo As String
  'Identify If atleast one NFSA is mounted for each Axis (BD1Family shows NFSA is not mounted)
  Private gZ1NFSAMounted As Boolean
  ''' <summary>
  ''' Init resets both mounted flags to True and overrides them from its parameters only for the
  ''' custom and THP prober types.
  ''' </summary>
  Private gZ2NFSAMounted As Boolean

  'If any NFSAs are off due to SE safety, the corresponding axes must be disabled to prevent a MF.  Prevents act f2 then zap from allowing the move that SE's we disallow and Prober must disable.
  Private gZ1Enabled As Boolean
  Private gZ2Enabled As Boolean

  ''' <summary>
  ''' Copied from Init's bAccuracyErrors argument on every successful entry past the AlreadyInit
  ''' check.
  ''' </summary>
  Private gbAccuracyErrors As Boolean

  Private tsStream As StreamWriter

  ' The following constants relate to  prober types. They are used to define what prober is running and the settings
  Public Const constVLSIP1 As String = "599-01001"  'VLSI Prober one
  Public Const constL3Scope As String = "599-01002"  'L3 Standalone Prober
  Public Const constMicroSystemsEng As String = "599-01003"  'General Use
  Public Const constMicroSystemsEngPCI1 As String = "599-01004"
  Public Const constMicroSystemsEngUSB1 As String = "599-01005"
  Public Const constMicroSystemsEngUSB2 As String = "599-01006"
  Public Const constMicroSystemsEngUSB3 As String = "599-01007"
  Public Const constMicroSystemsEngUSB4 As String = "599-01008"
  Public Const constVLSIP2 As String = "599-01009"  'VLSI Prober 2
  Public Const constMicroSystemsEngUSB5 As String = "599-01010"
  Public Const constMicroSystemsEngUSB6 As String = "599-01011"
  Public Const constMicroSystemsEngUSB7 As String = "599-01012"
  Public constLogging As Boolean = False




   ''' <summary>
   ''' Set by Init only after the port has opened; MoveXYDistance selects its command path on this
   ''' value.
   ''' </summary>
   Private ptProber As ProberType


   ''' <summary>
   ''' Construction leaves the object uninitialised; no port is opened until Init succeeds.
   ''' </summary>
   Public Sub New()
       Try
           gbInit = False

       Catch
       End Try

   End Sub

   ''' <summary>
   ''' Asks DorrovelSerial to search for the prober at the given baud rate and returns the found COM
   ''' number, or the value SerialFindProber left in iGoodCOMPort, which starts at 0. If no port
   ''' object exists a temporary one is created and closed afterwards; an existing one is reused and
   ''' left open. Exceptions return cieFailure.
   ''' </summary>
   Public Function FindPort(ByVal iBaudRate As Integer) As Integer
       Dim bPortCreator As Boolean
       Dim sLastErrorInfo As String = ""
       Dim iGoodCOMPort As Integer = 0
       FindPort = cieGenericFailure

       Try
           If gSPort Is Nothing Then
               bPortCreator = True

               gSPort = New DorrovelSerial.DorrovelSerial(Nothing, False)
               If gSPort Is Nothing Then
                   FindPort = cieFailure
                   Exit Function
               End If
           Else
               bPortCreator = False
           End If

           gSPort.SerialFindProber(iBaudRate, iGoodCOMPort, sLastErrorInfo)

           'If this method created an instance of DorrovelSerial.DorrovelSerial, release it.
           If bPortCreator = True Then
               gSPort.SerialClose()
               gSPort = Nothing
           End If
       Catch ex As Exception
           gLastErrorInfo = "Find Prober Error: " & ex.Message
           FindPort = cieFailure
           Exit Function
       End Try

       ' Overwrites the initial cieGenericFailure, so any path that reaches here returns the port
       ' number rather than an error code.
       FindPort = iGoodCOMPort    'return prober port as an int like 1,2,3...10

   End Function

   ''' <summary>
   ''' Loads type-specific settings, opens the selected COM port and configures the prober; every
   ''' failure after the port opens calls Close, leaving the object uninitialised. Only ProberCustom
   ''' and ProberTHP take the NFSA-mounted arguments, and only ProberCustom passes the activation
   ''' serial number to its settings routine. Any other ProberType value returns InvalidParameter
   ''' before the port is touched.
   ''' </summary>
   Public Function Init(ByVal ptProberType As ProberType, ByVal ppProberPort As ProberPort, Optional ByVal bGetCal As Boolean = True, Optional ByVal bZ1NFSAMounted As Boolean = True, Optional ByVal sActivationSerialNumber As String = "", Optional ByVal bZ2NFSAMounted As Boolean = True, Optional ByVal bWasReset As Boolean = False, Optional ByVal bAccuracyErrors As Boolean = False) As ProberError
       Dim ceError As ProberError = ProberError.None
       Dim sComPort As String = ""
       Dim sTmp As String
       Init = ProberError.None

       Try
           ' A second Init without Close is refused rather than reopening the port under the
           ' existing state.
           If gbInit Then
               Init = ProberError.AlreadyInit
               Exit Function
           End If

           ' Defaults that the type-specific cases below may override; other prober types always
           ' run with both NFSAs treated as mounted.
           gZ1NFSAMounted = True  'Assume NFSA is mounted
           gZ2NFSAMounted = True
           msSerialNumber = sActivationSerialNumber

           gbAccuracyErrors = bAccuracyErrors

           'Copy the specified prober settings into global variables

           Select Case ptProberType
               Case ProberType.ProberCustom
                   gZ1NFSAMounted = bZ1NFSAMounted
                   gZ2NFSAMounted = bZ2NFSAMounted
                   ceError = CustomProberSettings(sActivationSerialNumber)
               Case ProberType.ProberAccess     'Access Prober
                   ceError = AccessSettings()
               Case ProberType.ProberAccessUSB     'Access Prober with USB Card 
                   ceError = AccessUSBSettings()
               Case ProberType.ProberAccessII1Pin
                   ceError = AccessII1PinSettings()
               Case ProberType.ProberTHP      'THP Settings
                   gZ1NFSAMounted = bZ1NFSAMounted
                   gZ2NFSAMounted = bZ2NFSAMounted
                   ceError = THPSettings()
               Case Else
                   ceError = ProberError.InvalidParameter
           End Select
           ' Settings must load successfully before any port work, since values such as miBaudRate
           ' are used below.
           If ceError <> ProberError.None Then
               Init = ceError
               Exit Function
           End If

           'convert the port designation to a string that will be used with the SerialInit method
           Select Case ppProberPort
               ' Each name is later cut after its first three characters and parsed as a number,
               ' e.g. "COM10" gives 10 for SerialInit.
               Case ProberPort.COM1
                   sComPort = "COM1"
               Case ProberPort.COM2
                   sComPort = "COM2"
               Case ProberPort.COM3
                   sComPort = "COM3"
               Case ProberPort.COM4
                   sComPort = "COM4"
               Case ProberPort.COM5
                   sComPort = "COM5"
               Case ProberPort.COM6
                   sComPort = "COM6"
               Case ProberPort.COM7
                   sComPort = "COM7"
               Case ProberPort.COM8
                   sComPort = "COM8"
               Case ProberPort.COM9
                   sComPort = "COM9"
               Case ProberPort.COM10
                   sComPort = "COM10"
               ' Values outside COM1 to COM10 fail here without creating a port object.
               Case Else
                   Init = ProberError.InitFailure
                   Exit Function
           End Select

           ' Any port left from an earlier FindPort or failed Init is closed so only one
           ' DorrovelSerial instance is held.
           If Not gSPort Is Nothing Then
               gSPort.SerialClose()
               gSPort = Nothing
           End If

           gSPort = New DorrovelSerial.DorrovelSerial(Nothing, False)

           Try
               ' A throwing SerialInit is reported as PortUnavailable, the same code as a port
               ' that reports itself not open afterwards.
               gSPort.SerialInit(CInt(Val(sComPort.Substring(3))), miBaudRate)
           Catch ex As Exception
               Init = ProberError.PortUnavailable
               Exit Function
           End Try

           If Not gSPort.SerialIsOpen Then
               Init = ProberError.PortUnavailable
               Exit Function
           End If

           ' gbInit and ptProber are set before the reset check, buffer clearing and ProberSetup
           ' run, and any failure in those steps goes through Close.
           gbInit = True
           ptProber = ptProberType

           If bWasReset = True Then
               ceError = IsReset()
               If ceError <> ProberError.None Then
                   ' gLastErrorInfo is saved before Close and restored afterwards, so the caller
                   ' sees the message from the failing step.
                   sTmp = gLastErrorInfo
                   Me.Close()
                   gLastErrorInfo = sTmp
                   Init = ceError
                   Exit Function
               End If
           End If
           ' Read then write buffers are cleared before ProberSetup, and the read buffer is
           ' cleared again after it; each step runs only if the previous one returned None.
           ceError = ClearSerialReadBuffer()
           If ceError = ProberError.None Then
               ceError = ClearSerialWriteBuffer()
           End If

           If ceError = ProberError.None Then
               ceError = ProberSetup(ptProber, bGetCal)
               If ceError = ProberError.None Then
                   ceError = ClearSerialReadBuffer()
               End If
           End If
           If ceError <> ProberError.None Then
               sTmp = gLastErrorInfo
               Me.Close()
               gLastErrorInfo = sTmp
               Init = ceError
               Exit Function
           End If
           Init = ProberError.None

       Catch ex As Exception
           ' Unexpected exceptions also call Close, but the message is set after it, so it
           ' reflects this exception.
           Me.Close()
           gLastErrorInfo = "Prober Init Error: " & ex.Message
           Init = ProberError.SoftwareError
           Exit Function
       End Try

   End Function

   ''' <summary>
   ''' Lifts Z, moves XY, corrects XY, then lowers Z, all relative to the position queried at entry.
   ''' Z targets are clamped per slot and X/Y targets to their travel limits. A single Acknowledge,
   ''' retried once, runs only after the final Z move.
   ''' </summary>
   Public Function MoveZXYZPosition(ByVal dZUpMicrons As Double, ByVal dXMicrons As Double, ByVal dYMicrons As Double, ByVal dZDownMicrons As Double, ByVal psSlot As ProberSlot) As ProberError
       Dim dXDistance As Double
       Dim dYDistance As Double
       Dim dZUpDistance As Double
       Dim dZDownDistance As Double
       Dim dXAbsolute As Double
       Dim dYAbsolute As Double
       Dim dZAbsolute As Double
       Dim dZSlotTopOfTravel As Double
       Dim ceError As ProberError

       Try
           If gbInit = False Then
               MoveZXYZPosition = ProberError.NotInit
               Exit Function
           End If

           ' Both absolute positions are read first because every move below is computed as target
           ' minus current position.
           ceError = QueryXY(dXAbsolute, dYAbsolute, False)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If
           ceError = QueryZ(dZAbsolute, False)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If

           ' The slot only selects the Z limit for this call; the stored mpsSlot is not changed
           ' here.
           Select Case psSlot
               Case ProberSlot.Top
                   dZSlotTopOfTravel = mdMaxZTopTravelMicrons
               Case ProberSlot.Middle
                   dZSlotTopOfTravel = mdMaxZMiddleTravelMicrons
               Case ProberSlot.Bottom
                   dZSlotTopOfTravel = mdMaxZBottomTravelMicrons
               Case ProberSlot.Base
                   dZSlotTopOfTravel = mdMaxZBaseTravelMicrons
               Case Else
                   ' With an unknown slot the limit is 0, so both Z clamps resolve to a distance
                   ' that brings Z to 0.
                   dZSlotTopOfTravel = 0
           End Select


           'Up
           If dZUpMicrons < dZSlotTopOfTravel Then
               ' The up target is clamped into the range from the slot limit to zero: below the
               ' limit it goes to the limit, above zero it goes to zero, otherwise it moves
               ' exactly to the target. For example, at Z -100 with a limit of -5000, a target of
               ' -50 gives a +50 distance.
               dZUpDistance = dZSlotTopOfTravel - dZAbsolute
           ElseIf dZUpMicrons > 0 Then
               dZUpDistance = -dZAbsolute
           Else
               dZUpDistance = dZUpMicrons - dZAbsolute
           End If

           'Down
           dZAbsolute = dZAbsolute + dZUpDistance
           ' dZAbsolute now holds the position after the up move, so this distance is relative to
           ' it; continuing the example, a down target of -3000 from -50 gives -2950.
           If dZDownMicrons < dZSlotTopOfTravel Then
               dZDownDistance = dZSlotTopOfTravel - dZAbsolute
           ElseIf dZDownMicrons > 0 Then
               dZDownDistance = -dZAbsolute
           Else
               dZDownDistance = dZDownMicrons - dZAbsolute
           End If

           'X
           If dXMicrons > mdMaxXTravelMicrons Then
               ' The target itself is also clamped so CorrectXY below receives the position
               ' actually moved to, e.g. 120000 with a 100000 limit corrects to 100000.
               dXDistance = mdMaxXTravelMicrons - dXAbsolute
               dXMicrons = mdMaxXTravelMicrons
           ElseIf dXMicrons < 0 Then
               dXDistance = -dXAbsolute
               dXMicrons = 0
           Else
               dXDistance = dXMicrons - dXAbsolute
           End If

           'Y
           If dYMicrons > mdMaxYTravelMicrons Then
               dYDistance = mdMaxYTravelMicrons - dYAbsolute
               dYMicrons = mdMaxYTravelMicrons
           ElseIf dYMicrons < 0 Then
               dYDistance = -dYAbsolute
               dYMicrons = 0
           Else
               dYDistance = dYMicrons - dYAbsolute
           End If

           ' The first three motion calls pass False, and a single Acknowledge runs after the last
           ' Z move, so the order here is the physical order of motion.
           ceError = MoveZDistance(dZUpDistance, False)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If

           ceError = MoveXYDistance(dXDistance, dYDistance, False)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If

           ' CorrectXY receives absolute clamped targets, not the distances just moved.
           ceError = CorrectXY(dXMicrons, dYMicrons)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If

           ceError = MoveZDistance(dZDownDistance, False)
           If ceError <> ProberError.None Then
               MoveZXYZPosition = ceError
               Exit Function
           End If

           ceError = Acknowledge()
           If ceError <> ProberError.None Then
               'Just in case we lost the motor stopped acknowledge due to some other variable problem so try again
               ceError = Acknowledge()
               If ceError <> ProberError.None Then
                   MoveZXYZPosition = ceError
                   Exit Function
               End If
           End If

       Catch ex As Exception
           gLastErrorInfo = "Move ZXYZ Position Error: " & ex.Message
           MoveZXYZPosition = ProberError.SoftwareError
           Exit Function
       End Try
       MoveZXYZPosition = ProberError.None

   End Function

   ''' <summary>
   ''' The caller's X and Y are ByRef: on success they hold the clamped targets actually used, and
   ''' on any returned error both are set to 0.
   ''' </summary>
   Public Function MoveXYPosition(ByRef dXMicrons As Double, ByRef dYMicrons As Double) As ProberError
       Dim dXDistance As Double
       Dim dYDistance As Double
       Dim dXAbsolute As Double
       Dim dYAbsolute As Double
       Dim ceError As ProberError

       Try
           If gbInit = False Then
               MoveXYPosition = ProberError.NotInit
               Exit Function
           End If

           ceError = QueryXY(dXAbsolute, dYAbsolute, False)
           If ceError <> ProberError.None Then
               dXMicrons = 0
               dYMicrons = 0
               MoveXYPosition = ceError
               Exit Function
           End If

           ' Clamping mirrors MoveZXYZPosition, e.g. a negative X target becomes 0 and moves the
           ' axis back by its full current position.
           If dXMicrons > mdMaxXTravelMicrons Then
               dXDistance = mdMaxXTravelMicrons - dXAbsolute
               dXMicrons = mdMaxXTravelMicrons
           ElseIf dXMicrons < 0 Then
               dXDistance = -dXAbsolute
               dXMicrons = 0
           Else
               dXDistance = dXMicrons - dXAbsolute
           End If

           If dYMicrons > mdMaxYTravelMicrons Then
               dYDistance = mdMaxYTravelMicrons - dYAbsolute
               dYMicrons = mdMaxYTravelMicrons
           ElseIf dYMicrons < 0 Then
               dYDistance = -dYAbsolute
               dYMicrons = 0
           Else
               dYDistance = dYMicrons - dYAbsolute
           End If

           ' Acknowledge is requested so the motion has been acknowledged before CorrectXY runs.
           ceError = MoveXYDistance(dXDistance, dYDistance, True)
           If ceError <> ProberError.None Then
               dXMicrons = 0
               dYMicrons = 0
               MoveXYPosition = ceError
               Exit Function
           End If

           ceError = CorrectXY(dXMicrons, dYMicrons)
           If ceError <> ProberError.None Then
               dXMicrons = 0
               dYMicrons = 0
               MoveXYPosition = ceError
               Exit Function
           End If

       Catch ex As Exception
           gLastErrorInfo = "Move XY Posistion Error: " & ex.Message
           MoveXYPosition = ProberError.SoftwareError
           Exit Function
       End Try

       MoveXYPosition = ProberError.None


   End Function

   ''' <summary>
   ''' Sends one relative XY move: each axis independently gets a resolution tier from its absolute
   ''' distance, and its steps come from MicronsToSteps with that tier's axis factor. For example,
   ''' if the short distance were 1000 and the correction distance 100, a 2500 micron X move uses
   ''' the long tier and a 50 micron Y move the correction tier. Both axes are set before one V1 or
   ''' V2 command is sent.
   ''' </summary>
   Private Function MoveXYDistance(ByVal dXDistance As Double, ByVal dYDistance As Double, Optional ByVal bAck As Boolean = True) As ProberError
       Dim inXSteps As Long
       Dim inYSteps As Long
       Dim ceError As ProberError

       Try
           If gbInit = False Then
               MoveXYDistance = ProberError.NotInit
               Exit Function
           End If

           ' Only the listed Access and custom types have a move path; ProberTHP and any other
           ' value fall into Case Else.
           Select Case ptProber
               Case ProberType.ProberAccess, ProberType.ProberAccessUSB, ProberType.ProberAccessII1Pin, ProberType.ProberCustom

                   ' A resolution is set on every call even when the distance converts to zero
                   ' steps, so the controller's resolution always matches the last call.
                   If Math.Abs(dXDistance) > mdXYShortDistanceMicrons Then
                       ceError = SetXResolution(miXYLongResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inXSteps = MicronsToSteps(dXDistance, mdXLongResolutionFactor)
                   ElseIf Math.Abs(dXDistance) > mdXYCorrectionDistanceMicrons Then
                       ceError = SetXResolution(miXYShortResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inXSteps = MicronsToSteps(dXDistance, mdXShortResolutionFactor)
                   Else
                       ceError = SetXResolution(miXYCorrectionResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inXSteps = MicronsToSteps(dXDistance, mdXCorrectionResolutionFactor)
                   End If

                   If Math.Abs(dYDistance) > mdXYShortDistanceMicrons Then
                       ceError = SetYResolution(miXYLongResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inYSteps = MicronsToSteps(dYDistance, mdYLongResolutionFactor)
                   ElseIf Math.Abs(dYDistance) > mdXYCorrectionDistanceMicrons Then
                       ceError = SetYResolution(miXYShortResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inYSteps = MicronsToSteps(dYDistance, mdYShortResolutionFactor)
                   Else
                       ceError = SetYResolution(miXYCorrectionResolution)
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                       inYSteps = MicronsToSteps(dYDistance, mdYCorrectionResolutionFactor)
                   End If

                   ' Zero step counts are dropped: one moving axis sends V1, two send V2, and none
                   ' sends no command, though Acknowledge is still awaited when bAck is True.
                   If inXSteps <> 0 Then
                       If inYSteps <> 0 Then
                           ' In V2 the axis with the larger absolute step count is listed first;
                           ' on a tie X goes first.
                           If Math.Abs(inXSteps) >= Math.Abs(inYSteps) Then
                               ceError = SendSerialCommand("V2 " & miXMotor & " " & inXSteps & " " & miYMotor & " " & inYSteps & " WC")
                               If ceError <> ProberError.None Then
                                   MoveXYDistance = ceError
                                   Exit Function
                               End If
                           Else
                               ceError = SendSerialCommand("V2 " & miYMotor & " " & inYSteps & " " & miXMotor & " " & inXSteps & " WC")
                               If ceError <> ProberError.None Then
                                   MoveXYDistance = ceError
                                   Exit Function
                               End If
                           End If
                       Else
                           ceError = SendSerialCommand("V1 " & miXMotor & " " & inXSteps & " WC")
                           If ceError <> ProberError.None Then
                               MoveXYDistance = ceError
                               Exit Function
                           End If
                       End If
                   ElseIf inYSteps <> 0 Then
                       ceError = SendSerialCommand("V1 " & miYMotor & " " & inYSteps & " WC")
                       If ceError <> ProberError.None Then
                           MoveXYDistance = ceError
                           Exit Function
                       End If
                   End If
                   ' When bAck is False the caller must acknowledge later, as MoveZXYZPosition
                   ' does after its final Z move.
                   If bAck Then
                       ceError = Acknowledge()
                       If ceError <> ProberError.None Then
                           'Just in case we lost the motor stopped acknowledge due to some other variable problem so try again
                           ceError = Acknowledge()
                           If ceError <> ProberError.None Then
                               MoveXYDistance = ceError
                               Exit Function
                           End If
                       End If
                   End If

               ' An unknown type stops the move with NotInit before any command reaches the
               ' controller.
               Case Else

                   MoveXYDistance = ProberError.NotInit      'Hard stop, it's cal data we don't recognize
                   Exit Function

           End Select

       Catch ex As Exception
           gLastErrorInfo = "Move XY Distance Error: " & ex.Message
           MoveXYDistance = ProberError.SoftwareError
           Exit Function
       End Try
       MoveXYDistance = ProberError.None

   End Function

   ''' <summary>
   ''' Calibration variant of MoveXYDistance gated by a fixed sSecure string and without the
   ''' prober-type check. With iResolution at -1 it uses the same three-tier choice; otherwise both
   ''' axes use iResolution and dResolutionFactor as given.
   ''' </summary>
   Public Function MoveXYDistanceCal(ByVal sSecure As String, ByVal dXDistance As Double, ByVal dYDistance As Double, Optional ByVal bAck As Boolean = True, Optional ByVal iResolution As Integer = -1, Optional ByVal dResolutionFactor As Double = 0) As ProberError
       Dim inXSteps As Long
       Dim inYSteps As Long
       Dim ceError As ProberError

       Try
           If gbInit = False Then
               MoveXYDistanceCal = ProberError.NotInit
               Exit Function
           End If

           ' A mismatched string returns Calibration before any resolution or move command is
           ' sent.
           If sSecure <> "MFGRV1" Then
               MoveXYDistanceCal = ProberError.Calibration
               Exit Function
           End If

           'Use passed resolution or use best resolution
           If iResolution = -1 Then
               If Math.Abs(dXDistance) > mdXYShortDistanceMicrons Then
                   ceError = SetXResolution(miXYLongResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inXSteps = MicronsToSteps(dXDistance, mdXLongResolutionFactor)
               ElseIf Math.Abs(dXDistance) > mdXYCorrectionDistanceMicrons Then
                   ceError = SetXResolution(miXYShortResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inXSteps = MicronsToSteps(dXDistance, mdXShortResolutionFactor)
               Else
                   ceError = SetXResolution(miXYCorrectionResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inXSteps = MicronsToSteps(dXDistance, mdXCorrectionResolutionFactor)
               End If

               If Math.Abs(dYDistance) > mdXYShortDistanceMicrons Then
                   ceError = SetYResolution(miXYLongResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inYSteps = MicronsToSteps(dYDistance, mdYLongResolutionFactor)
               ElseIf Math.Abs(dYDistance) > mdXYCorrectionDistanceMicrons Then
                   ceError = SetYResolution(miXYShortResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inYSteps = MicronsToSteps(dYDistance, mdYShortResolutionFactor)
               Else
                   ceError = SetYResolution(miXYCorrectionResolution)
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
                   inYSteps = MicronsToSteps(dYDistance, mdYCorrectionResolutionFactor)
               End If
           Else        'Use passed values
               ' In the explicit branch X and Y share one resolution code and one factor, unlike
               ' the per-axis factors of the automatic branch.
               ceError = SetXResolution(iResolution)
               If ceError <> ProberError.None Then
                   MoveXYDistanceCal = ceError
                   Exit Function
               End If
               inXSteps = MicronsToSteps(dXDistance, dResolutionFactor)

               ceError = SetYResolution(iResolution)
               If ceError <> ProberError.None Then
                   MoveXYDistanceCal = ceError
                   Exit Function
               End If
               inYSteps = MicronsToSteps(dYDistance, dResolutionFactor)
           End If

           ' Command building matches MoveXYDistance: zero-step axes are dropped and the larger
           ' move is listed first in V2.
           If inXSteps <> 0 Then
               If inYSteps <> 0 Then
                   If Math.Abs(inXSteps) >= Math.Abs(inYSteps) Then
                       ceError = SendSerialCommand("V2 " & miXMotor & " " & inXSteps & " " & miYMotor & " " & inYSteps & " WC")
                       If ceError <> ProberError.None Then
                           MoveXYDistanceCal = ceError
                           Exit Function
                       End If
                   Else
                       ceError = SendSerialCommand("V2 " & miYMotor & " " & inYSteps & " " & miXMotor & " " & inXSteps & " WC")
                       If ceError <> ProberError.None Then
                           MoveXYDistanceCal = ceError
                           Exit Function
                       End If
                   End If
               Else
                   ceError = SendSerialCommand("V1 " & miXMotor & " " & inXSteps & " WC")
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
               End If
           ElseIf inYSteps <> 0 Then
               ceError = SendSerialCommand("V1 " & miYMotor & " " & inYSteps & " WC")
               If ceError <> ProberError.None Then
                   MoveXYDistanceCal = ceError
                   Exit Function
               End If
           End If

           ' The acknowledge is retried once before its error is returned, the same as in the
           ' other move methods.
           If bAck Then
               ceError = Acknowledge()
               If ceError <> ProberError.None Then
                   'Just in case we lost the motor stopped acknowledge due to some other variable problem so try again
                   ceError = Acknowledge()
                   If ceError <> ProberError.None Then
                       MoveXYDistanceCal = ceError
                       Exit Function
                   End If
               End If
           End If

       Catch ex As Exception
           gLastErrorInfo = "Move XY Distance Cal Error: " & ex.Message
           MoveXYDistanceCal = ProberError.SoftwareError
           Exit Function
       End Try

       MoveXYDistanceCal = ProberError.None

   End Function

End Class
