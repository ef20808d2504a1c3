' Starts prober stand-ins in the test process, each reached as a COM port through DORROVEL_COM<n>.
' The tests run one at a time, since the COM ports are process-wide settings.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandIns

    Public Const Secure As String = "MFGRV1"
    Public Const ScratchPort As Integer = 6
    Private moSharedTHP As Prober
    Private moSharedTHPStandIn As ProberStandIn

    Public Function SerialOf(ByVal ptModel As Prober.ProberType) As String
        Select Case ptModel
            Case Prober.ProberType.ProberAccess
                Return "480-0001"
            Case Prober.ProberType.ProberAccessUSB
                Return "530-0002"
            Case Prober.ProberType.ProberAccessII1Pin
                Return "520-0003"
            Case Prober.ProberType.ProberCustom
                Return "599-0004"
        End Select
        Return "670-0005"
    End Function

    Public Function StartStandIn(ByVal ptModel As Prober.ProberType, ByVal sSerial As String, ByVal iPort As Integer) As ProberStandIn
        Dim oStandIn As New ProberStandIn(ptModel.ToString().Substring(6), sSerial)
        Environment.SetEnvironmentVariable("DORROVEL_COM" & iPort, "127.0.0.1:" & oStandIn.Start(0))
        Return oStandIn
    End Function

    ''' <summary>
    ''' A loopback address where nothing listens.
    ''' </summary>
    Public Function ClosedAddress() As String
        Dim oClosed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oClosed.Start()
        oClosed.Stop()
        Return oClosed.LocalEndpoint.ToString()
    End Function

    ''' <summary>
    ''' A Prober connected to a new stand-in of its model at the scratch port.
    ''' </summary>
    Public Function Connect(ByVal ptModel As Prober.ProberType, Optional ByRef oStandIn As ProberStandIn = Nothing, Optional ByVal bAccuracyErrors As Boolean = False) As Prober
        oStandIn = StartStandIn(ptModel, SerialOf(ptModel), ScratchPort)
        Return Init(ptModel, ScratchPort, bAccuracyErrors:=bAccuracyErrors)
    End Function

    Public Function Init(ByVal ptModel As Prober.ProberType, ByVal iPort As Integer, Optional ByVal bZ1NFSAMounted As Boolean = True, Optional ByVal bZ2NFSAMounted As Boolean = True, Optional ByVal bAccuracyErrors As Boolean = False) As Prober
        Dim oProber As New Prober
        Assert.Equal(Prober.ProberError.None, oProber.Init(ptModel, CType(iPort, Prober.ProberPort), True, bZ1NFSAMounted, "", bZ2NFSAMounted, False, bAccuracyErrors))
        Return oProber
    End Function

    ''' <summary>
    ''' The THP stand-in at COM5 and a Prober connected to it with both probes enabled, shared by
    ''' the tests that leave its settings as they are.
    ''' </summary>
    Public Function SharedTHP(Optional ByRef oStandIn As ProberStandIn = Nothing) As Prober
        If moSharedTHP Is Nothing Then
            moSharedTHPStandIn = StartStandIn(Prober.ProberType.ProberTHP, SerialOf(Prober.ProberType.ProberTHP), 5)
            moSharedTHP = Init(Prober.ProberType.ProberTHP, 5)
            moSharedTHP.EnabledProbes(True, True)
        End If
        oStandIn = moSharedTHPStandIn
        Return moSharedTHP
    End Function

End Module
