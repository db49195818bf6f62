Imports Teigha.Geometry
Imports System.Math
Module mmath
    Const PI2 As Double = 2 * PI
    Const PI2Neg As Double = -PI2
    Const PINeg As Double = -PI
    ''' <summary>
    ''' CmpVal, CmpBE, CmpPoint and the segment ends of IntersectionVector all share this tolerance in
    ''' drawing units, so changing it changes every equality, on-line, on-vertex and crossing test here.
    ''' </summary>
    Public Tolerance As Double = 0.01

    ''' <summary>
    ''' Only X and Y are averaged, and Z is 0. An empty dictionary gives NaN coordinates from 0/0.
    ''' </summary>
    Public Function getMidPoint(ByVal pnts As Dictionary(Of String, Point3d)) As Point3d
        Dim MidX As Double
        Dim MidY As Double
        For Each p As KeyValuePair(Of String, Point3d) In pnts
            MidX += p.Value.X
            MidY += p.Value.Y
        Next
        Return New Point3d(MidX / pnts.Count, MidY / pnts.Count, 0.0)
    End Function

    Public Function getMidPoint(ByVal pnts As Point3dCollection) As Point3d
        Dim MidX As Double
        Dim MidY As Double
        For Each pt As Point3d In pnts
            MidX += pt.X
            MidY += pt.Y
        Next
        Return New Point3d(MidX / pnts.Count, MidY / pnts.Count, 0.0)
    End Function

    ''' <summary>
    ''' Z is ignored, so CmpPoint treats points that differ only in height as equal.
    ''' </summary>
    Public Function GetDist2d(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
        Return Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

    ''' <summary>
    ''' The result is in [0, 2π). Example: (0,0) to (-1,-1) gives Atan(1) + π = 5π/4. Equal points,
    ''' and a direction along +X, match no branch and give 0.
    ''' </summary>
    Public Function AngleFromXAxis(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Dim deltaX As Double = p2.X - p1.X
        Dim deltaY As Double = p2.Y - p1.Y
        Dim TanAlfaRad, tmp As Double

        If deltaX <> 0 Then tmp = Atan(deltaY / deltaX)
        If deltaX < 0 And deltaY > 0 Then
            TanAlfaRad = PI + tmp
        ElseIf deltaX < 0 And deltaY < 0 Then
            TanAlfaRad = PI + tmp
        ElseIf deltaX > 0 And deltaY < 0 Then
            TanAlfaRad = PI2 + tmp
        ElseIf deltaX > 0 And deltaY > 0 Then
            TanAlfaRad = tmp
        ElseIf deltaX = 0 And deltaY > 0 Then
            TanAlfaRad = PI / 2
        ElseIf deltaX = 0 And deltaY < 0 Then
            TanAlfaRad = PI * 1.5
        ElseIf deltaY = 0 And deltaX < 0 Then
            TanAlfaRad = PI
        End If

        Return TanAlfaRad
    End Function

    ''' <summary>
    ''' p1-p2 is tested as a segment against every edge, including the closing edge from the last
    ''' point to the first. A crossing within Tolerance of a polygon vertex does not count as a cut.
    ''' </summary>
    Public Function doesLineCutPoly(ByVal poly As Point3dCollection, ByVal p1 As Point3d, ByVal p2 As Point3d) As Boolean
        For i As Integer = 0 To poly.Count - 1
            Dim p11 As Point3d = poly(i)
            Dim p12 As Point3d = poly(If(i + 1 < poly.Count, i + 1, 0))
            Dim pnt As Point3d = mmath.IntersectionVector(p11, p12, p1, p2, False, False, False)
            If pnt.X < Double.MaxValue AndAlso pnt.Y < Double.MaxValue AndAlso Not PointOnPolyVertex(poly, pnt) Then
                Return True
            End If
        Next
        Return False
    End Function


    ''' <summary>
    ''' Function to find the Intersectionspoint between 2 lines (not Segments)
    ''' </summary>
    ''' <param name="g11"></param>
    ''' <param name="g12"></param>
    ''' <param name="g21"></param>
    ''' <param name="g22"></param>
    ''' <returns>Intersectionspoint of Lines or P(MaxValue,MaxValue)</returns>
    ''' <remarks></remarks>
    Public Function IntersectionVector(ByVal g11 As Point3d, ByVal g12 As Point3d, ByVal g21 As Point3d, ByVal g22 As Point3d, Optional ByVal Ext1 As Boolean = True, Optional ByVal Ext2 As Boolean = False, Optional ByVal GetEndpoints As Boolean = True) As Point3d
        ' Callers detect "no intersection" by this MaxValue sentinel. Ext1 lets the first line run
        ' past its ends, and Ext2 does the same for the second.
        Dim SPnt As New Point3d(Double.MaxValue, Double.MaxValue, Double.MaxValue)
        Dim x, y As Double
        Dim Algo1 As Boolean = False
        Dim Algo2 As Boolean = False
        Dim tmp1, tmp2, f1, f2, z As Double

        ' f1 and f2 are positions along g11-g12 and g21-g22, 0 at the first point and 1 at the
        ' second. Example: g11=(0,0), g12=(2,0), g21=(1,-1), g22=(1,1) gives z=2, f2=0.5, f1=0.5
        ' and the point (1,0).
        If Abs(g12.X - g11.X) > 0.001 Then
            z = g22.Y - g21.Y - (g12.Y - g11.Y) * ((g22.X - g21.X) / (g12.X - g11.X))
            If z <> 0 Then
                tmp1 = g11.Y - g21.Y + (g12.Y - g11.Y) * ((g21.X - g11.X) / (g12.X - g11.X))
                f2 = tmp1 / z
                f1 = (g21.X - g11.X) / (g12.X - g11.X) + (g22.X - g21.X) * f2 / (g12.X - g11.X)
            Else 'parralle
                Algo1 = True
            End If
        Else 'parralle
            Algo1 = True
        End If
        ' Algo1 means the x-based solve could not be used, because the first line is near vertical
        ' or parallel. The same system is then solved through the y differences.
        If Algo1 AndAlso g12.Y - g11.Y <> 0 Then
            z = g22.X - g21.X - (g12.X - g11.X) * ((g22.Y - g21.Y) / (g12.Y - g11.Y))
            If z <> 0 Then
                tmp1 = g11.X - g21.X + (g12.X - g11.X) * ((g21.Y - g11.Y) / (g12.Y - g11.Y))
                f2 = tmp1 / z
                f1 = (g21.Y - g11.Y) / (g12.Y - g11.Y) + (g22.Y - g21.Y) * f2 / (g12.Y - g11.Y)
            Else 'parralle
                Algo2 = True
            End If
        ElseIf g12.Y - g11.Y = 0 AndAlso Algo1 Then
            Algo2 = True
        End If

        ' Positions become lengths so that the Tolerance slack at each end is in drawing units, not
        ' in fractions of the line.
        Dim LenG1 As Double = GetDist2d(g12, g11)
        tmp1 = f1 * LenG1
        Dim LenG2 As Double = GetDist2d(g22, g21)
        tmp2 = f2 * LenG2

        If ((tmp1 >= -Tolerance AndAlso tmp1 <= LenG1 + Tolerance) OrElse Ext1) AndAlso ((tmp2 >= -Tolerance AndAlso tmp2 <= LenG2 + Tolerance) OrElse Ext2) AndAlso Not Algo2 Then

            x = g11.X + (g12.X - g11.X) * f1
            y = g11.Y + (g12.Y - g11.Y) * f1
            SPnt = New Point3d(x, y, 0)
        Else

        End If
        Return SPnt
    End Function

    ''' <summary>
    ''' The hole is joined into the outer outline through the closest vertex pair whose bridge does
    ''' not cut the outer outline. With an empty hole, the outer collection itself is returned.
    ''' </summary>
    Public Function CombinePolys(ByVal OuterPoly As Point3dCollection, ByVal InnerPoly As Point3dCollection) As Point3dCollection
        Dim MinDist As Double = Double.MaxValue
        Dim IndxOut As Integer = -1
        Dim IndxInn As Integer = -1
        If InnerPoly.Count > 0 Then
            ' At least one pair must pass this test, or IndxOut and IndxInn are still -1 below.
            For i As Integer = 0 To OuterPoly.Count - 1
                For j As Integer = 0 To InnerPoly.Count - 1
                    Dim tmpDist As Double = GetDist2d(OuterPoly(i), InnerPoly(j))
                    If tmpDist < MinDist AndAlso Not doesLineCutPoly(OuterPoly, OuterPoly(i), InnerPoly(j)) Then
                        MinDist = tmpDist
                        IndxOut = i
                        IndxInn = j
                    End If
                Next
            Next
            ' The edge angles at both bridge vertices show whether the hole runs the same way as
            ' the outer outline.
            Dim OuterAngleLw As Double = AngleFromXAxis(OuterPoly(IndxOut), OuterPoly(CountDown(IndxOut, OuterPoly.Count)))
            Dim OuterAngleHg As Double = AngleFromXAxis(OuterPoly(IndxOut), OuterPoly(CountUp(IndxOut, OuterPoly.Count)))
            Dim InnerAngleLw As Double = AngleFromXAxis(InnerPoly(IndxInn), InnerPoly(CountDown(IndxInn, InnerPoly.Count)))
            Dim InnerAngleHg As Double = AngleFromXAxis(InnerPoly(IndxInn), InnerPoly(CountUp(IndxInn, InnerPoly.Count)))
            ' Each difference is taken the short way round the 0/2π seam, so it lies in [0, π].
            'gleichnamig
            Dim d1 As Double = PI - Abs(PI - Abs(OuterAngleLw - InnerAngleLw))
            Dim d2 As Double = PI - Abs(PI - Abs(OuterAngleHg - InnerAngleHg))
            'entgegen
            Dim d3 As Double = PI - Abs(PI - Abs(OuterAngleLw - InnerAngleHg))
            Dim d4 As Double = PI - Abs(PI - Abs(OuterAngleHg - InnerAngleLw))
            ' Reversing makes the hole run opposite to the outer outline. IndxInn is remapped to
            ' the same point, so index 1 of 5 becomes 3.
            If d1 + d2 < d3 + d4 Then
                'Same Rotating Direction -> Change Polydirection 
                Dim NPn As New Point3dCollection
                For i As Integer = InnerPoly.Count - 1 To 0 Step -1
                    NPn.Add(InnerPoly(i))
                Next
                IndxInn = InnerPoly.Count - 1 - IndxInn
                InnerPoly = NPn
            End If
            ' The order is outer 0..IndxOut, then the whole hole starting and ending at IndxInn,
            ' then outer IndxOut..end. Both bridge vertices therefore appear twice.
            Dim retpln As New Point3dCollection
            For i As Integer = 0 To IndxOut
                retpln.Add(OuterPoly(i))
            Next
            For i As Integer = IndxInn To InnerPoly.Count - 1
                retpln.Add(InnerPoly(i))
            Next
            For i As Integer = 0 To IndxInn
                retpln.Add(InnerPoly(i))
            Next
            For i As Integer = IndxOut To OuterPoly.Count - 1
                retpln.Add(OuterPoly(i))
            Next
            Return retpln
        End If

        Return OuterPoly
    End Function

    Public Function PointInOnArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
        Return PointInArea(tPoint, Vertizes) OrElse PointOnArea(Vertizes, tPoint)
    End Function
    ''' <summary>
    ''' Checks if the Outer Area comletely contains the InnerArea
    ''' </summary>
    ''' <param name="OuterArea"></param>
    ''' <param name="InnerArea"></param>
    ''' <returns>True if OuterArea containes InnerArea</returns>
    ''' <remarks></remarks>
    Public Function IsCompInArea(ByVal OuterArea As Point3dCollection, ByVal InnerArea As Point3dCollection) As Boolean
        Dim rbool As Boolean = True
        ' The loop stops at Count-2, so the last point is taken to repeat the first. Only vertices
        ' are tested, and a vertex lying on the outer outline already fails.
        For i As Integer = 0 To InnerArea.Count - 2
            If PointInArea(InnerArea(i), OuterArea) AndAlso Not PointOnArea(OuterArea, InnerArea(i)) Then
            Else
                rbool = False
                Exit For
            End If
        Next
        Return rbool

    End Function

    ''' <summary>
    ''' To check if point is enclosed by given Area, doesnt take the value on the line
    ''' </summary>
    ''' <param name="tPoint"></param>
    ''' <param name="Vertizes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PointInArea(ByVal tPoint As Point3d, ByVal Vertizes As Point3dCollection) As Boolean
        ' This sums the signed turn of the direction from tPoint to each vertex in order. Around
        ' an enclosed point the sum is ±2π, and outside it is 0.
        Dim SumAlphaRad As Double = 0
        Dim i As Integer
        Dim AlphaRad, VecAlphaNextRad As Double
        Dim CalcAngle, AngleStart As Double
        ' Vertizes must hold at least one point.
        AngleStart = AngleFromXAxis(tPoint, Vertizes(0))
        VecAlphaNextRad = AngleStart
        For i = 0 To Vertizes.Count - 2
            AlphaRad = VecAlphaNextRad
            VecAlphaNextRad = AngleFromXAxis(tPoint, Vertizes(i + 1))
            CalcAngle = VecAlphaNextRad - AlphaRad
            ' Each step is kept in (-π, π], so a jump across the 0/2π seam of AngleFromXAxis
            ' counts the short way round.
            If CalcAngle <= PINeg Then
                CalcAngle = CalcAngle + PI2
            ElseIf CalcAngle > PI Then
                CalcAngle += PI2Neg
            End If
            SumAlphaRad += CalcAngle
        Next
        ' This is the closing step from the last vertex back to the first. If the outline repeats
        ' its first point at the end, this step adds nothing.
        CalcAngle = AngleStart - VecAlphaNextRad
        If CalcAngle <= PINeg Then
            CalcAngle = CalcAngle + PI2
        ElseIf CalcAngle > PI Then
            CalcAngle = CalcAngle - PI2
        End If
        SumAlphaRad = SumAlphaRad + CalcAngle
        ' After dividing by π the test counts half turns: 2 or -2 is inside, 0 is outside, and an
        ' odd count is rejected.
        SumAlphaRad /= PI
        If Abs(SumAlphaRad) < 0.0001 Then
            Return False
        Else
            If (Abs(Round(SumAlphaRad, 6))) Mod 2 < 0.0001 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function PointOnArea(ByRef tArea As Point3dCollection, ByRef tPnt As Point3d) As Boolean
        'prüft ob Punkt auf Flächenverlauf liegt
        Dim Point1 As Point3d
        Dim Point2 As Point3d
        Dim istAufDFL As Boolean = False
        Dim i As Integer
        ' Only edges from i to i+1 are checked, so the outline must repeat its first point to be
        ' closed. NormalDist gives -1 when the foot falls outside the segment, and CmpVal never
        ' matches that to 0.
        For i = 0 To tArea.Count - 2 'Punkt auf DFL
            Point1 = tArea(i)
            Point2 = tArea(i + 1)
            If CmpVal(NormalDist(Point1, Point2, tPnt, New Point3d), 0) Then 'abs(NormalenAbstand)=0 --> Punkt liegt auf Linie
                istAufDFL = True
                Exit For
            End If
        Next
        Return istAufDFL
    End Function

    Public Function NormalDist(ByRef gp1 As Point3d, ByRef gp2 As Point3d, ByRef Pnt As Point3d, ByRef vPoint As Point3d) As Double
        'Gibt den normalen Abstand eines Punktes vom Vektor (senkrechter Abstand zu Linie/Seite)
        Dim vNormalj As Double
        Dim Tpoint As Point3d
        ' A unit step along the perpendicular gives the second point of the normal line. Only this
        ' line is extended past its ends.
        vNormalj = AngleFromXAxis(gp1, gp2) + PI / 2
        Tpoint = Polarpoint(Pnt, vNormalj, 1) 'Hilfspunkt um Vektor zu Linie zu erstellen
        vPoint = IntersectionVector(Pnt, Tpoint, gp1, gp2, True, False, False)  'Schnittpunkt Hilfsvektor mit Polylinie segment gibt den Punkt auf Kante aus
        If PointOnLine(gp1, gp2, vPoint) Then 'Prüft ob sich Normale mit vorgeg. Linie (gp1-gp2) schneidet
            Return GetDist2d(Pnt, vPoint) 'Wenn sich Normale und Linie schneidet, gibt Abstand zw. Pnt und vPoint (LotFusspunkt)
        Else
            ' Assigning Nothing resets the ByRef vPoint to the default Point3d.
            vPoint = Nothing
            Return (-1)
        End If

    End Function

    Public Function PointOnPolyVertex(ByVal poly As Point3dCollection, ByVal p1 As Point3d) As Boolean
        Dim ret As Boolean = False
        For i As Integer = 0 To poly.Count - 1
            If CmpPoint(poly(i), p1) Then
                ret = True
                Exit For
            End If
        Next
        Return ret
    End Function

    Public Function Polarpoint(ByVal P As Point3d, ByVal w As Double, ByVal d As Double) As Point3d
        Polarpoint = New Point3d(P.X + Cos(w) * d, P.Y + Sin(w) * d, 0)
    End Function

    Public Function PointOnLine(ByVal g1 As Point3d, ByVal g2 As Point3d, ByVal Pnt As Point3d) As Boolean
        Dim alfa1 As Double = 0.0
        Dim alfa2 As Double = 0.0
        ' A bounding-box test widened by Tolerance comes first, then the slopes of g1-g2 and
        ' g1-Pnt are compared. A vertical edge gives infinite slopes. Pnt equal to g1 gives NaN
        ' and falls through to the endpoint check.
        If CmpBE(g1.X, g2.X, Pnt.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
            'Topf&Topfdeckel
            alfa1 = (g2.Y - g1.Y) / (g2.X - g1.X)
            alfa2 = (Pnt.Y - g1.Y) / (Pnt.X - g1.X)
            If CmpVal(alfa1, alfa2) OrElse (Double.IsInfinity(alfa1) AndAlso Double.IsInfinity(alfa2)) Then
                Return True
            ElseIf CmpVal(g1.X, g2.X) AndAlso CmpVal(Pnt.X, g2.X) AndAlso CmpBE(g1.Y, g2.Y, Pnt.Y) Then
                Return True 'Der erste if picket diese Option schon ab
            ElseIf CmpVal(g1.Y, g2.Y) AndAlso CmpVal(Pnt.Y, g2.Y) AndAlso CmpBE(g1.X, g2.X, Pnt.X) Then
                Return True 'Der erste if picket diese Option schon ab
            Else
                Return (CmpPoint(g1, Pnt) OrElse CmpPoint(g2, Pnt))
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The interval is open. With Tolerance 0.01, 0.005 matches 0 but 0.01 does not.
    ''' </summary>
    Public Function CmpVal(ByVal Val1 As Double, ByVal Val2 As Double) As Boolean
        'Bestätigt Nummer1 und Nummer2 sind über/dicht beienand Bestimmt über den Bereich einer Toleranz(±)
        Return (Val1 > (Val2 - Tolerance)) AndAlso (Val1 < (Val2 + Tolerance))
    End Function
    ''' <summary>
    ''' Compares if Number2 is between + or - range of Number 1
    ''' </summary>
    ''' <param name="Val1">Start of Range</param>
    ''' <param name="Val2">End Of Range</param>
    ''' <param name="CheckVal">Value to check if its within Range</param>
    ''' <returns>True if Number is within Range</returns>
    ''' <remarks></remarks>
    Public Function CmpBE(ByVal Val1 As Double, ByVal Val2 As Double, ByVal CheckVal As Double) As Boolean
        ' The bounds may come in either order, and each end is widened by Tolerance.
        If Val1 < Val2 AndAlso CheckVal > (Val1 - Tolerance) AndAlso CheckVal < (Val2 + Tolerance) Then
            Return True
        ElseIf Val1 >= Val2 AndAlso CheckVal < (Val1 + Tolerance) AndAlso CheckVal > (Val2 - Tolerance) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Compares 2 Points within given Tolerance. 
    ''' </summary>
    ''' <param name="Pnt1"></param>
    ''' <param name="Pnt2"></param>
    ''' <returns>True if they are within the Toleranz</returns>
    ''' <remarks></remarks>
    Public Function CmpPoint(ByVal Pnt1 As Point3d, ByVal Pnt2 As Point3d) As Boolean
        Return (GetDist2d(Pnt1, Pnt2) < Tolerance)
    End Function
    ''' <summary>
    ''' Consider Polylines without doubles at vertex. If colCnt - 1 then return 0 so close polyline
    ''' </summary>
    ''' <param name="val"></param>
    ''' <param name="colCnt">CollectionCount</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountUp(ByVal val As Integer, ByVal colCnt As Integer) As Integer
        ' Example with 4 points: CountUp(3, 4) = 0 and CountDown(0, 4) = 3.
        val += 1
        If Not val < colCnt Then
            val = 0
        End If
        Return val
    End Function
    ''' <summary>
    ''' Consider Polylines without doubles at vertex. If 0 then return colCnt - 1 so close polyline
    ''' </summary>
    ''' <param name="val"></param>
    ''' <param name="colCnt">CollectionCount</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CountDown(ByVal val As Integer, ByVal colCnt As Integer) As Integer
        val -= 1
        If Not val > -1 Then
            val = colCnt - 1
        End If
        Return val
    End Function

    Public Function getMidPoint(ByVal pnt1 As Point3d, ByVal pnt2 As Point3d) As Point3d
        Return New Point3d((pnt1.X + pnt2.X) / 2, (pnt1.Y + pnt2.Y) / 2, 0.0)
    End Function

    ''' <summary>
    ''' This keeps the midpoint of the longest vertex-to-vertex chord whose midpoint lies inside the
    ''' outline. That takes n² PointInArea calls. If no such midpoint lies inside, (0,0,0) is
    ''' returned.
    ''' </summary>
    Public Function GetPolyAnnpoint(ByVal tPoly As Point3dCollection) As Point3d
        Dim newPnt As New Point3d
        Dim newLen As Double = 0.0
        For i As Integer = 0 To tPoly.Count - 1
            For j As Integer = 0 To tPoly.Count - 1
                Dim tmpPnt As Point3d = mmath.getMidPoint(tPoly(i), tPoly(j))
                If mmath.PointInArea(tmpPnt, tPoly) Then
                    Dim tmpLen As Double = mmath.GetDist2d(tPoly(i), tPoly(j))
                    If tmpLen > newLen Then
                        newPnt = tmpPnt
                        newLen = tmpLen
                    End If
                End If
            Next
        Next
        Return newPnt
    End Function

End Module
