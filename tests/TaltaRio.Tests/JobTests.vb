Imports PE = TaltaRio.Prober.ProberError
Imports PT = TaltaRio.Prober.ProberType

' One test for each job in shared/jobs.md, through Prober as a host calls it.
Public Class JobTests

    <Fact>
    Public Sub FindPortFindsTheFirstPortWhereAProberAnswers()
        ' The test reaches FindPort through the DORROVEL_COM1 to DORROVEL_COM10 environment
        ' variables. These belong to the whole process, so all ten are saved, cleared and restored
        ' in the Finally block, whatever the assertions do.
        Dim asSaved(10) As String
        ' Eleven slots are declared so each index matches the variable's suffix, and slot 0 stays
        ' unused.
        For i As Integer = 1 To 10
            asSaved(i) = Environment.GetEnvironmentVariable("DORROVEL_COM" & i)
            ' Setting a variable to Nothing removes it, so no address left over from elsewhere can
            ' answer during the search.
            Environment.SetEnvironmentVariable("DORROVEL_COM" & i, Nothing)
        Next
        Try
            ' Port 2 gets an address where nothing answers, so a search for the first answering
            ' port has to pass over it.
            Environment.SetEnvironmentVariable("DORROVEL_COM2", ClosedAddress())
            StartStandIn(PT.ProberAccess, SerialOf(PT.ProberAccess), 4)
            Assert.Equal(4, New Prober().FindPort(9600))
            Environment.SetEnvironmentVariable("DORROVEL_COM4", Nothing)
            ' Once port 4 is removed, no configured port answers, and FindPort reports that with
            ' 0.
            Assert.Equal(0, New Prober().FindPort(9600))
        Finally
            For i As Integer = 1 To 10
                ' A saved Nothing deletes the variable again, so the environment ends exactly as
                ' it was found.
                Environment.SetEnvironmentVariable("DORROVEL_COM" & i, asSaved(i))
            Next
        End Try
    End Sub

    <Theory>
    <InlineData(PT.ProberAccess)>
    <InlineData(PT.ProberAccessUSB)>
    <InlineData(PT.ProberAccessII1Pin)>
    <InlineData(PT.ProberCustom)>
    <InlineData(PT.ProberTHP)>
    Public Sub InitConnectsAndLoadsTheProbersSerialNumber(ByVal ptModel As PT)
        Dim oProber As Prober = If(ptModel = PT.ProberTHP, SharedTHP(), Connect(ptModel))
        Assert.Equal(SerialOf(ptModel), oProber.GetSerialNumber())
    End Sub

    <Theory>
    <InlineData(Prober.constVLSIP2, 12500)>
    <InlineData(Prober.constL3Scope, 38550)>
    <InlineData(Prober.constMicroSystemsEngUSB3, 17780)>
    <InlineData("599-77777", 38400)>
    Public Sub InitOfTheCustomModelPicksItsVariantByActivationSerialNumber(ByVal sActivation As String, ByVal dYOffset As Double)
        StartStandIn(PT.ProberCustom, "599-0004", ScratchPort)
        Dim oProber As New Prober
        ' ScratchPort is cast to the ProberPort enum that Init takes, and the activation serial
        ' goes in as the last argument.
        Assert.Equal(PE.None, oProber.Init(PT.ProberCustom, CType(ScratchPort, Prober.ProberPort), True, True, sActivation))
        ' An activation serial that matches none of the three named constants, such as 599-77777,
        ' is expected to give 38400.
        Assert.Equal(dYOffset, oProber.GetYOffsetDefault())
    End Sub

    <Fact>
    Public Sub CloseParksZAtZeroAndDisconnects()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        ' Z starts below zero, so the later read of 0 can only come from Close moving Z back.
        Dim dZ1 As Double = -20320, dZ2 As Double, dX As Double, dY As Double
        Assert.Equal(PE.None, oProber.MoveZZPosition(dZ1, dZ2, Prober.ProberSlot.Top))
        oProber.Close()
        Assert.Equal(PE.NotInit, oProber.QueryXY(dX, dY))
        ' A fresh Init on the scratch port reads the Z that Close left behind, which must be 0.
        Assert.Equal(PE.None, Init(PT.ProberAccess, ScratchPort).QueryZZ(dZ1, dZ2))
        Assert.Equal(0.0, dZ1)
    End Sub

    <Fact>
    Public Sub QueryXYXYReadsBothHeadsInEitherFrame()
        Dim oProber As Prober = SharedTHP()
        ' Head 1 moves to (100000, 50000) and head 2 to (300000, -50000). Both are passed ByRef,
        ' so the same variables are reused for the reads.
        Dim dX1 As Double = 100000, dY1 As Double = 50000, dX2 As Double = 300000, dY2 As Double = -50000
        Assert.Equal(PE.None, oProber.MoveXYXYPosition(dX1, dY1, dX2, dY2))
        ' With no optional arguments, both heads read back exactly as moved.
        Assert.Equal(PE.None, oProber.QueryXYXY(dX1, dY1, dX2, dY2))
        Assert.Equal({100000.0, 50000, 300000, -50000}, {dX1, dY1, dX2, dY2})
        ' With True as the fifth argument, head 2 is reported in another frame: (300000, -50000)
        ' reads as (102000, 58000).
        Assert.Equal(PE.None, oProber.QueryXYXY(dX1, dY1, dX2, dY2, True))
        Assert.Equal({102000.0, 58000}, {dX2, dY2})
        ' True as the seventh argument gives a third reading of head 2, (263000, -12000), so the
        ' two optional flags select different conversions.
        Assert.Equal(PE.None, oProber.QueryXYXY(dX1, dY1, dX2, dY2, False, 0, True))
        Assert.Equal({263000.0, -12000}, {dX2, dY2})
        ' QueryXYXYCal agrees with the fifth-argument form: head 1 is unchanged and head 2 reads
        ' (102000, 58000).
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, dX1, dY1, dX2, dY2))
        Assert.Equal({100000.0, 50000, 102000, 58000}, {dX1, dY1, dX2, dY2})
    End Sub

    <Fact>
    Public Sub QueryZZReadsBothZAfterAMove()
        Dim oProber As Prober = SharedTHP()
        Dim dZ1 As Double = -25400, dZ2 As Double = -50800
        Assert.Equal(PE.None, oProber.MoveZZPosition(dZ1, dZ2, Prober.ProberSlot.Middle))
        ' Overwriting dZ1 proves that QueryZZ writes the value back, so the assertion can't pass
        ' on what the move left in the variable.
        dZ1 = 1
        Assert.Equal(PE.None, oProber.QueryZZ(dZ1, dZ2))
        Assert.Equal({-25400.0, -50800}, {dZ1, dZ2})
    End Sub

    <Fact>
    Public Sub MoveXYPositionMovesAndCorrectsWithinTheAccuracy()
        Dim oProber As Prober = Connect(PT.ProberAccessUSB)
        ' Each target is 30 past a round number. With the default settings the move still returns
        ' None and writes the reached position, 100050, back through the ByRef arguments.
        Dim dX As Double = 100030, dY As Double = 50030
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        Assert.Equal({100050.0, 50050}, {dX, dY})
        ' With three correction steps and an accuracy of 15 on both axes, the next move must end
        ' exactly on 200030 and 100030, as QueryXY reads them.
        oProber.SetCorrectionSteps(3)
        oProber.SetAccuracy(15, 15)
        dX = 200030
        dY = 100030
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        Assert.Equal(PE.None, oProber.QueryXY(dX, dY))
        Assert.Equal({200030.0, 100030}, {dX, dY})
    End Sub

    <Fact>
    Public Sub MoveXYXYPositionMovesBothHeadsOnTHPAndHeadOneElsewhere()
        Dim oProber As Prober = SharedTHP()
        Dim dX1 As Double = 150000, dY1 As Double = 200000, dX2 As Double = 250000, dY2 As Double = 100000
        Assert.Equal(PE.None, oProber.MoveXYXYPosition(dX1, dY1, dX2, dY2))
        Assert.Equal(PE.None, oProber.QueryXYXY(dX1, dY1, dX2, dY2))
        Assert.Equal({150000.0, 200000, 250000, 100000}, {dX1, dY1, dX2, dY2})

        ' On the one-pin model only head 1 is checked after MoveXYXYPosition. The head 2 values
        ' left from the THP part are passed only to fill the call.
        oProber = Connect(PT.ProberAccessII1Pin)
        dX1 = 40000
        dY1 = 30000
        Assert.Equal(PE.None, oProber.MoveXYXYPosition(dX1, dY1, dX2, dY2))
        Assert.Equal(PE.None, oProber.QueryXY(dX1, dY1))
        Assert.Equal({40000.0, 30000}, {dX1, dY1})
    End Sub

    <Fact>
    Public Sub MoveZZPositionClampsToTheSlotAndToZero()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        ' -999999 lies beyond any travel limit, so MoveZZPosition clamps it and writes the clamped
        ' value back into dZ1.
        Dim dZ1 As Double = -999999, dZ2 As Double, dRead As Double
        Assert.Equal(PE.None, oProber.MoveZZPosition(dZ1, dZ2, Prober.ProberSlot.Top))
        ' The clamp is the model's maximum Z travel for the Top slot, which the limits test gives
        ' as -30162 for Access.
        Assert.Equal(oProber.GetMaximumZTravelMicrons(Prober.ProberSlot.Top), dZ1)
        Assert.Equal(PE.None, oProber.QueryZZ(dRead, dZ2))
        ' The Z read back may differ from the commanded value by up to 102 either way.
        Assert.InRange(dRead, dZ1 - 102, dZ1 + 102)
        dZ1 = 5000
        Assert.Equal(PE.None, oProber.MoveZZPosition(dZ1, dZ2, Prober.ProberSlot.Top))
        Assert.Equal(PE.None, oProber.QueryZZ(dRead, dZ2))
        Assert.Equal({0.0, 0}, {dZ1, dRead})
    End Sub

    <Fact>
    Public Sub MoveZXYZAndMoveZZXYXYZZLiftTravelAndLower()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim dX As Double, dY As Double, dZ As Double, dZ2 As Double
        ' The stage lifts to Z 0, travels to (50000, 40000) and lowers to -20320 on the Top slot.
        ' Only the end position is checked.
        Assert.Equal(PE.None, oProber.MoveZXYZPosition(0, 50000, 40000, -20320, Prober.ProberSlot.Top))
        Assert.Equal(PE.None, oProber.QueryXY(dX, dY))
        Assert.Equal(PE.None, oProber.QueryZZ(dZ, dZ2))
        Assert.Equal({50000.0, 40000, -20320}, {dX, dY, dZ})

        Dim dX2 As Double, dY2 As Double
        oProber = SharedTHP()
        ' Both Z lifts are 0, the heads go to (100000, 50000) and (200000, 100000), and the final
        ' Z values are -25400 and -12700. The read that follows uses the seventh-argument frame,
        ' in which head 2 comes back as requested.
        Assert.Equal(PE.None, oProber.MoveZZXYXYZZPosition(0, 0, 100000, 50000, 200000, 100000, -25400, -12700,
            Prober.ProberSlot.Middle, True, True, 0, 0, 0, 0))
        Assert.Equal(PE.None, oProber.QueryXYXY(dX, dY, dX2, dY2, False, 0, True))
        Assert.Equal(PE.None, oProber.QueryZZ(dZ, dZ2))
        Assert.Equal({100000.0, 50000, 200000, 100000, -25400, -12700}, {dX, dY, dX2, dY2, dZ, dZ2})
    End Sub

    <Fact>
    Public Sub CalibrationMovesGoTheGivenDistance()
        Dim oProber As Prober = Connect(PT.ProberCustom)
        Dim dX As Double, dY As Double
        ' Two relative moves add up from a fresh connection: X 1000 + 400 = 1400, and Y -500 + 0 =
        ' -500.
        Assert.Equal(PE.None, oProber.MoveXYDistanceCal(Secure, 1000, -500))
        ' The extra True, 10 and 0.25 arguments must not change the distance travelled.
        Assert.Equal(PE.None, oProber.MoveXYDistanceCal(Secure, 400, 0, True, 10, 0.25))
        Assert.Equal(PE.None, oProber.QueryXY(dX, dY))
        Assert.Equal({1400.0, -500}, {dX, dY})

        ' The six slots hold X1, Y1, X2, Y2, Z1 and Z2, so one element-wise subtraction checks all
        ' six axes.
        Dim daBefore(5) As Double, daAfter(5) As Double
        oProber = SharedTHP()
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, daBefore(0), daBefore(1), daBefore(2), daBefore(3)))
        Assert.Equal(PE.None, oProber.QueryZZ(daBefore(4), daBefore(5)))
        Assert.Equal(PE.None, oProber.MoveXYXYDistanceCal(Secure, 1000, 2000, -3000, 4000))
        Assert.Equal(PE.None, oProber.MoveZZDistanceCal(Secure, -2540, -5080))
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, daAfter(0), daAfter(1), daAfter(2), daAfter(3)))
        Assert.Equal(PE.None, oProber.QueryZZ(daAfter(4), daAfter(5)))
        ' Each axis must move by exactly the requested distance, from wherever earlier use of the
        ' THP connection left it.
        Assert.Equal({1000.0, 2000, -3000, 4000, -2540, -5080}, Enumerable.Range(0, 6).Select(Function(i) daAfter(i) - daBefore(i)).ToArray())
    End Sub

    <Fact>
    Public Sub MotorPowerIsSwitchedAndAcknowledged()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Assert.Equal(PE.None, oProber.MotorPowerXY(True, False))
        Assert.Equal(PE.None, oProber.MotorPowerZ(False))
        oProber = SharedTHP()
        ' The THP model takes separate power flags for the axes of both heads.
        Assert.Equal(PE.None, oProber.MotorPowerXYXY(True, True, False, True))
        Assert.Equal(PE.None, oProber.MotorPowerZZ(True, False))
    End Sub

    <Fact>
    Public Sub LimitSwitchesAreSetAndAcknowledged()
        Dim oStandIn As ProberStandIn = Nothing
        Dim oProber As Prober = Connect(PT.ProberAccess, oStandIn)
        Assert.Equal(PE.None, oProber.LimitSwitchXY(True, False))
        Assert.Equal(PE.None, oProber.LimitSwitchZ(False))
        ' Two wrong replies to the handshake fail the head 1 calls behind XYXY and ZZ.
        oStandIn.Disturb("AK~", "x", "x")
        ' The first wrong reply is retried, and the second one fails the whole XYXY call with
        ' Timeout, not just the second head.
        Assert.Equal(PE.Timeout, oProber.LimitSwitchXYXY(True, True, True, True))
        oStandIn.Disturb("AK~", "x", "x")
        Assert.Equal(PE.Timeout, oProber.LimitSwitchZZ(True, True))
        oProber = SharedTHP()
        ' The THP model takes a fifth flag that the Access call above doesn't.
        Assert.Equal(PE.None, oProber.LimitSwitchXYXY(True, False, True, False, True))
        Assert.Equal(PE.None, oProber.LimitSwitchZZ(False, True))
    End Sub

    <Fact>
    Public Sub OutputLinesSetTheirBits()
        Dim oStandIn As ProberStandIn = Nothing
        Dim oProber As Prober = Connect(PT.ProberAccess, oStandIn)
        Assert.Equal(PE.None, oProber.SetCommons(1, 3))
        ' Each OutputPort assertion shifts and masks with 15, so it checks one four-bit group of
        ' an output port. Here the group starting at bit 1 of port (0, 2) must be 5 after
        ' SetCommons(1, 3).
        Assert.Equal(5, (oStandIn.OutputPort(0, 2) >> 1) And 15)

        oProber = SharedTHP(oStandIn)
        Assert.Equal(PE.None, oProber.SetCommons(1, 3))
        Assert.Equal(PE.None, oProber.TrackerConnection(True, True, True))
        Assert.Equal(PE.None, oProber.DriveEnable5V(1, True, False, True, False))
        Assert.Equal(PE.None, oProber.DriveEnable24V(2, True, True, False, False))
        Assert.Equal(PE.None, oProber.Acknowledge())
        Dim lPort2 As Long = oStandIn.OutputPort(0, 2)
        ' The four groups of port (0, 2) start at bits 1, 5, 11 and 15 and must read 15, 0, 13 and
        ' 5.
        Assert.Equal({15L, 0, 13, 5}, {(lPort2 >> 1) And 15, (lPort2 >> 5) And 15, (lPort2 >> 11) And 15, (lPort2 >> 15) And 15})
        Assert.Equal(10, (oStandIn.OutputPort(0, 4) >> 2) And 15)
        ' Port 4 is checked under both first indices, at bit 2 for index 0 and at bit 6 for index
        ' 1.
        Assert.Equal(12, (oStandIn.OutputPort(1, 4) >> 6) And 15)
    End Sub

    <Fact>
    Public Sub MotorRateIsSet()
        Dim oProber As Prober = SharedTHP()
        Assert.Equal(PE.None, oProber.SetMotorRate(2000))
        ' SetStepsPerSecond returns a Boolean, not a ProberError like the other calls.
        Assert.True(oProber.SetStepsPerSecond(3000, 16000))
    End Sub

    <Fact>
    Public Sub AcknowledgeIsAnswered()
        Dim oStandIn As ProberStandIn = Nothing
        Dim oProber As Prober = Connect(PT.ProberAccess, oStandIn)
        Assert.Equal(PE.None, oProber.Acknowledge())
        ' A wrong reply, then none to the retry.
        oStandIn.Disturb("AK~", "x", "")
        Assert.Equal(PE.Timeout, oProber.Acknowledge())
    End Sub

    <Fact>
    Public Sub QueryVersionReadsTheFirmwareVersion()
        Dim sVersion As String = ""
        Assert.Equal(PE.None, Connect(PT.ProberAccessUSB).QueryVersion(sVersion))
        ' The USB model's firmware version comes back as the string 1.7.
        Assert.Equal("1.7", sVersion)
    End Sub

    <Fact>
    Public Sub SetProgramLocation0WritesWhatResetRuns()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim dZ As Double, dZ2 As Double
        ' After program location 0 is written, Z reads 71120. Reset then runs what was written,
        ' and Z ends at 142240.
        Assert.Equal(PE.None, oProber.SetProgramLocation0())
        Assert.Equal(PE.None, oProber.QueryZZ(dZ, dZ2))
        Assert.Equal(71120.0, dZ)
        Assert.Equal(PE.None, oProber.Reset())
        Assert.Equal(PE.None, oProber.QueryZZ(dZ, dZ2))
        Assert.Equal(142240.0, dZ)
    End Sub

    <Fact>
    Public Sub CalibrationSettingsAreStoredAndLoaded()
        Dim oStandIn As ProberStandIn = Nothing
        Dim oProber As Prober = Connect(PT.ProberAccessUSB, oStandIn)
        ' The calibration record is one comma-separated string that starts with the serial number.
        ' The getters return formatted strings, so each expected value is built with the same
        ' Format pattern.
        Assert.Equal(PE.None, oProber.SetCalibrationSettings(Secure, "555-0009,250,-500,500,0,2000,0,1000,2000,3000"))
        ' The first PX1 reply is lost, so the block is read whole from the resend.
        oStandIn.Disturb("PX", "")
        Assert.Equal(PE.None, oProber.GetCalibrationSettings())
        Assert.Equal({"555-0009", Format(0.0025, "0.000000"), Format(-0.005, "0.000000"), Format(10.05, "###0.000000"), Format(50.2, "###0.000000"), Format(-1000.0, "0.0"), Format(3000.0, "0.0")},
            {oProber.GetSerialNumber(), oProber.GetEncoderXCorrection(), oProber.GetEncoderYCorrection(), oProber.GetShortXResolutionFactor(), oProber.GetLongXResolutionFactor(), oProber.GetHomeX(), oProber.GetHomeZ()})

        oProber = Connect(PT.ProberTHP)
        ' For THP, a second string carries the Z items, and each getter returns head 1 and head 2
        ' joined by a bar.
        Assert.Equal(PE.None, oProber.SetCalibrationSettings(Secure, "670-0009,100,200,300,400,-500,0,0,0,1000,0,0,0,21000,11000,18000,12000", "10,20,100,0,8100,8200"))
        Assert.Equal(PE.None, oProber.GetCalibrationSettings())
        Assert.Equal({"670-0009", Format(0.0001, "0.000000") & "|" & Format(0.0003, "0.000000"), Format(0.0002, "0.000000") & "|" & Format(0.0004, "0.000000"),
            Format(0.00001, "0.000000") & "|" & Format(0.00002, "0.000000"), Format(99.95, "###0.000000") & "|" & Format(100, "###0.000000"),
            Format(100, "###0.000000") & "|" & Format(100, "###0.000000"), Format(0.5, "###0.000000") & "|" & Format(0.4, "###0.000000"),
            Format(25.41, "###0.000000") & "|" & Format(25.4, "###0.000000"), Format(-11000.0, "0.0") & "|" & Format(-12000.0, "0.0"), Format(8100.0, "0.0") & "|" & Format(8200.0, "0.0")},
            {oProber.GetSerialNumber(), oProber.GetEncoderXCorrection(), oProber.GetEncoderYCorrection(), oProber.GetEncoderZCorrection(), oProber.GetLongXResolutionFactor(),
             oProber.GetShortYResolutionFactor(), oProber.GetCorrectionXResolutionFactor(), oProber.GetZResolutionFactor(), oProber.GetHomeY(), oProber.GetHomeZ()})

        ' A blank Z item fails the load and leaves the XY controller selected for what follows.
        Dim daBefore(3) As Double, daAfter(3) As Double
        oProber.EnabledProbes(True, True)
        Assert.Equal(PE.None, oProber.MoveXYXYDistanceCal(Secure, 1000, 2000, 3000, 4000))
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, daBefore(0), daBefore(1), daBefore(2), daBefore(3)))
        Assert.Equal(PE.None, oProber.SetCalibrationSettings(Secure, "670-0009,100,200,300,400,-500,0,0,0,1000,0,0,0,21000,11000,18000,12000", "10,,100,0,8100,8200"))
        ' The blank Z item makes the load report Calibration, even though storing that string
        ' succeeded.
        Assert.Equal(PE.Calibration, oProber.GetCalibrationSettings())
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, daAfter(0), daAfter(1), daAfter(2), daAfter(3)))
        ' Positions read before and after the failed load match, so the failure leaves the XY
        ' reading unchanged.
        Assert.Equal(daBefore, daAfter)
    End Sub

    <Fact>
    Public Sub THPCalibrationBlocksAreStoredAndReadBack()
        Dim oProber As Prober = SharedTHP()
        Dim sInfo As String = ""
        ' Each block reads back padded with spaces to a fixed width that depends on the location:
        ' 240 here, 120 for location 3 and 200 for location 29.
        Assert.Equal(PE.None, oProber.SetCalibrationLocation(Secure, 0, 40, "12,34"))
        Assert.Equal(PE.None, oProber.GetCalibrationLocation(Secure, 0, 40, sInfo))
        Assert.Equal("12,34".PadRight(240), sInfo)
        ' Of the four crosshair values, the second is what location 3 holds afterwards.
        Assert.Equal(PE.None, oProber.SetCalibrationCrosshairs(Secure, "1", "2", "3", "4"))
        Assert.Equal(PE.None, oProber.GetCalibrationLocation(Secure, 0, 3, sInfo))
        Assert.Equal("2".PadRight(120), sInfo)
        ' The offsets given with these indices are stored in location 29.
        Assert.Equal(PE.None, oProber.SetCalibrationPointOffsets(Secure, 1, 0, 1, 1, "5,6"))
        Assert.Equal(PE.None, oProber.GetCalibrationLocation(Secure, 0, 29, sInfo))
        Assert.Equal("5,6".PadRight(200), sInfo)
    End Sub

    <Fact>
    Public Sub ClearEncodersZeroesTheChosenAxes()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim dX As Double = 10000, dY As Double = 20000
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        ' Only the first flag is set, so X reads 0 while Y keeps 20000.
        Assert.Equal(PE.None, oProber.ClearEncoders(Secure, True, False, False, False, False, False))
        Assert.Equal(PE.None, oProber.QueryXY(dX, dY))
        Assert.Equal({0.0, 20000}, {dX, dY})

        Dim dX2 As Double, dY2 As Double, dZ As Double, dZ2 As Double
        oProber = SharedTHP()
        ' Lowering both Z first makes their encoders nonzero, so a cleared axis can be told apart
        ' from one left alone.
        Assert.Equal(PE.None, oProber.MoveZZDistanceCal(Secure, -2540, -2540))
        Assert.Equal(PE.None, oProber.ClearEncoders(Secure, False, True, True, True, False, False))
        Assert.Equal(PE.None, oProber.QueryXYXYCal(Secure, dX, dY, dX2, dY2))
        Assert.Equal(PE.None, oProber.QueryZZ(dZ, dZ2))
        ' These flags zero Y1, X2 and Z1, while Z2 keeps its moved value.
        Assert.Equal({0.0, 0, 0}, {dY, dX2, dZ})
        Assert.NotEqual(0.0, dZ2)
    End Sub

    <Fact>
    Public Sub CalibrationSetInMemoryIsReadBack()
        SharedTHP()
        Dim oProber As Prober = Init(PT.ProberTHP, 5)
        Assert.Equal(PE.None, oProber.SetZ1Cal(Secure, 0.5, 0.6, 1234))
        Assert.Equal(PE.None, oProber.SetZ2Cal(Secure, 0.25, -0.4, 4321))
        Assert.Equal(PE.None, oProber.SetZ1CalXY(Secure, 0.1, 0.2, 10, 20, 0.1, 0.6, 111, 222))
        Assert.Equal(PE.None, oProber.SetZ2CalXY(Secure, 0.3, 0.4, 30, 40, 0.1, 0.6, 333, 444))
        Dim F As Func(Of Double, Double, String) = Function(d1, d2) Format(d1, "###0.000000") & "|" & Format(d2, "###0.000000")
        ' Each expected pair is head 1, a bar, then head 2. Encoder Z comes from the first
        ' SetZ1Cal and SetZ2Cal arguments, and Z resolution is 25.4 plus their second arguments,
        ' giving 26 and 25. Long X is 100 plus the third XY-call argument (110, 130), and both Y
        ' factors are 100 plus the fourth (120, 140). Home Z comes from the last Z argument, and
        ' home X and Y from the last two XY arguments.
        Assert.Equal({F(0.5, 0.25), F(26, 25), F(110, 130), F(120, 140), F(120, 140), F(0.5, 0.5), F(1, 1), F(0.1, 0.3),
                      Format(1234.0, "0.0") & "|" & Format(4321.0, "0.0"), Format(111.0, "0.0") & "|" & Format(333.0, "0.0"), Format(222.0, "0.0") & "|" & Format(444.0, "0.0")},
            {oProber.GetEncoderZCorrection(), oProber.GetZResolutionFactor(), oProber.GetLongXResolutionFactor(), oProber.GetShortYResolutionFactor(),
             oProber.GetLongYResolutionFactor(), oProber.GetCorrectionXResolutionFactor(), oProber.GetCorrectionYResolutionFactor(), oProber.GetEncoderXCorrection(),
             oProber.GetHomeZ(), oProber.GetHomeX(), oProber.GetHomeY()})
    End Sub

    <Fact>
    Public Sub ModelLimitsAndDefaultsFollowTheModelAndTheMountedNFSAs()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        ' The Access values are X and Y travel, Z travel for the Top, Base and None slots (None
        ' allows 0), then the X offset default, Y offset maximum and Z offset maximum.
        Assert.Equal({419100.0, 330200, -30162, -68262, 0, 30480, 76200, -31800},
            {oProber.GetMaximumXTravelMicrons(), oProber.GetMaximumYTravelMicrons(), oProber.GetMaximumZTravelMicrons(Prober.ProberSlot.Top),
             oProber.GetMaximumZTravelMicrons(Prober.ProberSlot.Base), oProber.GetMaximumZTravelMicrons(Prober.ProberSlot.None),
             oProber.GetXOffsetDefault(), oProber.GetYOffsetMaximum(), oProber.GetZOffsetMaximum()})
        ' Lowering the X limit makes a 300000 target clamp to 200000, which is written back into
        ' dX.
        oProber.SetMaximumXTravelMicrons(200000)
        Dim dX As Double = 300000, dY As Double = 0
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        Assert.Equal(200000.0, dX)

        Dim dDeltaX As Double, dDeltaY As Double, dDeltaZ As Double
        SharedTHP()
        oProber = Init(PT.ProberTHP, 5, False, True)
        ' GetOffetDeltaDefaults fills the three deltas by reference, and they are checked with the
        ' other THP defaults below.
        oProber.GetOffetDeltaDefaults(dDeltaX, dDeltaY, dDeltaZ)
        Assert.Equal({260990.0, 457200, 32000, -44000, 60940, 83640, 376060, -79600, 0},
            {oProber.GetMaximumXTravelMicrons(), oProber.GetMaximumYTravelMicrons(), oProber.GetXOffsetDefault(), oProber.GetYOffsetDefault(),
             oProber.GetXOffsetDefault2(), oProber.GetYOffsetDefault2(), dDeltaX, dDeltaY, dDeltaZ})
    End Sub

    <Fact>
    Public Sub HeadFramesConvertBothWays()
        Dim oProber As New Prober
        Dim dX As Double = 10000, dY As Double = 2000
        oProber.SetOffetDeltas(45500, 12500, 0, 1000, 3000)
        ' The expected values follow X1 = 45500 − X2 and Y1 = 12500 + Y2, so (10000, 2000) becomes
        ' (35500, 14500).
        oProber.ConvertXY2ToXY1(dX, dY)
        Assert.Equal({35500.0, 14500}, {dX, dY})
        ' Converting back restores (10000, 2000), so the two conversions are inverses.
        oProber.ConvertXY1ToXY2(dX, dY)
        Assert.Equal({10000.0, 2000}, {dX, dY})
        ' With True, the last two deltas take over: -9000 = 1000 − 10000 and 5000 = 3000 + 2000.
        oProber.ConvertXY2ToXY1(dX, dY, True)
        Assert.Equal({-9000.0, 5000}, {dX, dY})
        oProber.ConvertXY1ToXY2(dX, dY, True)
        Assert.Equal({10000.0, 2000}, {dX, dY})
    End Sub

    <Fact>
    Public Sub ErrorMessageNamesTheError()
        Dim oProber As New Prober
        Assert.Equal("No Error", oProber.ErrorMessage(PE.None))
        Assert.StartsWith("Prober Not Initialized", oProber.ErrorMessage(PE.NotInit))
        Assert.StartsWith("The positions are not valid", oProber.ErrorMessage(PE.InvalidPositions))
        ' A code outside the enum still gets a message, which starts with Undefined Error.
        Assert.StartsWith("Undefined Error", oProber.ErrorMessage(CType(99, PE)))
    End Sub

    <Fact>
    Public Sub GetImagePixelSizesGivesTheModelsCameraTable()
        Dim sMeasurement As String = "", sMeasurement2 As String = ""
        Dim oProber As New Prober
        Assert.True(oProber.GetImagePixelSizes(PT.ProberTHP, False, False, sMeasurement, sMeasurement2))
        ' Without the flags, the THP table has eight tab-separated values, and both output strings
        ' are the same.
        Assert.Equal(8, sMeasurement.Split(vbTab(0)).Length)
        Assert.Equal(sMeasurement, sMeasurement2)
        Assert.True(oProber.GetImagePixelSizes(PT.ProberAccessII1Pin, True, True, sMeasurement, sMeasurement2))
        Assert.StartsWith("34.28008" & vbTab, sMeasurement)
        ' A model with no camera table makes the call return False.
        Assert.False(oProber.GetImagePixelSizes(PT.None, True, True, sMeasurement, sMeasurement2))
    End Sub

    <Fact>
    Public Sub LoggingAppendsEachSendAndReceive()
        ' The log path is fixed. The file is deleted before the call so only this call's lines are
        ' searched, and afterwards so nothing is left behind.
        Const sLog As String = "c:\Logs\WorkstationLog.txt"
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim sVersion As String = ""
        IO.File.Delete(sLog)
        ' Logging is switched on only after Connect, so the file holds just the QueryVersion send
        ' and receive.
        oProber.constLogging = True
        Try
            Assert.Equal(PE.None, oProber.QueryVersion(sVersion))
            Dim sText As String = IO.File.ReadAllText(sLog)
            Assert.Contains("Send: [!QV0]", sText)
            Assert.Contains("Receive : [0107]", sText)
        Finally
            IO.File.Delete(sLog)
        End Try
    End Sub

End Class
