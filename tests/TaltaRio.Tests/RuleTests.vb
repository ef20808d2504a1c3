Imports PE = TaltaRio.Prober.ProberError
Imports PT = TaltaRio.Prober.ProberType

' The rules, branches and error paths the jobs rest on.
Public Class RuleTests

    <Fact>
    Public Sub CallsBeforeInitReturnNotInit()
        ' A Prober that has never been initialised answers every listed call with NotInit, whether
        ' the call queries, moves, switches motor power or reads settings.
        Dim oProber As New Prober
        Dim d1 As Double, d2 As Double, d3 As Double, d4 As Double, sText As String = ""
        Assert.Equal({PE.NotInit, PE.NotInit, PE.NotInit, PE.NotInit, PE.NotInit, PE.NotInit, PE.NotInit, PE.NotInit},
            {oProber.QueryXY(d1, d2), oProber.QueryZZ(d1, d2), oProber.MoveXYPosition(d1, d2), oProber.MoveXYXYPosition(d1, d2, d3, d4),
             oProber.MoveZZPosition(d1, d2, Prober.ProberSlot.Top), oProber.MotorPowerXY(True, True), oProber.QueryVersion(sText), oProber.GetCalibrationSettings()})
    End Sub

    <Fact>
    Public Sub SecureCallsRefuseAnyOtherCode()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim d As Double, sText As String = ""
        ' The lowercase form of Secure is refused as well, so the code check is case-sensitive.
        ' Every calibration call here, including ones with extreme distances, must give
        ' Calibration.
        Assert.All({oProber.MoveXYDistanceCal("mfgrv1", 1000, 0), oProber.MoveXYXYDistanceCal("", 1000, 0, 0, 0), oProber.MoveZZDistanceCal("x", -1000, 0),
            oProber.QueryXYXYCal("x", d, d, d, d), oProber.SetCalibrationSettings("x", sText), oProber.SetCalibrationLocation("x", 0, 40, ""),
            oProber.GetCalibrationLocation("x", 0, 40, sText), oProber.SetCalibrationCrosshairs("x", "", "", "", ""), oProber.SetCalibrationPointOffsets("x", 0, 0, 0, 0, ""),
            oProber.ClearEncoders("x", True, True, True, True, True, True), oProber.SetZ1Cal("x", 0, 0, 0), oProber.SetZ2Cal("x", 0, 0, 0),
            oProber.SetZ1CalXY("x", 0, 0, 0, 0, 0, 0, 0, 0), oProber.SetZ2CalXY("x", 0, 0, 0, 0, 0, 0, 0, 0)},
            Sub(peError) Assert.Equal(PE.Calibration, peError))
        ' The same variable is passed for both outputs, so the zero checked next is whichever
        ' coordinate QueryXY wrote last.
        Assert.Equal(PE.None, oProber.QueryXY(d, d))
        Assert.Equal(0.0, d)
    End Sub

    <Fact>
    Public Sub ASecondInitReturnsAlreadyInitAndKeepsTheProbersSerialNumber()
        Dim oProber As Prober = Connect(PT.ProberAccessUSB)
        ' Init on a Prober that is already initialised is refused, and the serial read at the
        ' first Init is still reported.
        Assert.Equal(PE.AlreadyInit, oProber.Init(PT.ProberAccessUSB, CType(ScratchPort, Prober.ProberPort)))
        Assert.Equal(SerialOf(PT.ProberAccessUSB), oProber.GetSerialNumber())
    End Sub

    <Fact>
    Public Sub InitOfAPortWithNoProberReturnsPortUnavailable()
        ' COM9 gets no address at all, and COM10 gets a loopback port with nothing listening. Both
        ' failures must surface as PortUnavailable.
        Environment.SetEnvironmentVariable("DORROVEL_COM9", Nothing)
        Environment.SetEnvironmentVariable("DORROVEL_COM10", ClosedAddress())
        Assert.Equal(PE.PortUnavailable, New Prober().Init(PT.ProberAccess, Prober.ProberPort.COM9))
        Assert.Equal(PE.PortUnavailable, New Prober().Init(PT.ProberTHP, Prober.ProberPort.COM10))
    End Sub

    <Fact>
    Public Sub InitOfAProberOfAnotherModelReturnsSerialNumber()
        StartStandIn(PT.ProberAccessII1Pin, SerialOf(PT.ProberAccessUSB), ScratchPort)
        Dim oProber As New Prober
        Assert.Equal(PE.SerialNumber, oProber.Init(PT.ProberAccessII1Pin, CType(ScratchPort, Prober.ProberPort)))
        Dim d As Double
        ' A rejected Init leaves the Prober uninitialised.
        Assert.Equal(PE.NotInit, oProber.QueryXY(d, d))
    End Sub

    <Fact>
    Public Sub ABlankCalibrationValueFailsInitOnlyWhileGetCalIsSet()
        Dim oProber As Prober = Connect(PT.ProberAccessUSB)
        Assert.Equal(PE.None, oProber.SetCalibrationSettings(Secure, "530-0002,,0,0,0,0,0,1,1,1"))
        oProber.Close()
        Assert.Equal(PE.Calibration, oProber.Init(PT.ProberAccessUSB, CType(ScratchPort, Prober.ProberPort)))
        Assert.Equal(PE.None, oProber.Init(PT.ProberAccessUSB, CType(ScratchPort, Prober.ProberPort), False))
    End Sub

    <Fact>
    Public Sub MovesAreClampedToTheTravel()
        Dim oProber As Prober = Connect(PT.ProberAccess)
        Dim dX As Double = -500, dY As Double = 999999
        ' MoveXYPosition writes the clamped target back through its arguments: X -500 becomes 0
        ' and Y 999999 becomes 330200.
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        Assert.Equal({0.0, 330200}, {dX, dY})
        Assert.Equal(PE.None, oProber.QueryXY(dX, dY))
        Assert.Equal({0.0, 330200}, {dX, dY})

        Dim dX1 As Double = 100000, dY1 As Double = 50000, dX2 As Double = 500000, dY2 As Double = -200000
        oProber = SharedTHP()
        ' Only the second pair is checked, and it is clamped from 500000, -200000 to 402000,
        ' -108000.
        Assert.Equal(PE.None, oProber.MoveXYXYPosition(dX1, dY1, dX2, dY2))
        Assert.Equal({402000.0, -108000}, {dX2, dY2})
        Assert.Equal(PE.None, oProber.QueryXYXY(dX1, dY1, dX2, dY2, True))
        Assert.Equal({0.0, 0}, {dX2, dY2})
    End Sub

    <Fact>
    Public Sub THPRefusesPairsTooCloseOrCrossedOver()
        SharedTHP()
        Dim oProber As Prober = Init(PT.ProberTHP, 5)
        Dim daBefore(3) As Double, daAfter(3) As Double
        oProber.EnabledProbes(True, True)
        Assert.Equal(PE.None, oProber.QueryXYXY(daBefore(0), daBefore(1), daBefore(2), daBefore(3)))
        ' The first X lies beyond the second, and the refused move must leave all four readings as
        ' they were.
        Assert.Equal(PE.InvalidPositions, oProber.MoveXYXYPosition(200000, 50000, 100000, 50000))
        Assert.Equal(PE.None, oProber.QueryXYXY(daAfter(0), daAfter(1), daAfter(2), daAfter(3)))
        Assert.Equal(daBefore, daAfter)
        Assert.False(oProber.ValidatePositions(100000, 50000, 110000, 50000))
        oProber.SetMinimumSpacing(0)
        Assert.True(oProber.ValidatePositions(100000, 50000, 110000, 50000))
        ' With spacing 0, pairs 10000 apart pass but pairs 1000 apart still fail.
        Assert.False(oProber.ValidatePositions(100000, 50000, 101000, 50000))
    End Sub

    <Fact>
    Public Sub MissedAccuracyIsAnErrorOnlyWhereInitAskedForIt()
        Dim oProber As Prober = Connect(PT.ProberAccess, Nothing, True)
        Dim dX As Double = 1000, dY As Double = 1000
        ' Init asked for accuracy errors here, so a missed target is reported as PositionAccuracy.
        Assert.Equal(PE.PositionAccuracy, oProber.MoveXYPosition(dX, dY))
        oProber.SetCorrectionSteps(2)
        oProber.SetAccuracy(15, 15)
        dX = 2000
        Assert.Equal(PE.None, oProber.MoveXYPosition(dX, dY))
        Assert.Equal(PE.None, Init(PT.ProberAccess, ScratchPort).MoveXYPosition(dX, dY))
    End Sub

End Class
