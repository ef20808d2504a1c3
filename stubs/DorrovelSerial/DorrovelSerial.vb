'==============================================================================
' Replacement for the maker's serial library DorrovelSerial, which is not to be
' had here. It holds only the members TaltaRio.Prober calls, written from those
' calls. There are no serial ports on these machines, so the bytes go over TCP,
' as through a serial device server: COM port n is the host:port held in the
' environment variable DORROVEL_COM<n>, e.g. DORROVEL_COM3=127.0.0.1:4003. The
' baud rate means nothing over TCP and is not checked.
'==============================================================================
Public Class DorrovelSerial

    Public Enum SerialError
        None = 0
        NotOpen
        Timeout
        Write
        Read
    End Enum

    Private Const miQuietMilliseconds As Integer = 100
    Private mClient As TcpClient
    Private msReceived As String = ""

    ''' <summary>
    ''' Prober passes Nothing and False; neither changes what this replacement does.
    ''' </summary>
    Public Sub New(ByVal oOwner As Object, ByVal bTrace As Boolean)
    End Sub

    ''' <summary>
    ''' Opens COM port iPort. A port with no DORROVEL_COM variable, or with nothing listening,
    ''' throws, and the port stays closed.
    ''' </summary>
    Public Sub SerialInit(ByVal iPort As Integer, ByVal iBaudRate As Integer)
        SerialClose()
        mClient = OpenPort(iPort)
    End Sub

    Public Function SerialIsOpen() As Boolean
        Return mClient IsNot Nothing AndAlso mClient.Connected
    End Function

    Public Sub SerialClose()
        If mClient IsNot Nothing Then mClient.Close()
        mClient = Nothing
        msReceived = ""
    End Sub

    Public Function SerialWriteData(ByVal sData As String) As SerialError
        If Not SerialIsOpen() Then Return SerialError.NotOpen
        Try
            Dim abData() As Byte = Encoding.ASCII.GetBytes(sData)
            mClient.GetStream().Write(abData, 0, abData.Length)
            Return SerialError.None
        Catch ex As Exception
            Return SerialError.Write
        End Try
    End Function

    ''' <summary>
    ''' Waits up to iTimeout ms for iLength characters. Characters past iLength wait for the next
    ''' read. iLength -1 returns what arrives until the line falls quiet. On a timeout sData holds
    ''' what did arrive.
    ''' </summary>
    Public Function SerialReadData(ByRef sData As String, ByVal iLength As Integer, ByRef sRead As String, ByVal iTimeout As Integer) As SerialError
        If Not SerialIsOpen() Then Return SerialError.NotOpen
        Try
            Dim dtEnd As Date = Now.AddMilliseconds(iTimeout)
            If iLength < 0 Then
                While msReceived = "" AndAlso Now < dtEnd
                    Receive(CInt(Math.Max(1, (dtEnd - Now).TotalMilliseconds)))
                End While
                While msReceived <> "" AndAlso Receive(miQuietMilliseconds)
                End While
                iLength = msReceived.Length
            Else
                While msReceived.Length < iLength AndAlso Now < dtEnd
                    Receive(CInt(Math.Max(1, (dtEnd - Now).TotalMilliseconds)))
                End While
            End If
            sRead = msReceived
            If msReceived = "" OrElse msReceived.Length < iLength Then
                sData = msReceived
                msReceived = ""
                Return SerialError.Timeout
            End If
            sData = msReceived.Substring(0, iLength)
            msReceived = msReceived.Substring(iLength)
            Return SerialError.None
        Catch ex As Exception
            sData = msReceived
            msReceived = ""
            Return SerialError.Read
        End Try
    End Function

    Public Function SerialClearReadBuffer() As SerialError
        If Not SerialIsOpen() Then Return SerialError.NotOpen
        Try
            While Receive(0)
            End While
            msReceived = ""
            Return SerialError.None
        Catch ex As Exception
            Return SerialError.Read
        End Try
    End Function

    ''' <summary>
    ''' Writes go out at once, so nothing is left unsent to drop.
    ''' </summary>
    Public Function SerialClearWriteBuffer() As SerialError
        If Not SerialIsOpen() Then Return SerialError.NotOpen
        Return SerialError.None
    End Function

    ''' <summary>
    ''' Tries COM1 to COM10 with the handshake "AK~ ", answered by "~", and sets iPort to the first
    ''' that answers. Where none does, iPort stays 0 and sErrorInfo says why. The ports it opens
    ''' are its own and are closed again.
    ''' </summary>
    Public Sub SerialFindProber(ByVal iBaudRate As Integer, ByRef iPort As Integer, ByRef sErrorInfo As String)
        Dim oProbe As DorrovelSerial
        Dim sAnswer As String = ""
        For iTry As Integer = 1 To 10
            oProbe = New DorrovelSerial(Nothing, False)
            Try
                oProbe.SerialInit(iTry, iBaudRate)
                If oProbe.SerialWriteData("AK~ ") = SerialError.None AndAlso
                    oProbe.SerialReadData(sAnswer, 1, "", 1000) = SerialError.None AndAlso sAnswer = "~" Then
                    iPort = iTry
                    Exit Sub
                End If
            Catch ex As Exception
            Finally
                oProbe.SerialClose()
            End Try
        Next
        sErrorInfo = "No prober answered on COM1 to COM10"
    End Sub

    Public Function ErrorMessage(ByVal eError As SerialError) As String
        Select Case eError
            Case SerialError.None
                Return "No Error"
            Case SerialError.NotOpen
                Return "Port not open"
            Case SerialError.Timeout
                Return "Read timed out"
            Case SerialError.Write
                Return "Write failed"
            Case SerialError.Read
                Return "Read failed"
        End Select
        Return "Undefined Error"
    End Function

    Private Shared Function OpenPort(ByVal iPort As Integer) As TcpClient
        Dim sAddress As String = Environment.GetEnvironmentVariable("DORROVEL_COM" & iPort)
        If String.IsNullOrEmpty(sAddress) Then Throw New IOException("COM" & iPort & " does not exist")
        Dim iColon As Integer = sAddress.LastIndexOf(":"c)
        Dim oClient As New TcpClient()
        oClient.NoDelay = True
        oClient.Connect(sAddress.Substring(0, iColon), CInt(sAddress.Substring(iColon + 1)))
        Return oClient
    End Function

    ''' <summary>
    ''' Waits up to iWait ms for bytes and adds them to what was received. False when none came.
    ''' </summary>
    Private Function Receive(ByVal iWait As Integer) As Boolean
        Dim oSocket As Socket = mClient.Client
        If Not oSocket.Poll(iWait * 1000, SelectMode.SelectRead) OrElse oSocket.Available = 0 Then Return False
        Dim abData(oSocket.Available - 1) As Byte
        Dim iCount As Integer = oSocket.Receive(abData)
        msReceived &= Encoding.ASCII.GetString(abData, 0, iCount)
        Return iCount > 0
    End Function

End Class
