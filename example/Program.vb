' A host's part, and no more: connect, read, move head 1 to X and Y, read again, close.
' Usage: TaltaRioExample.exe <Access|AccessUSB|AccessII1Pin|Custom|THP> <COM port number> <X> <Y>
Module Program

    Private moProber As New Prober

    Sub Main(ByVal asArgs() As String)
        Dim sVersion As String = ""
        Dim dX1, dY1, dX2, dY2 As Double
        Dim ptModel As Prober.ProberType = CType([Enum].Parse(GetType(Prober.ProberType), "Prober" & asArgs(0)), Prober.ProberType)

        If Failed(moProber.Init(ptModel, CType(CInt(asArgs(1)), Prober.ProberPort))) Then Return
        moProber.EnabledProbes(True, True)
        If Not Failed(moProber.QueryVersion(sVersion)) Then Console.WriteLine("Version " & sVersion)
        Console.WriteLine("Serial number " & moProber.GetSerialNumber())
        If Not Failed(moProber.QueryXYXY(dX1, dY1, dX2, dY2)) Then Console.WriteLine("At X1 {0} Y1 {1} X2 {2} Y2 {3}", dX1, dY1, dX2, dY2)

        ' Head 2, where there is one, is asked to stay where it is.
        dX1 = CDbl(asArgs(2))
        dY1 = CDbl(asArgs(3))
        If Not Failed(moProber.MoveXYXYPosition(dX1, dY1, dX2, dY2)) AndAlso
            Not Failed(moProber.QueryXYXY(dX1, dY1, dX2, dY2)) Then
            Console.WriteLine("Moved to X1 {0} Y1 {1} X2 {2} Y2 {3}", dX1, dY1, dX2, dY2)
        End If
        moProber.Close()
    End Sub

    Private Function Failed(ByVal peError As Prober.ProberError) As Boolean
        If peError <> Prober.ProberError.None Then Console.WriteLine(moProber.ErrorMessage(peError))
        Return peError <> Prober.ProberError.None
    End Function

End Module
