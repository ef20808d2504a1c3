' Sets program location 0 on the prober by sending a fixed series of text commands over the serial
' port, with the series chosen by prober type and, for the custom type, by serial number.
' SetProgramLocation0 checks that the object is initialised and then dispatches to one routine.
' Each routine writes its commands in order through SendSerialCommand and stops at the first step
' that returns anything but ProberError.None, so later commands are never sent after a failure.
' SendSerialCommand and RecieveSerialData share the port object gSPort, the gbInit flag and
' gLastErrorInfo, which holds the text for the most recent failure. Close sends the Z axis back to
' the base slot, empties both buffers and closes the port, then clears gbInit so that later sends
' return NotInit.
Partial Public Class Prober

    ''' <summary>
    ''' Serial numbers that SetProgramlocation0Custom compares with msSerialNumber by exact string
    ''' equality to pick motor rates, travel values and the punch and hinge steps. A serial number
    ''' not in this list takes the Case Else branches, so a new unit needs its value added to each
    ''' Select Case in that routine to get the ZenbeDor behaviour.
    ''' </summary>
    Public Const constZenbeDor As String = "599-01003"
    Public Const constZenbeDorPCI1 As String = "599-01004"
    Public Const constZenbeDorUSB1 As String = "599-01005"
    Public Const constZenbeDorUSB2 As String = "599-01006"
    Public Const constZenbeDorUSB3 As String = "599-01007"
    Public Const constZenbeDorUSB4 As String = "599-01008"
    Public Const constZenbeDorUSB5 As String = "599-01010"
    Public Const constZenbeDorUSB6 As String = "599-01011"
    Public Const constZenbeDorUSB7 As String = "599-01012"

    ''' <summary>
    ''' Sends the program-location-0 sequence for the AccessUSB prober. Every command goes through
    ''' SendSerialCommand, which only writes, so the only point where the routine waits on the
    ''' device is the single-character read after SAV 1. The order matters because the WC and D
    ''' commands are what make the device finish one move before the next one is queued.
    ''' </summary>
    Private Function SetProgramlocation0AccessUSB() As ProberError
        Dim eError As ProberError
        Dim sData As String = ""


        Try

            eError = SendSerialCommand("PL0 ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("EN ")
            If eError <> ProberError.None Then Return eError

            'Turn off VDD power
            eError = SendSerialCommand("!IIO 2 %89 ")
            If eError <> ProberError.None Then Return eError

            'Move Z to Base
            eError = SendSerialCommand("RY ")
            If eError <> ProberError.None Then Return eError

            ' Rate 1200 is set between RY and RH, so it applies to the moves that follow; the rate
            ' is raised to 5000 only after LY further down.
            eError = SetMotorRate(1200)
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("RH %33 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 ")
            If eError <> ProberError.None Then Return eError

            ''Set DO2 (Line 1003 on Connector P1) to 1300 (Lower the Probe) ** See Note 1.
            eError = SendSerialCommand("OB 2 5 4 0 ")
            If eError <> ProberError.None Then Return eError

            ' This V1 value is then processed by MPY 0 and LE 0, so these three lines must stay
            ' together and in this order.
            eError = SendSerialCommand("V1 0 1 ")
            If eError <> ProberError.None Then Return eError

            'Multiply by 100
            eError = SendSerialCommand("MPY 0 ")
            If eError <> ProberError.None Then Return eError

            'Convert Hextofloat
            eError = SendSerialCommand("LE 0 WC ")
            If eError <> ProberError.None Then Return eError

            'Move  X To Pad_Depth
            eError = SendSerialCommand("V1 0 300 ")
            If eError <> ProberError.None Then Return eError


            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'LOAD probe location memory to working memory
            eError = SendSerialCommand("LD 0 WC ")
            If eError <> ProberError.None Then Return eError

            'Move Z down while looking for End of Travel
            eError = SendSerialCommand("V1 0 50 ")
            If eError <> ProberError.None Then Return eError

            'Loweringing the slider
            eError = SendSerialCommand("LY ")
            If eError <> ProberError.None Then Return eError

            eError = SetMotorRate(5000)
            If eError <> ProberError.None Then Return eError

            'Set ANG1 equals to 510.  This is the Slider's resting position.
            eError = SendSerialCommand("ANG1 ")
            If eError <> ProberError.None Then Return eError

            'Hinge the probe
            eError = SendSerialCommand("OB 2 11 8 0 ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("V2 3 1 2 1 ")
            If eError <> ProberError.None Then Return eError

            'Disable power  to VLSIP motors
            eError = SendSerialCommand("EY ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand(". ")
            If eError <> ProberError.None Then Return eError

            'Save Current Values into Memory
            eError = SendSerialCommand("SAV 1 ")
            If eError <> ProberError.None Then Return eError


            ' Waits up to 10000 ms for one character after SAV 1; the text read into sData is
            ' never inspected, so any single character counts as success and only a read error or
            ' timeout fails the routine.
            eError = RecieveSerialData(1, sData, 10000)
            If eError <> ProberError.None Then Return eError

            ' Reset runs only after the save reply has arrived; a failure in any earlier step
            ' returns before reaching it.
            eError = Reset()
            If eError <> ProberError.None Then Return eError

            Return ProberError.None

        Catch ex As Exception
            ' Only exceptions land here; step failures keep their own ProberError code and
            ' whatever gLastErrorInfo the failing helper set.
            gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'SetProgramlocation0AccessUSB

    ''' <summary>
    ''' Same command series as the AccessUSB routine with more waiting: an extra WC after the rate
    ''' change and after OB 2 5 4 0, D 500 WC pauses around the X move and the LD step, and an X
    ''' travel of 600 instead of 300. Everything after the LD step matches the AccessUSB routine.
    ''' </summary>
    Private Function SetProgramlocation0AccessII() As ProberError
        Dim eError As ProberError
        Dim sData As String = ""


        Try

            eError = SendSerialCommand("PL0 ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("EN ")
            If eError <> ProberError.None Then Return eError

            ''Turn off VDD power
            eError = SendSerialCommand("!IIO 2 %89 ")
            If eError <> ProberError.None Then Return eError

            'Move Z to Base
            eError = SendSerialCommand("RY ")
            If eError <> ProberError.None Then Return eError

            eError = SetMotorRate(1200)
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("RH %33 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 ")
            If eError <> ProberError.None Then Return eError

            ''Set DO2 (Line 1003 on Connector P1) to 1300 (Lower the Probe) ** See Note 1.
            eError = SendSerialCommand("OB 2 5 4 0 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("V1 0 1 ")
            If eError <> ProberError.None Then Return eError

            'Multiply by 100
            eError = SendSerialCommand("MPY 0 ")
            If eError <> ProberError.None Then Return eError

            'Convert Hextofloat
            eError = SendSerialCommand("LE 0 WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError

            'Move  X To Pad_Depth
            eError = SendSerialCommand("V1 0 600 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError

            'LOAD probe location memory to working memory
            eError = SendSerialCommand("LD 0 WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError

            'Move Z down while looking for End of Travel
            eError = SendSerialCommand("V1 0 50 ")
            If eError <> ProberError.None Then Return eError

            'Loweringing the slider
            eError = SendSerialCommand("LY ")
            If eError <> ProberError.None Then Return eError

            eError = SetMotorRate(5000)
            If eError <> ProberError.None Then Return eError

            'Set ANG1 equals to 510.  This is the Slider's resting position.
            eError = SendSerialCommand("ANG1 ")
            If eError <> ProberError.None Then Return eError

            'Hinge the probe
            eError = SendSerialCommand("OB 2 11 8 0 ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("V2 3 1 2 1 ")
            If eError <> ProberError.None Then Return eError

            'Disable power  to VLSIP motors
            eError = SendSerialCommand("EY ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand(". ")
            If eError <> ProberError.None Then Return eError

            'Save Current Values into Memory
            eError = SendSerialCommand("SAV 1 ")
            If eError <> ProberError.None Then Return eError

            eError = RecieveSerialData(1, sData, 10000)
            If eError <> ProberError.None Then Return eError

            eError = Reset()
            If eError <> ProberError.None Then Return eError

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'SetProgramlocation0AccessII


    ''' <summary>
    ''' Program-location-0 series for the custom prober type, with branches on msSerialNumber.
    ''' Worked cases: for constZenbeDorUSB3 it sets rate 20000, sends V1 0 905 and then rate 4000;
    ''' for an unlisted serial number it sets rate 1200, sends V1 0 50 and then rate 5000.
    ''' constZenbeDorPCI1 also sends MUC and MUD first, skips the hinge output, and sends MPC and
    ''' MPD instead of SAV 1 and the reply read.
    ''' </summary>
    Private Function SetProgramlocation0Custom() As ProberError
        Dim eError As ProberError
        Dim sData As String = ""


        Try

            ' Only constZenbeDorPCI1 retracts the punches first. All other serial numbers go
            ' straight to PL0.
            Select Case msSerialNumber
                Case constZenbeDorPCI1
                    'make both punches retract
                    eError = SendSerialCommand("MUC ")
                    If eError <> ProberError.None Then Return eError

                    eError = SendSerialCommand("MUD ")
                    If eError <> ProberError.None Then Return eError

            End Select

            eError = SendSerialCommand("PL0 ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("EN ")
            If eError <> ProberError.None Then Return eError

            ''Turn off VDD power
            eError = SendSerialCommand("!IIO 2 %89 ")
            If eError <> ProberError.None Then Return eError

            'Move Z to Base
            eError = SendSerialCommand("RY ")
            If eError <> ProberError.None Then Return eError

            ' The VLSIP and ZenbeDor serial numbers both use rate 20000. Any unlisted serial
            ' number gets 1200, the rate the AccessUSB and AccessII routines use.
            Select Case msSerialNumber
                Case constVLSIP1, constVLSIP2
                    eError = SetMotorRate(20000)
                Case constZenbeDor, constZenbeDorPCI1, constZenbeDorUSB1, constZenbeDorUSB2, constZenbeDorUSB3, constZenbeDorUSB4, constZenbeDorUSB5, constZenbeDorUSB6, constZenbeDorUSB7
                    eError = SetMotorRate(20000)
                Case Else
                    eError = SetMotorRate(1200)
            End Select

            ' One check after the Select Case covers whichever of the three SetMotorRate calls
            ' ran.
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("RH %33 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 ")
            If eError <> ProberError.None Then Return eError

            ''Set DO2 (Line 1003 on Connector P1) to 1300 (Lower the Probe) ** See Note 1.
            eError = SendSerialCommand("OB 2 5 4 0 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("V1 0 1 ")
            If eError <> ProberError.None Then Return eError

            'Multiply by 100
            eError = SendSerialCommand("MPY 0 ")
            If eError <> ProberError.None Then Return eError

            'Convert Hextofloat
            eError = SendSerialCommand("LE0 WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError

            'Move  X To Pad_Depth
            eError = SendSerialCommand("V1 0 6000 ")
            If eError <> ProberError.None Then Return eError

            'Wait for carrage to stop moving
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError


            'LOAD probe location memory to working memory
            eError = SendSerialCommand("LD0 WC ")
            If eError <> ProberError.None Then Return eError

            'Wait command to delay for 500ms
            eError = SendSerialCommand("D 500 WC ")
            If eError <> ProberError.None Then Return eError

            'Move Z down while looking for End of Travel
            Select Case msSerialNumber
                Case constZenbeDor, constZenbeDorPCI1, constZenbeDorUSB1, constZenbeDorUSB2, constZenbeDorUSB3, constZenbeDorUSB4, constZenbeDorUSB5, constZenbeDorUSB6, constZenbeDorUSB7
                    ' ZenbeDor units use 905 for this Z move, and every other serial number uses
                    ' 50, the value the AccessUSB and AccessII routines send.
                    eError = SendSerialCommand("V1 0 905 ")
                Case Else
                    eError = SendSerialCommand("V1 0 50 ")
            End Select


            ' The error check sits after End Select so that it covers both V1 branches.
            If eError <> ProberError.None Then Return eError

            'Loweringing the slider
            eError = SendSerialCommand("LY ")
            If eError <> ProberError.None Then Return eError

            'verify SetMotorRate for slider
            Select Case msSerialNumber
                Case constZenbeDor, constZenbeDorPCI1, constZenbeDorUSB1, constZenbeDorUSB2, constZenbeDorUSB3, constZenbeDorUSB4, constZenbeDorUSB5, constZenbeDorUSB6, constZenbeDorUSB7
                    ' ZenbeDor units use 4000 for the slider, and every other serial number uses
                    ' 5000 as in the other two routines.
                    eError = SetMotorRate(4000)
                Case Else
                    eError = SetMotorRate(5000)
            End Select

            If eError <> ProberError.None Then Return eError

            'Set ANG1 equals to 510.  This is the Slider's resting position.
            eError = SendSerialCommand("ANG1 ")
            If eError <> ProberError.None Then Return eError


            Select Case msSerialNumber
                Case constZenbeDorPCI1
                    ' PCI unit doesn't have output for Hinge so skip to unhinge it
                Case Else
                    'Hinge the probe
                    eError = SendSerialCommand("OB 2 11 8 0 ")
                    If eError <> ProberError.None Then Return eError
            End Select

            ' WC is sent on every path, including constZenbeDorPCI1, which sends no hinge command
            ' before it.
            eError = SendSerialCommand("WC ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand("V2 3 1 2 1 ")
            If eError <> ProberError.None Then Return eError

            'Disable power  to VLSIP motors
            eError = SendSerialCommand("EY ")
            If eError <> ProberError.None Then Return eError

            eError = SendSerialCommand(". ")
            If eError <> ProberError.None Then Return eError

            ' constZenbeDorPCI1 sends MPC and MPD here instead of SAV 1, so it never waits for a
            ' reply and goes straight to Reset. Every other serial number saves and then waits up
            ' to 10000 ms for one character.
            If msSerialNumber = constZenbeDorPCI1 Then
                eError = SendSerialCommand("MPC ")
                If eError <> ProberError.None Then Return eError

                eError = SendSerialCommand("MPD ")
                If eError <> ProberError.None Then Return eError
            Else
                'Save Current Values into Memory
                eError = SendSerialCommand("SAV 1 ")
                If eError <> ProberError.None Then Return eError

                eError = RecieveSerialData(1, sData, 10000)
                If eError <> ProberError.None Then Return eError
            End If

            eError = Reset()
            If eError <> ProberError.None Then Return eError

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'SetProgramlocation0Custom

    ''' <summary>
    ''' Public entry point: refuses to run before initialisation and then calls the routine that
    ''' matches ptProber. The THP and Access routines it calls are defined elsewhere in the class.
    ''' </summary>
    Public Function SetProgramLocation0() As ProberError

        Dim eError As ProberError = ProberError.None

        Try
            ' No command is written when gbInit is False; the caller gets NotInit, and
            ' gLastErrorInfo is left unchanged.
            If gbInit = False Then Return ProberError.NotInit

            ' A prober type that matches no Case, such as ProberType.None, leaves eError at its
            ' initial None, so the function returns success without sending anything.
            Select Case ptProber
                Case ProberType.ProberTHP
                    eError = SetProgramlocation0THP()
                Case ProberType.ProberAccess
                    eError = SetProgramlocation0Access()
                Case ProberType.ProberAccessUSB
                    eError = SetProgramlocation0AccessUSB()
                Case ProberType.ProberAccessII1Pin
                    eError = SetProgramlocation0AccessII()
                Case ProberType.ProberCustom
                    eError = SetProgramlocation0Custom()
            End Select

            If eError <> ProberError.None Then Return eError

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Set Program Location 0 Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'SetProgramlocation0


    ''' <summary>
    ''' Shuts the prober down. It moves to the base position only when a prober type is set and the
    ''' port object exists and is open; otherwise it just clears gbInit. The results of the move and
    ''' buffer clears are discarded, and any exception is swallowed, so Close never reports failure.
    ''' </summary>
    Public Sub Close()
        Try
            'Return to base
            If ptProber <> ProberType.None AndAlso gSPort IsNot Nothing AndAlso
                gSPort.SerialIsOpen = True Then
                ' The move runs while gbInit is still True, which lets any serial commands it
                ' sends pass the gbInit check in SendSerialCommand; clearing gbInit before this
                ' call would turn those sends into NotInit.
                MoveZZPosition(0, 0, ProberSlot.Base, False, False)
                ' Both buffers are emptied before SerialClose so that nothing left from the move
                ' is carried to the next time the port is opened.
                ClearSerialReadBuffer()
                ClearSerialWriteBuffer()
                gSPort.SerialClose()
            End If

            gbInit = False
        Catch
        End Try
        ' Also set after the Try block, so gbInit ends up False even when an exception skips the
        ' assignment inside it.
        gbInit = False
    End Sub

    ''' <summary>
    ''' Writes the command text unchanged; callers put the trailing space into each string
    ''' themselves. It does not read any reply, so a successful return means only that the port
    ''' accepted the write. A port error gives ProberError.Write with the port's own message, and an
    ''' exception gives SoftwareError.
    ''' </summary>
    Private Function SendSerialCommand(ByVal sCommand As String) As ProberError
        'Sends a command over the serial port

        Dim eSerialError As DorrovelSerial.DorrovelSerial.SerialError
        Dim iReadCount As Integer

        Try
            ' This check is what makes every step of the sequences above fail fast with NotInit
            ' after Close has run.
            If gbInit = False Then
                gLastErrorInfo = "Send Serial Command"
                Return ProberError.NotInit
            End If


            eSerialError = gSPort.SerialWriteData(sCommand)

            If eSerialError <> DorrovelSerial.DorrovelSerial.SerialError.None Then
                gLastErrorInfo = "Send Serial Command [" & sCommand & "] " &
                                  gSPort.ErrorMessage(eSerialError)
                Return ProberError.Write
            End If

            ' When constLogging is on, each entry opens the log file for append, writes one line
            ' and closes it again, so every line is on disk even if the program stops straight
            ' after the send.
            If constLogging Then
                tsStream = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString(Now.ToLongTimeString & " : " &
                                Now.Millisecond.ToString & " Send: [" &
                                sCommand & "]")
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If

            Return ProberError.None

        Catch ex As Exception

            ' The same append-and-close logging is used on the exception path before
            ' gLastErrorInfo is built.
            If constLogging Then
                tsStream = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString("Write Error [" & sCommand & " - " & iReadCount & "] " & Now.ToLongTimeString)
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If

            ' gLastErrorInfo records the command and its length, so a failure partway through a
            ' sequence shows which step stopped it.
            gLastErrorInfo = "Command [" & sCommand & "] Length = " & sCommand.Length &
                " Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'SendSerialCommand

    ''' <summary>
    ''' Reads up to iLength characters into sData, waiting up to iTimeout milliseconds (1000 by
    ''' default). Any port error, including a timeout, is returned as ProberError.Read.
    ''' gLastErrorInfo then holds the timeout, the text read so far and how many characters arrived,
    ''' for example Length = 1 with Length Read = 0 when nothing came back.
    ''' </summary>
    Private Function RecieveSerialData(ByVal iLength As Integer, ByRef sData As String, _
                                       Optional ByVal iTimeout As Integer = 1000) As ProberError
        'Recieves Data over the Serial Port

        Dim eSerialError As DorrovelSerial.DorrovelSerial.SerialError
        Dim sRead As String = ""

        Try

            If gbInit = False Then
                gLastErrorInfo = "Receive Serial Data"
                Return ProberError.NotInit
            End If

            If constLogging Then
                tsStream = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)
                WriteString(Now.ToLongTimeString() & " : " & Now.Millisecond.ToString & " Receive Data")
                tsStream.Flush()
                tsStream.Close()
                tsStream.Dispose()
            End If

            ' sData is passed through to the port's read, so the caller's variable receives the
            ' text; the local sRead is passed as another argument and is not used afterwards.
            eSerialError = gSPort.SerialReadData(sData, iLength, sRead, iTimeout)

            If eSerialError <> DorrovelSerial.DorrovelSerial.SerialError.None Then
                If constLogging Then
                    tsStream = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)
                    WriteString("Read Timeout [" & sData & " - " & iTimeout & " - " & sData.Length.ToString & "] " &
                                    Now.ToLongTimeString)
                    tsStream.Flush()
                    tsStream.Close()
                    tsStream.Dispose()
                End If
                ' The message uses sData after the failed read, so it shows whatever partial text
                ' the port left there.
                gLastErrorInfo = "Dorrovel Serial Error: " & gSPort.ErrorMessage(eSerialError) &
                    " Timeout = " & iTimeout & " Data [" & sData & "] Length = " &
                    iLength & " Length Read = " & sData.Length.ToString
                Return ProberError.Read
            Else
                If constLogging Then
                    tsStream = New System.IO.StreamWriter("c:\Logs\WorkstationLog.txt", True)
                    WriteString(Now.ToLongTimeString & " : " &
                                    Now.Millisecond.ToString & " Receive : [" &
                                    sData & "]")
                    tsStream.Flush()
                    tsStream.Close()
                    tsStream.Dispose()
                End If
            End If

            Return ProberError.None
        Catch ex As Exception
            gLastErrorInfo = "Receive Serial Data Error: " & ex.Message
            Return ProberError.SoftwareError
        End Try
    End Function 'RecieveSerialData

    ''' <summary>
    ''' Discards pending input on the port. Both a port error and an exception return ClearRead, so
    ''' the caller cannot tell them apart by the code alone; only gLastErrorInfo differs.
    ''' </summary>
    Private Function ClearSerialReadBuffer() As ProberError
        'Clears the serial read buffer

        Dim eSerialError As DorrovelSerial.DorrovelSerial.SerialError

        Try
            eSerialError = gSPort.SerialClearReadBuffer

            If eSerialError <> DorrovelSerial.DorrovelSerial.SerialError.None Then
                gLastErrorInfo = "Dorrovel Serial Error: " & gSPort.ErrorMessage(eSerialError)
                Return ProberError.ClearRead
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Clear Serial Read Buffer Error: " & ex.Message
            Return ProberError.ClearRead
        End Try
    End Function 'ClearSerialReadBuffer

    ''' <summary>
    ''' Discards pending output on the port. Both a port error and an exception return ClearWrite,
    ''' with gLastErrorInfo showing which of the two occurred.
    ''' </summary>
    Private Function ClearSerialWriteBuffer() As ProberError
        'Clears the serial write buffer

        Dim eSerialError As DorrovelSerial.DorrovelSerial.SerialError

        Try
            eSerialError = gSPort.SerialClearWriteBuffer

            If eSerialError <> DorrovelSerial.DorrovelSerial.SerialError.None Then
                gLastErrorInfo = "Dorrovel Serial Error: " & gSPort.ErrorMessage(eSerialError)
                Return ProberError.ClearWrite
            End If

            Return ProberError.None

        Catch ex As Exception
            gLastErrorInfo = "Clear Serial Write Buffer Error: " & ex.Message
            Return ProberError.ClearWrite
        End Try
    End Function 'ClearSerialWriteBuffer


End Class
