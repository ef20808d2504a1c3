' Plans and runs the XY moves of two probes so that they stay at least mdXYMinimumSpacing apart,
' converts coordinates between the two heads' frames, turns ProberError codes into text, and loads
' per-model motion and travel settings. MoveXYXYSegments does the main work. It splits each
' probe's path at the point FindDirectionChange supplies, measures leg and endpoint clearances
' with DistBetweenSegments, and picks an order of MoveXYXYDistance calls. If no order fits, it
' raises both Z axes, shifts both probes in X and tries once more. Shared fields tie the parts
' together: CustomProberSettings resets mdXYMinimumSpacing to 0, so SetMinimumSpacing has to run
' after it; SetOffetDeltas feeds both coordinate conversions; and catch blocks leave detail in
' gLastErrorInfo for ErrorMessage to append.
Partial Public Class Prober

    ''' <summary>
    ''' Moves probe 1 and probe 2 from their locations to their destinations using one of three
    ''' orders: a joint move, probe 1 first, or probe 2 first. A probe that moves second may take a
    ''' straight leg, an X-then-Y route or a Y-then-X route, and the first combination whose checked
    ''' clearances all exceed mdXYMinimumSpacing is used. Returns the first failing call's error,
    ''' InvalidPositions when no route is found, or SoftwareError if an exception is thrown.
    ''' </summary>
    Private Function MoveXYXYSegments(
  ByVal dX1Location As Double, ByVal dY1Location As Double,
  ByVal dX1Destination As Double, ByVal dY1Destination As Double,
  ByVal dX2Location As Double, ByVal dY2Location As Double,
  ByVal dX2Destination As Double, ByVal dY2Destination As Double) As ProberError

        Dim dX1Intersect As Double, dY1Intersect As Double
        Dim dX2Intersect As Double, dY2Intersect As Double
        Dim dX2Dest1 As Double, dY2Dest1 As Double
        ' Starting True lets the first pass that finds no route retreat once. The retreat sets
        ' this False, so a second such pass returns InvalidPositions. Every successful move branch
        ' sets it True, which ends the Do loop.
        Dim bValidPositions As Boolean = True
        ' Set once the Z heights have been saved and both Z axes moved. It keeps the
        ' save-and-raise step to the first retreat and tells the code after the loop to restore
        ' the saved heights.
        Dim bDHUp, bValidPosition1PreMove, bValidPosition1PostMove, bValidPosition2PostMove, bValidIntermediate1PreMove, bValidIntermediate1PostMove, bValidIntermediate2PreMove, bValidIntermediate2PostMove, bValidDestination1PreMove As Boolean
        Dim dZ1Location As Double, dZ2Location As Double
        Dim dNearX1, dNearY1, dNearX2, dNearY2 As Double
        ' Leg names used below: A runs from probe 1's location to its intersect and B from the
        ' intersect to its destination; C and D are the same for probe 2. Distances 1, 2, 4 and 5
        ' compare leg with leg, 0 to 15 compare a leg with a single point, and 16 to 23 compare an
        ' axis-aligned leg with the other probe's destination.
        Dim dSegment0Dist, dSegment1Dist, dSegment2Dist, dSegment3Dist, dSegment4Dist, dSegment5Dist, dSegment6Dist, dSegment7Dist, dSegment8Dist, dSegment9Dist, dSegment10Dist, dSegment11Dist, _
            dSegment12Dist, dSegment13Dist, dSegment14Dist, dSegment15Dist, dSegment16Dist, dSegment17Dist, dSegment18Dist, dSegment19Dist, dSegment20Dist, dSegment21Dist, dSegment22Dist, dSegment23Dist As Double
        Dim dPosition2X, dPosition2Y As Double
        Dim peError As ProberError
        Dim dX2SegmentLoc, dY2SegmentLoc, dX2SegmentDest, dY2SegmentDest As Double

        Try


            ' Cleared before the loop, so Z is saved and raised at most once across all retries.
            bDHUp = False
            ' Each pass rebuilds every leg and check from the current locations, because a retreat
            ' changes them through QueryXYXY.
            Do
                ' this will cover positions 3, 4 and 7 of figure in support files - probe pad end of other probe is within line clearance
                If FindDirectionChange(dX1Location, dY1Location, dX1Destination, dY1Destination, dX1Intersect, dY1Intersect) Then

                    ' this will cover positions 1 and 6 of figure in support files - probe pad start of other probe is within line clearance
                    If FindDirectionChange(dX2Location, dY2Location, dX2Destination, dY2Destination, dX2Intersect, dY2Intersect) Then

                        ' Each ValidatePositions call checks one pairing of probe 1 and probe 2
                        ' points that can occur while one probe waits. For example, the result
                        ' assigned two lines below, bValidPosition2PostMove, pairs probe 1's
                        ' destination with probe 2's start, which is the state after probe 1 has
                        ' moved first.
                        bValidIntermediate1PostMove = ValidatePositions(dX1Location, dY1Location, dX2Intersect, dY2Intersect)
                        bValidDestination1PreMove = ValidatePositions(dX1Location, dY1Location, dX2Destination, dY2Destination)
                        bValidIntermediate1PreMove = ValidatePositions(dX1Intersect, dY1Intersect, dX2Intersect, dY2Intersect)
                        bValidIntermediate2PreMove = ValidatePositions(dX1Intersect, dY1Intersect, dX2Destination, dY2Destination)
                        bValidPosition1PostMove = ValidatePositions(dX1Intersect, dY1Intersect, dX2Location, dY2Location)
                        bValidPosition2PostMove = ValidatePositions(dX1Destination, dY1Destination, dX2Location, dY2Location)

                        bValidIntermediate2PostMove = ValidatePositions(dX1Intersect, dY1Intersect, dX2Intersect, dY2Intersect)
                        bValidPosition1PreMove = ValidatePositions(dX1Destination, dY1Destination, dX2Intersect, dY2Intersect)

                        ' These copies of probe 2's location, destination and intersect are the
                        ' points the distance calls below are built from, and they are refreshed
                        ' on every pass.
                        dX2SegmentLoc = dX2Location
                        dY2SegmentLoc = dY2Location
                        dX2SegmentDest = dX2Destination
                        dY2SegmentDest = dY2Destination
                        dX2Dest1 = dX2Intersect
                        dY2Dest1 = dY2Intersect

                        'dSegment(origin's figure segment) (Probe1 loc, Probe2 loc)
                        'dSegment(origin's figure segment) (Probe1 loc, Probe2 dest)
                        'dSegment(origin's figure segment) (Probe1 dest, Probe2 loc)
                        'dSegment(origin's figure segment) (Probe1 dest, Probe2 dest)
                        'dSegment(origin's figure segment) (Probe1 loc, Probe1 dest)
                        'dSegment(origin's figure segment) (Probe1 loc, Probe2 loc)
                        'dSegment(origin's figure segment) (Probe1 loc, Probe2 dest)
                        'dSegment(origin's figure segment) (Probe1 dest, Probe2 dest)
                        'dSegment(origin's figure segment) (Probe2 loc, Probe2 dest)
                        'dSegment(origin's figure segment) (Probe2 loc, Probe1 dest)
                        'dSegment(origin's figure segment) (Position1)(Probe1 dest, Probe2 dest)
                        'dSegment(origin's figure segment) (Position2)(Probe1 loc, Probe2 loc)
                        'dSegment(origin's figure segment) (Position2)(Probe1 loc, Probe2 dest)
                        'dSegment(origin's figure segment) (Position2)(Probe1 dest, Probe2 dest)


                        dSegment1Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Intersect, dY1Intersect, dX2SegmentLoc, dY2SegmentLoc, dX2Dest1, dY2Dest1, dNearX1, dNearY1, dNearX2, dNearY2)

                        ' With the line above, these four give the closest approach between each
                        ' of A and B and each of C and D, which decides whether both probes can
                        ' travel at once.
                        dSegment2Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Intersect, dY1Intersect, dX2Dest1, dY2Dest1, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                        dSegment4Dist = DistBetweenSegments(dX1Intersect, dY1Intersect, dX1Destination, dY1Destination, dX2SegmentLoc, dY2SegmentLoc, dX2Dest1, dY2Dest1, dNearX1, dNearY1, dNearX2, dNearY2)

                        dSegment5Dist = DistBetweenSegments(dX1Intersect, dY1Intersect, dX1Destination, dY1Destination, dX2Dest1, dY2Dest1, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                        ' Joint move: all four leg pairs must be clear, and the intersect pairings
                        ' plus (probe 1 destination, probe 2 intersect) must be valid.
                        If (dSegment1Dist > mdXYMinimumSpacing And dSegment2Dist > mdXYMinimumSpacing And dSegment4Dist > mdXYMinimumSpacing And dSegment5Dist > mdXYMinimumSpacing And bValidIntermediate1PreMove And bValidIntermediate2PreMove And bValidPosition1PreMove) Then
                            ' Probe 2's X delta is location minus destination while its Y delta is
                            ' destination minus location, matching the mirrored X used by
                            ' ConvertXY2ToXY1. For example, a location X of 20000 and a
                            ' destination X of 15000 give +5000.
                            dPosition2X = dX2Location - dX2Destination
                            dPosition2Y = dY2Destination - dY2Location
                            ' A single call carries both deltas, so both probes move together.
                            ' Probe 1's delta is plain destination minus location.
                            peError = MoveXYXYDistance(dX1Destination - dX1Location, dY1Destination - dY1Location, dPosition2X, dPosition2Y, True, False)
                            If peError <> ProberError.None Then
                                MoveXYXYSegments = peError
                                Exit Function
                            End If


                            ' Marks success and so ends the loop.
                            bValidPositions = True
                        Else

                            ' Passing the same point twice as the second segment makes
                            ' DistBetweenSegments measure a leg against a single point. Here A is
                            ' measured against probe 2's parked start.
                            dSegment0Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Intersect, dY1Intersect, dX2SegmentLoc, dY2SegmentLoc, dX2SegmentLoc, dY2SegmentLoc, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment3Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Intersect, dY1Intersect, dX2Dest1, dY2Dest1, dX2Dest1, dY2Dest1, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment6Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Intersect, dY1Intersect, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment7Dist = DistBetweenSegments(dX1Intersect, dY1Intersect, dX1Destination, dY1Destination, dX2SegmentLoc, dY2SegmentLoc, dX2SegmentLoc, dY2SegmentLoc, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment8Dist = DistBetweenSegments(dX1Intersect, dY1Intersect, dX1Destination, dY1Destination, dX2Dest1, dY2Dest1, dX2Dest1, dY2Dest1, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment9Dist = DistBetweenSegments(dX1Intersect, dY1Intersect, dX1Destination, dY1Destination, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment10Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentLoc, dX2Dest1, dY2Dest1, dX1Location, dY1Location, dX1Location, dY1Location, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment11Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentLoc, dX2Dest1, dY2Dest1, dX1Intersect, dY1Intersect, dX1Intersect, dY1Intersect, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment12Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentLoc, dX2Dest1, dY2Dest1, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment13Dist = DistBetweenSegments(dX2Dest1, dY2Dest1, dX2SegmentDest, dY2SegmentDest, dX1Location, dY1Location, dX1Location, dY1Location, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment14Dist = DistBetweenSegments(dX2Dest1, dY2Dest1, dX2SegmentDest, dY2SegmentDest, dX1Intersect, dY1Intersect, dX1Intersect, dY1Intersect, dNearX1, dNearY1, dNearX2, dNearY2)

                            dSegment15Dist = DistBetweenSegments(dX2Dest1, dY2Dest1, dX2SegmentDest, dY2SegmentDest, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The X-only leg probe 1 takes first on an X-then-Y route (its
                            ' starting Y kept), measured against probe 2's destination; it pairs
                            ' with distance 21.
                            dSegment16Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Destination, dY1Location, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The Y-only leg probe 1 takes first on a Y-then-X route (its starting
                            ' X kept), measured against probe 2's destination; it pairs with
                            ' distance 20.
                            dSegment17Dist = DistBetweenSegments(dX1Location, dY1Location, dX1Location, dY1Destination, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The X-only first leg of probe 2's X-then-Y route, measured against
                            ' probe 1's destination; it pairs with distance 23.
                            dSegment18Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentLoc, dX2SegmentDest, dY2SegmentLoc, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The Y-only first leg of probe 2's Y-then-X route, measured against
                            ' probe 1's destination; it pairs with distance 22.
                            dSegment19Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentLoc, dX2SegmentLoc, dY2SegmentDest, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The second, X-only leg of probe 1's Y-then-X route, running at its
                            ' destination Y.
                            dSegment20Dist = DistBetweenSegments(dX1Location, dY1Destination, dX1Destination, dY1Destination, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The second, Y-only leg of probe 1's X-then-Y route, running at its
                            ' destination X.
                            dSegment21Dist = DistBetweenSegments(dX1Destination, dY1Location, dX1Destination, dY1Destination, dX2SegmentDest, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The second, X-only leg of probe 2's Y-then-X route, running at its
                            ' destination Y.
                            dSegment22Dist = DistBetweenSegments(dX2SegmentLoc, dY2SegmentDest, dX2SegmentDest, dY2SegmentDest, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' The second, Y-only leg of probe 2's X-then-Y route, running at its
                            ' destination X.
                            dSegment23Dist = DistBetweenSegments(dX2SegmentDest, dY2SegmentLoc, dX2SegmentDest, dY2SegmentDest, dX1Destination, dY1Destination, dX1Destination, dY1Destination, dNearX1, dNearY1, dNearX2, dNearY2)

                            ' Probe 1 first: A and B must clear probe 2's start, both of probe 1's
                            ' stops must be valid beside it, and probe 2 then needs one clear
                            ' route to probe 1's destination. VB's And binds tighter than Or, so
                            ' the last group reads as (12, 15 and valid) Or (18 and 23) Or (22 and
                            ' 19).
                            If (dSegment0Dist > mdXYMinimumSpacing And dSegment7Dist > mdXYMinimumSpacing And (bValidPosition1PostMove And bValidPosition2PostMove) And (dSegment12Dist > mdXYMinimumSpacing And dSegment15Dist > mdXYMinimumSpacing And bValidPosition1PreMove Or (dSegment18Dist > mdXYMinimumSpacing And dSegment23Dist > mdXYMinimumSpacing Or dSegment22Dist > mdXYMinimumSpacing And dSegment19Dist > mdXYMinimumSpacing))) Then

                                ' Probe 1 travels its whole delta while probe 2's deltas are zero.
                                peError = MoveXYXYDistance(dX1Destination - dX1Location, dY1Destination - dY1Location, 0, 0, True, False)
                                If peError <> ProberError.None Then
                                    MoveXYXYSegments = peError
                                    Exit Function
                                End If

                                ' Straight route for probe 2, tried before the two axis-split
                                ' routes.
                                If (dSegment12Dist > mdXYMinimumSpacing And dSegment15Dist > mdXYMinimumSpacing And bValidPosition1PreMove) Then
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    peError = MoveXYXYDistance(0, 0, dPosition2X, dPosition2Y, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    bValidPositions = True

                                ElseIf dSegment18Dist > mdXYMinimumSpacing And dSegment23Dist > mdXYMinimumSpacing Then
                                    ' X-then-Y route: probe 2 moves along X at its starting Y,
                                    ' then along Y. Its deltas are computed with the same mirrored
                                    ' X sign as the joint move.
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    ' Only probe 2's X delta is passed here, so it keeps its Y for
                                    ' this step.
                                    peError = MoveXYXYDistance(0, 0, dPosition2X, 0, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    ' The Y step runs second, matching leg 23, which lies at the
                                    ' destination X.
                                    peError = MoveXYXYDistance(0, 0, 0, dPosition2Y, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If

                                    bValidPositions = True
                                ElseIf dSegment22Dist > mdXYMinimumSpacing And dSegment19Dist > mdXYMinimumSpacing Then
                                    ' Y-then-X route: probe 2's Y step comes first, matching leg
                                    ' 19, then its X step runs along leg 22.
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    peError = MoveXYXYDistance(0, 0, 0, dPosition2Y, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    peError = MoveXYXYDistance(0, 0, dPosition2X, 0, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If

                                    bValidPositions = True
                                Else
                                    If Not bValidPositions Then
                                        MoveXYXYSegments = ProberError.InvalidPositions
                                        Exit Function
                                    End If
                                    If Not bDHUp Then
                                        peError = QueryZZ(dZ1Location, dZ2Location, -1)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        peError = MoveZZPosition(0, 0, ProberSlot.Base, False, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        bDHUp = True
                                    End If

                                    peError = MoveXYXYDistance(-mdXYMinimumSpacing, 0, -mdXYMinimumSpacing, 0, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    peError = QueryXYXY(dX1Location, dY1Location, dX2Location, dY2Location, False, -1, True)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    bValidPositions = False

                                End If
                            Else

                                ' Probe 2 first: C and D must clear probe 1's start, and probe 1's
                                ' location must be valid beside both probe 2's intersect and its
                                ' destination.
                                If (dSegment10Dist > mdXYMinimumSpacing And dSegment13Dist > mdXYMinimumSpacing And (bValidIntermediate1PostMove And bValidDestination1PreMove)) Then
                                    dPosition2X = dX2Location - dX2Destination
                                    dPosition2Y = dY2Destination - dY2Location
                                    ' Probe 2 moves all the way before any check on probe 1's
                                    ' route, so a retreat below starts from probe 2's new
                                    ' position.
                                    peError = MoveXYXYDistance(0, 0, dPosition2X, dPosition2Y, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    ' Straight route for probe 1, requiring A and B to clear probe
                                    ' 2's destination.
                                    If (dSegment6Dist > mdXYMinimumSpacing And dSegment9Dist > mdXYMinimumSpacing And bValidIntermediate2PreMove) Then

                                        peError = MoveXYXYDistance(dX1Destination - dX1Location, dY1Destination - dY1Location, 0, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        bValidPositions = True
                                    ElseIf dSegment16Dist > mdXYMinimumSpacing And dSegment21Dist > mdXYMinimumSpacing Then
                                        ' X-then-Y route for probe 1, cleared by distances 16 and
                                        ' 21.
                                        peError = MoveXYXYDistance(dX1Destination - dX1Location, 0, 0, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        peError = MoveXYXYDistance(0, dY1Destination - dY1Location, 0, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        bValidPositions = True
                                    ElseIf dSegment20Dist > mdXYMinimumSpacing And dSegment17Dist > mdXYMinimumSpacing Then

                                        ' Y-then-X route for probe 1, cleared by distances 17 and
                                        ' 20.
                                        peError = MoveXYXYDistance(0, dY1Destination - dY1Location, 0, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        peError = MoveXYXYDistance(dX1Destination - dX1Location, 0, 0, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        bValidPositions = True
                                    Else
                                        ' A second pass that finds no route ends here, so the
                                        ' retreat is tried only once.
                                        If Not bValidPositions Then
                                            MoveXYXYSegments = ProberError.InvalidPositions
                                            Exit Function
                                        End If
                                        If Not bDHUp Then
                                            ' Saves both current Z heights into dZ1Location and
                                            ' dZ2Location so the code after the loop can put them
                                            ' back.
                                            peError = QueryZZ(dZ1Location, dZ2Location, -1)
                                            If peError <> ProberError.None Then
                                                MoveXYXYSegments = peError
                                                Exit Function
                                            End If
                                            ' Sends both Z axes to 0 in the Base slot before any
                                            ' XY shift.
                                            peError = MoveZZPosition(0, 0, ProberSlot.Base, False, False)
                                            If peError <> ProberError.None Then
                                                MoveXYXYSegments = peError
                                                Exit Function
                                            End If
                                            bDHUp = True
                                        End If

                                        ' Shifts both probes by minus the spacing in X. With
                                        ' spacing index 0 each X delta is -1905.
                                        peError = MoveXYXYDistance(-mdXYMinimumSpacing, 0, -mdXYMinimumSpacing, 0, True, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        ' Reloads all four location variables, so the next pass
                                        ' plans from where the probes actually ended up.
                                        peError = QueryXYXY(dX1Location, dY1Location, dX2Location, dY2Location, False, -1, True)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If

                                        ' Arms the guard above so that a further failure returns
                                        ' InvalidPositions.
                                        bValidPositions = False

                                    End If
                                Else
                                    ' Neither probe can move first from here, so the same single
                                    ' retreat is tried before giving up.
                                    If Not bValidPositions Then
                                        MoveXYXYSegments = ProberError.InvalidPositions
                                        Exit Function
                                    End If
                                    If Not bDHUp Then
                                        peError = QueryZZ(dZ1Location, dZ2Location, -1)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        peError = MoveZZPosition(0, 0, ProberSlot.Base, False, False)
                                        If peError <> ProberError.None Then
                                            MoveXYXYSegments = peError
                                            Exit Function
                                        End If
                                        bDHUp = True
                                    End If

                                    peError = MoveXYXYDistance(-mdXYMinimumSpacing, 0, -mdXYMinimumSpacing, 0, True, False)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If
                                    peError = QueryXYXY(dX1Location, dY1Location, dX2Location, dY2Location, False, -1, True)
                                    If peError <> ProberError.None Then
                                        MoveXYXYSegments = peError
                                        Exit Function
                                    End If

                                    bValidPositions = False

                                End If
                            End If
                        End If
                    Else
                        ' Reached when FindDirectionChange reports false for probe 2's path; no
                        ' moves are attempted.
                        MoveXYXYSegments = ProberError.InvalidPositions
                        Exit Function
                    End If


                Else
                    ' Reached when FindDirectionChange reports false for probe 1's path.
                    MoveXYXYSegments = ProberError.InvalidPositions
                    Exit Function
                End If
            Loop While Not bValidPositions
            ' Restores the Z heights saved before the first retreat, once the XY moves have
            ' finished.
            If bDHUp Then
                peError = MoveZZPosition(dZ1Location, dZ2Location, ProberSlot.Base, False, False)
                If peError <> ProberError.None Then
                    MoveXYXYSegments = peError
                    Exit Function
                End If
            End If


        Catch ex As Exception
            ' The message is kept for ErrorMessage, which appends gLastErrorInfo to the
            ' SoftwareError text.
            gLastErrorInfo = "Move XYXY Segments Error: " & ex.Message
            MoveXYXYSegments = ProberError.SoftwareError

        End Try


    End Function
    ''' <summary>
    ''' Maps a head 2 coordinate into head 1's frame in place. X is mirrored about the offset and
    ''' the offset is added to Y. With X and Y offsets of 45500 and 12500, (10000, 2000) becomes
    ''' (35500, 14500).
    ''' </summary>
    Public Function ConvertXY2ToXY1(ByRef dX As Double, ByRef dY As Double, Optional ByVal bProbe As Boolean = False) As Boolean

        ' bProbe selects the probe offset pair instead of the general pair; both pairs are set by
        ' SetOffetDeltas.
        If bProbe = True Then
            ' Mirroring twice gives back the original X, since offset - (offset - x) = x. Only the
            ' sign of the Y offset differs from the reverse conversion.
            dX = mdOffsetDeltaProbeX - dX
            dY = dY + mdOffsetDeltaProbeY
        Else
            dX = mdOffsetDeltaX - dX

            dY = dY + mdOffsetDeltaY
        End If

        ' Returns True on every path, so the result carries no status.
        ConvertXY2ToXY1 = True

    End Function

    ''' <summary>
    ''' Maps a head 1 coordinate into head 2's frame in place, the inverse of ConvertXY2ToXY1: X is
    ''' mirrored about the offset and the offset is taken off Y. With the same offsets, (35500,
    ''' 14500) becomes (10000, 2000). Always returns True.
    ''' </summary>
    Public Function ConvertXY1ToXY2(ByRef dX As Double, ByRef dY As Double, Optional ByVal bProbe As Boolean = False) As Boolean
        If bProbe = True Then
            dX = mdOffsetDeltaProbeX - dX
            dY = dY - mdOffsetDeltaProbeY
        Else
            dX = mdOffsetDeltaX - dX
            dY = dY - mdOffsetDeltaY
        End If
        ConvertXY1ToXY2 = True
    End Function

    ''' <summary>
    ''' Builds user-facing text for a ProberError code. Every case except None appends
    ''' gLastErrorInfo on a new line, so the text can carry the detail a catch block recorded.
    ''' </summary>
    Public Function ErrorMessage(ByVal ceError As ProberError) As String
        Try
            Select Case ceError

                Case ProberError.AlreadyInit
                    ErrorMessage = "Prober Already Initialized" & vbCrLf & gLastErrorInfo
                Case ProberError.Calibration
                    ErrorMessage = "Prober Not Calibrated. Contact Dorrovel." & vbCrLf & gLastErrorInfo
                Case ProberError.ClearRead
                    ErrorMessage = "Unable to clear Read Buffer" & vbCrLf & gLastErrorInfo
                Case ProberError.ClearWrite
                    ErrorMessage = "Unable to clear Write Buffer" & vbCrLf & gLastErrorInfo
                Case ProberError.InitFailure
                    ErrorMessage = "Prober Initialize Failure" & vbCrLf & gLastErrorInfo
                Case ProberError.InvalidParameter
                    ErrorMessage = "Parameters passed to the function were invalid" & vbCrLf & gLastErrorInfo
                Case ProberError.InvalidPositions
                    ErrorMessage = "The positions are not valid to be probed" & vbCrLf & gLastErrorInfo
                ' The only result without gLastErrorInfo, so text left by an earlier failure is
                ' not shown for a success.
                Case ProberError.None
                    ErrorMessage = "No Error"
                Case ProberError.NotInit
                    ErrorMessage = "Prober Not Initialized" & vbCrLf & gLastErrorInfo
                Case ProberError.PortUnavailable
                    ErrorMessage = "Port Unavailable. Check the Device Manager port setting for the Ports(COM&LPT) HS20-USB(COM_)" & vbCrLf & gLastErrorInfo
                Case ProberError.Reset
                    ErrorMessage = "Prober Reset" & vbCrLf & gLastErrorInfo
                Case ProberError.SerialNumber
                    ErrorMessage = "Prober Serial Number does not match Model selected." & vbCrLf & gLastErrorInfo
                Case ProberError.SoftwareError
                    ErrorMessage = "An internal software error has occurred" & vbCrLf & gLastErrorInfo
                Case ProberError.Timeout
                    ErrorMessage = "Prober Timeout. Check Prober power, Access DH door and the Device Manager port setting for the Ports(COM&LPT) HS20-USB(COM_)" & vbCrLf & gLastErrorInfo
                Case ProberError.QueryInvalid
                    ErrorMessage = "Position Query Failed" & vbCrLf & gLastErrorInfo
                Case ProberError.BeenReset
                    ErrorMessage = "The Prober has been reset! Disconnect and Reconnect prober in Options->Hardware." & vbCrLf & gLastErrorInfo
                Case ProberError.PositionAccuracy
                    ErrorMessage = "The Prober could not position accurately in the number of correction steps." & vbCrLf & gLastErrorInfo
                Case ProberError.Read
                    ErrorMessage = "Prober Read Failure" & vbCrLf & gLastErrorInfo
                Case ProberError.Write
                    ErrorMessage = "Prober Write Failure" & vbCrLf & gLastErrorInfo
                ' Any code not listed above still returns text rather than failing.
                Case Else

                    ErrorMessage = "Undefined Error" & vbCrLf & gLastErrorInfo
            End Select
        Catch
            ' Even this fallback appends gLastErrorInfo.
            ErrorMessage = "An internal software unknown error has occurred" & vbCrLf & gLastErrorInfo
        End Try
    End Function
    ''' <summary>
    ''' Writes a log line only when tsStream has been set; otherwise the message is dropped without
    ''' error.
    ''' </summary>
    Private Sub WriteString(ByVal sMessage As String)
        If tsStream IsNot Nothing Then
            ' WriteLine already ends the line, so the extra vbCrLf leaves an empty line after each
            ' message.
            tsStream.WriteLine(sMessage & vbCrLf)
        End If
    End Sub
    ''' <summary>
    ''' Stores the offsets that ConvertXY2ToXY1 and ConvertXY1ToXY2 read; until this runs, those
    ''' conversions use whatever the fields already hold.
    ''' </summary>
    Public Sub SetOffetDeltas(ByVal dX As Double, ByVal dY As Double, ByVal dZ As Double, ByVal dProbeX As Double, ByVal dProbeY As Double)
        mdOffsetDeltaX = dX
        mdOffsetDeltaY = dY
        ' Neither conversion reads the Z offset.
        mdOffsetDeltaZ = dZ
        mdOffsetDeltaProbeX = dProbeX
        mdOffsetDeltaProbeY = dProbeY
    End Sub
    ''' <summary>
    ''' Picks one of four spacing and crossover pairs, from widest (0) to narrowest (3). Distances
    ''' in MoveXYXYSegments must strictly exceed the chosen spacing.
    ''' </summary>
    Public Sub SetMinimumSpacing(ByVal iSpacingIndex As Integer)
        Select Case iSpacingIndex
            Case 0
                ' For example, index 0 makes every clearance check demand more than 1905, and each
                ' retreat shifts X by that amount.
                mdXYMinimumSpacing = 1905.0
                mdXYMaximumCrossover = 1270.0
            Case 1
                mdXYMinimumSpacing = 1143.0
                mdXYMaximumCrossover = 635.0
            Case 2
                mdXYMinimumSpacing = 863.0
                mdXYMaximumCrossover = 495.0
            Case 3
                mdXYMinimumSpacing = 432.0
                mdXYMaximumCrossover = 305.0
            ' Any index outside 0 to 3, negative ones included, falls back to the widest pair.
            Case Else
                mdXYMinimumSpacing = 1905.0
                mdXYMaximumCrossover = 1270.0
        End Select
    End Sub

    ''' <summary>
    ''' Copies the three default deltas out through the ByRef arguments and leaves the current
    ''' deltas set by SetOffetDeltas unchanged.
    ''' </summary>
    Public Sub GetOffetDeltaDefaults(ByRef dX As Double, ByRef dY As Double, ByRef dZ As Double)
        dX = mdXOffsetDeltaDefault
        dY = mdYOffsetDeltaDefault
        dZ = mdZOffsetDeltaDefault
    End Sub
    ''' <summary>
    ''' Loads stepper, motor, resolution and travel fields for the model selected by the activation
    ''' serial number. Values common to all models are set first, and the Select below overrides
    ''' part of them per model group.
    ''' </summary>
    Private Function CustomProberSettings(ByVal sActivationSerialNumber As String) As ProberError
        Try

            ' These shared values apply to every model because no branch below changes them.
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

            ' All four prefixes are set to the same value.
            msSerialNumberPrefix = "599-"
            msSerialNumberWithTrackerPrefix = "599-"
            msSerialNumberAlternatePrefix = "599-"
            msSerialNumberAlternate2Prefix = "599-"

            mdXYShortDistanceMicrons = 15000
            mdXYCorrectionDistanceMicrons = 120
            miXYCorrectionResolution = 10
            miXYShortResolution = 9
            miXYLongResolution = 0

            ' The MicroSystemsEng groups assign these correction factors again with the same 0.25.
            mdXCorrectionResolutionFactor = 0.25
            mdYCorrectionResolutionFactor = 0.25
            mdXShortResolutionFactor = 0.0999980000399992
            mdXLongResolutionFactor = 0.02
            mdYShortResolutionFactor = 0.0999980000399992
            mdYLongResolutionFactor = 0.02

            mdEncoderXCorrection = 0.0
            mdEncoderYCorrection = 0.0

            ' Only the MicroSystemsEng groups replace these home move-back distances; all other
            ' models keep these values.
            mdXHomeMoveBackMicrons = -5080.0
            mdYHomeMoveBackMicrons = -3429.0
            mdZHomeMoveBackMicrons = 10160.0
            mdXYQueryResolutionFactor = 0.1

            ' Rotation and satellite settings are zeroed for all models, and no branch below sets
            ' them.
            mgiRotationRate = 0
            mdMaxRotationTravelDegrees = 0.0#
            mdMaxSatelliteTravelDegrees = 0.0#
            mdRotationResolution = 0.0#
            mdSatelliteResolution = 0.0#

            mdRotationResolutionFactor = 0.0#
            mdSatelliteResolutionFactor = 0.0#

            mdEncoderRotationCorrection = 0.0#
            mdEncoderSatelliteCorrection = 0.0#

            ' Wipes any earlier SetMinimumSpacing choice, so SetMinimumSpacing has to be called
            ' after this. Otherwise every clearance test in MoveXYXYSegments only needs a distance
            ' above 0, and a retreat moves nothing.
            mdXYMinimumSpacing = 0


            ' An unrecognised serial number takes Case Else rather than failing, so the result is
            ' still None.
            Select Case sActivationSerialNumber
                ' Both VLSIP constants share one set of values.
                Case constVLSIP1, constVLSIP2
                    miBaudRate = 19200
                    miQueryDelay = 100
                    miCorrectQueryDelay = 100


                    mdZResolutionFactor = 0.06299212598425197

                    mdMaxXTravelMicrons = 431000.0
                    mdMaxYTravelMicrons = 513200.0

                    mgiXYRate = 2000


                    mgiZRate = 20000


                    ' The Z travel limits grow more negative from Top (-18010) through Middle and
                    ' Bottom to Base (-114760).
                    mdMaxZTopTravelMicrons = -18010.0

                    mdMaxZMiddleTravelMicrons = -43200.0

                    mdMaxZBottomTravelMicrons = -53340.0

                    mdMaxZBaseTravelMicrons = -114760.0

                    mdXOffsetDefault = 45500.0
                    mdYOffsetDefault = 12500.0

                    mdXOffsetMinimum = 20000.0
                    mdXOffsetMaximum = 60000.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 30000.0
                    ' Here Minimum is 0 and Maximum is negative, so Maximum is numerically the
                    ' smaller end of the Z offset range.
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -53340.0
                ' Same Z travel limits and offset ranges as Case Else; only the Y offset default
                ' differs (38550 against 38400).
                Case constL3Scope
                    miBaudRate = 19200
                    miQueryDelay = 50
                    miCorrectQueryDelay = 50
                    mdZResolutionFactor = 0.004921259842519685
                    mdMaxXTravelMicrons = 495300.0
                    mdMaxYTravelMicrons = 571500.0
                    mgiXYRate = 4000
                    mgiZRate = 2000
                    mdMaxZTopTravelMicrons = -18010.0
                    mdMaxZMiddleTravelMicrons = -43200.0
                    mdMaxZBottomTravelMicrons = -56410.0
                    mdMaxZBaseTravelMicrons = -114760.0

                    mdXOffsetDefault = 30480.0
                    mdYOffsetDefault = 38550.0
                    mdXOffsetMinimum = 20320.0
                    mdXOffsetMaximum = 50800.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 50000.0
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -31800.0
                ' The three MicroSystemsEng groups assign the same values, except that the PCI1
                ' group uses a baud rate of 9600.
                Case constMicroSystemsEng
                    miBaudRate = 19200
                    miQueryDelay = 100
                    miCorrectQueryDelay = 100
                    mdZResolutionFactor = 0.06299212598425197
                    mgiXYRate = 4000
                    mgiZRate = 20000
                    mdXCorrectionResolutionFactor = 0.25
                    mdYCorrectionResolutionFactor = 0.25
                    mdMaxXTravelMicrons = 405600.0
                    mdMaxYTravelMicrons = 334000.0
                    mdXHomeMoveBackMicrons = -14250.0
                    mdYHomeMoveBackMicrons = -14370.0
                    mdZHomeMoveBackMicrons = 14360.0
                    mdMaxZTopTravelMicrons = -42500.0
                    mdMaxZMiddleTravelMicrons = -47900.0
                    mdMaxZBottomTravelMicrons = -47900.0
                    mdMaxZBaseTravelMicrons = -47900.0


                    mdXOffsetDefault = 66040.0
                    mdYOffsetDefault = 17780.0
                    mdXOffsetMinimum = 20320.0
                    mdXOffsetMaximum = 90000.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 25400.0
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -53340.0
                ' Differs from the neighbouring MicroSystemsEng groups only in miBaudRate.
                Case constMicroSystemsEngPCI1
                    miBaudRate = 9600
                    miQueryDelay = 100
                    miCorrectQueryDelay = 100
                    mdZResolutionFactor = 0.06299212598425197
                    mgiXYRate = 4000
                    mgiZRate = 20000
                    mdXCorrectionResolutionFactor = 0.25
                    mdYCorrectionResolutionFactor = 0.25
                    mdMaxXTravelMicrons = 405600.0
                    mdMaxYTravelMicrons = 334000.0
                    mdXHomeMoveBackMicrons = -14250.0
                    mdYHomeMoveBackMicrons = -14370.0
                    mdZHomeMoveBackMicrons = 14360.0
                    mdMaxZTopTravelMicrons = -42500.0
                    mdMaxZMiddleTravelMicrons = -47900.0
                    mdMaxZBottomTravelMicrons = -47900.0
                    mdMaxZBaseTravelMicrons = -47900.0


                    mdXOffsetDefault = 66040.0
                    mdYOffsetDefault = 17780.0
                    mdXOffsetMinimum = 20320.0
                    mdXOffsetMaximum = 90000.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 25400.0
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -53340.0

                ' Seven USB serial constants share these values.
                Case constMicroSystemsEngUSB1, constMicroSystemsEngUSB2, constMicroSystemsEngUSB3, constMicroSystemsEngUSB4, constMicroSystemsEngUSB5, constMicroSystemsEngUSB6, constMicroSystemsEngUSB7

                    miBaudRate = 19200
                    miQueryDelay = 100
                    miCorrectQueryDelay = 100
                    mdZResolutionFactor = 0.06299212598425197
                    mgiXYRate = 4000
                    mgiZRate = 20000
                    mdXCorrectionResolutionFactor = 0.25
                    mdYCorrectionResolutionFactor = 0.25
                    mdMaxXTravelMicrons = 405600.0
                    mdMaxYTravelMicrons = 334000.0
                    mdXHomeMoveBackMicrons = -14250.0
                    mdYHomeMoveBackMicrons = -14370.0
                    mdZHomeMoveBackMicrons = 14360.0
                    mdMaxZTopTravelMicrons = -42500.0
                    mdMaxZMiddleTravelMicrons = -47900.0
                    mdMaxZBottomTravelMicrons = -47900.0
                    mdMaxZBaseTravelMicrons = -47900.0


                    mdXOffsetDefault = 66040.0
                    mdYOffsetDefault = 17780.0
                    mdXOffsetMinimum = 20320.0
                    mdXOffsetMaximum = 90000.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 25400.0
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -53340.0
                ' No baud rate is assigned here, so miBaudRate keeps whatever value it already
                ' held.
                Case Else
                    miQueryDelay = 50
                    miCorrectQueryDelay = 50
                    mdZResolutionFactor = 0.004921259842519685
                    mdMaxXTravelMicrons = 495300.0
                    mdMaxYTravelMicrons = 571500.0
                    mgiXYRate = 4000
                    mgiZRate = 2000
                    mdMaxZTopTravelMicrons = -18010.0
                    mdMaxZMiddleTravelMicrons = -43200.0
                    mdMaxZBottomTravelMicrons = -56410.0
                    mdMaxZBaseTravelMicrons = -114760.0

                    mdXOffsetDefault = 30480.0
                    mdYOffsetDefault = 38400.0
                    mdXOffsetMinimum = 20320.0
                    mdXOffsetMaximum = 50800.0
                    mdYOffsetMinimum = 0.0
                    mdYOffsetMaximum = 50000.0
                    mdZOffsetMinimum = 0.0
                    mdZOffsetMaximum = -31800.0
            End Select

            ' Returns None whichever branch ran; only an exception gives another result.
            CustomProberSettings = ProberError.None
        Catch ex As Exception
            ' The detail is stored for ErrorMessage to append to the SoftwareError text.
            gLastErrorInfo = "Custom Prober Settings Error: " & ex.Message
            CustomProberSettings = ProberError.SoftwareError

        End Try
    End Function

    ''' <summary>
    ''' Changes the XY and Z step rates only when ptProber is ProberTHP; for any other type the call
    ''' changes nothing.
    ''' </summary>
    Public Function SetStepsPerSecond(ByVal iXYStepsPerSecond As Integer, ByVal iZStepsPerSecond As Integer) As Boolean

        If ptProber = ProberType.ProberTHP Then
            mgiXYRate = iXYStepsPerSecond
            mgiZRate = iZStepsPerSecond
        End If

        ' Returns True even when the rates were ignored, so callers cannot tell from the result
        ' whether anything changed.
        SetStepsPerSecond = True
    End Function

End Class
