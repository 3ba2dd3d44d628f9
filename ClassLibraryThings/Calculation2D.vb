Namespace ClassLibraryThings
    ''' <summary>
    ''' 2次元の幾何計算（y上向きの図面座標、単位mm）
    ''' 厳密な判定の許容値は0.0001、L付きのゆるい判定は0.1（外積は0.01）
    ''' </summary>
    Public Class Calculation2D

        ' 領域の辺データ（辺iは(BoundX1(i),BoundY1(i))から(BoundX2(i),BoundY2(i))まで）
        Public Shared BoundX1() As Double
        ''' <summary>
        ''' All four arrays must have the same upper bound, because ChckLine and JdgPntInPoly3 loop
        ''' to UBound(BoundX1) and index the other three with the same i. They are Shared, so every
        ''' instance reads the same region.
        ''' </summary>
        Public Shared BoundY1() As Double
        Public Shared BoundX2() As Double
        Public Shared BoundY2() As Double

        ' 向き判定で平行移動する距離
        Public LengthDft As Double = 100

        Private Const Gosa As Double = 0.0001
        Private Const GosaL As Double = 0.1

        ''' <summary>
        ''' 領域の辺データをn番まで（nは最終の添字）確保する
        ''' </summary>
        Public Shared Sub LineBoundary(n As Integer)
            ' ReDim without Preserve resets every coordinate to 0, so callers fill the edges after
            ' this. n is the upper bound, so n+1 edges are allocated.
            ReDim BoundX1(n)
            ReDim BoundY1(n)
            ReDim BoundX2(n)
            ReDim BoundY2(n)
        End Sub

        ''' <summary>
        ''' 領域の向き判定：VecParaMoveRightで右へ移動した辺が内側に入る（y上向きで時計回り）ならTrue
        ''' 始点の符号付き面積で判定するので、辺データはそのまま残る。空の領域はTrue
        ''' </summary>
        Public Function ChckLine() As Boolean
            ' Shoelace sum: each edge adds its cross product, giving twice the signed area. Edge
            ' order does not matter, only that the edges close into loops. Example: the square
            ' (0,0)→(0,1)→(1,1)→(1,0) adds 0, -1, -1 and 0, so the sum is -2 and the result is
            ' True.
            Dim Sm As Double = 0
            Dim i As Integer
            If BoundX1 Is Nothing Then Return True
            For i = 0 To UBound(BoundX1)
                Sm = Sm + BoundX1(i) * BoundY2(i) - BoundX2(i) * BoundY1(i)
            Next
            ' A zero area also counts as True.
            Return Sm <= 0
        End Function

        ''' <summary>
        ''' 点が領域の辺データの内側にあるか（交差数の偶奇）。辺の上の点は内側としない
        ''' </summary>
        Public Function JdgPntInPoly3(X As Double, Y As Double) As Boolean
            Dim i As Integer
            Dim Flg As Boolean = False
            If BoundX1 Is Nothing Then Return False
            For i = 0 To UBound(BoundX1)
                ' The on-edge test runs before the parity step, so a point on any edge returns
                ' False whatever the crossing count.
                If JdgLineSegPoint(X, Y, BoundX1(i), BoundY1(i), BoundX2(i), BoundY2(i)) = True Then Return False
                ' The half-open test (> Y on both ends) counts a vertex shared by two edges only
                ' once. Horizontal edges never pass it, so the division on the next line never
                ' gets a zero denominator.
                If (BoundY1(i) > Y) <> (BoundY2(i) > Y) Then
                    ' This is the edge's x at height Y, so only crossings to the right of the
                    ' point toggle. Example: square 0..10 and point (5,5): edge (10,0)-(10,10)
                    ' gives x=10>5 and toggles, edge (0,10)-(0,0) gives x=0 and does not, so the
                    ' result is True.
                    If X < BoundX1(i) + (Y - BoundY1(i)) * (BoundX2(i) - BoundX1(i)) / (BoundY2(i) - BoundY1(i)) Then
                        Flg = Not Flg
                    End If
                End If
            Next
            Return Flg
        End Function

        Public Function DegToRad(Deg As Double) As Double
            Return Deg * Math.PI / 180
        End Function

        Public Function RadToDeg(Rad As Double) As Double
            Return Rad * 180 / Math.PI
        End Function

        ''' <summary>
        ''' 線分1の向きから線分2の向きまで時計回りに回る角度（ラジアン、0以上2π未満）
        ''' </summary>
        Public Function SegAngle(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Double
            ' Atan2 measures counterclockwise angles in y-up, so segment 1's angle minus segment
            ' 2's is the clockwise turn from 1 to 2. Example: +x to +y gives 0-π/2 = -π/2, which
            ' wraps to 3π/2. A zero-length segment gives Atan2(0,0) = 0, the +x direction.
            Dim Ang As Double = Math.Atan2(Y2 - Y1, X2 - X1) - Math.Atan2(Y4 - Y3, X4 - X3)
            ' Both Atan2 values lie in [-π, π], so each loop runs at most once.
            While Ang < 0
                Ang = Ang + 2 * Math.PI
            End While
            While Ang >= 2 * Math.PI
                Ang = Ang - 2 * Math.PI
            End While
            Return Ang
        End Function

        ''' <summary>
        ''' 点から線分を通る直線までの垂直距離（長さ0の線分では始点までの距離）
        ''' </summary>
        Public Function LineSegDst(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Double
            Dim Lng As Double = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            If Lng = 0 Then Return Math.Sqrt((PX - X1) ^ 2 + (PY - Y1) ^ 2)
            ' Cross product divided by length gives the distance to the infinite line. Example:
            ' (0,5) to (0,0)-(10,0) gives 50/10 = 5.
            Return Math.Abs((X2 - X1) * (PY - Y1) - (Y2 - Y1) * (PX - X1)) / Lng
        End Function

        ''' <summary>
        ''' 点から線分を通る直線への垂線の足（線分の範囲に限らない）
        ''' </summary>
        Public Function NormalPntToSegLineC(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As PointXY
            Dim Pnt As New PointXY
            Dim Lng2 As Double = (X2 - X1) ^ 2 + (Y2 - Y1) ^ 2
            Dim t As Double = 0
            ' t is the projection parameter and is not clamped. A zero-length segment keeps t=0
            ' and returns the start point. Example: P(5,5) on (0,0)-(10,0) gives t=0.5, so the
            ' foot is (5,0).
            If Lng2 <> 0 Then t = ((PX - X1) * (X2 - X1) + (PY - Y1) * (Y2 - Y1)) / Lng2
            Pnt.ptX = X1 + t * (X2 - X1)
            Pnt.ptY = Y1 + t * (Y2 - Y1)
            Return Pnt
        End Function

        ' 点から線分（端点を含む）までの距離
        Private Function PntSegDst(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Double
            Dim Lng2 As Double = (X2 - X1) ^ 2 + (Y2 - Y1) ^ 2
            Dim t As Double = 0
            ' Clamping t to [0,1] makes the nearest point an endpoint when the projection falls
            ' outside. Example: P(15,0) on (0,0)-(10,0) gives t=1.5, clamped to 1, so the distance
            ' is 5.
            If Lng2 <> 0 Then t = Math.Max(0, Math.Min(1, ((PX - X1) * (X2 - X1) + (PY - Y1) * (Y2 - Y1)) / Lng2))
            Return Math.Sqrt((X1 + t * (X2 - X1) - PX) ^ 2 + (Y1 + t * (Y2 - Y1) - PY) ^ 2)
        End Function

        ''' <summary>
        ''' 点が線分上（端点を含む）にあるか
        ''' </summary>
        Public Function JdgLineSegPoint(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Boolean
            Return PntSegDst(PX, PY, X1, Y1, X2, Y2) <= Gosa
        End Function

        Public Function JdgLineSegPointL(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Boolean
            ' Same test with the 0.1 mm tolerance.
            Return PntSegDst(PX, PY, X1, Y1, X2, Y2) <= GosaL
        End Function

        Public Function JdgLineSegPointN(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Boolean
            ' Identical to JdgLineSegPoint.
            Return JdgLineSegPoint(PX, PY, X1, Y1, X2, Y2)
        End Function

        ''' <summary>
        ''' 2線分が平行か（向き、直線間の距離は問わない）
        ''' </summary>
        Public Function JdgParallelL(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            ' And binds tighter than Or, so this reads as (segment 1 degenerate) Or (segment 2
            ' degenerate), and a degenerate segment is never parallel.
            If Math.Abs(X2 - X1) < Gosa And Math.Abs(Y2 - Y1) < Gosa Or Math.Abs(X4 - X3) < Gosa And Math.Abs(Y4 - Y3) < Gosa Then Return False
            ' Two near-vertical (or, next line, two near-horizontal) segments count as parallel
            ' even when the cross-product test below would fail.
            If Math.Abs(X2 - X1) < GosaL And Math.Abs(X4 - X3) < GosaL Then Return True
            If Math.Abs(Y2 - Y1) < GosaL And Math.Abs(Y4 - Y3) < GosaL Then Return True
            ' The cross product is not normalised, so the 0.01 limit tightens with length. For two
            ' 1000 mm segments it needs sinθ < 1e-8.
            Return Math.Abs((X2 - X1) * (Y4 - Y3) - (Y2 - Y1) * (X4 - X3)) < 0.01
        End Function

        ' 点(PX,PY)が直線ABの左なら正、右なら負の距離
        Private Function SideDst(PX As Double, PY As Double, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As Double
            Dim Lng As Double = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            ' A zero-length reference line gives 0, which makes JdgLineIntSec return False for it.
            If Lng = 0 Then Return 0
            Return ((X2 - X1) * (PY - Y1) - (Y2 - Y1) * (PX - X1)) / Lng
        End Function

        ''' <summary>
        ''' 線分ABとCDが交差するか（接する、重なるだけでは交差としない）
        ''' </summary>
        Public Function JdgLineIntSec(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            Dim d1 As Double = SideDst(X3, Y3, X1, Y1, X2, Y2)
            Dim d2 As Double = SideDst(X4, Y4, X1, Y1, X2, Y2)
            Dim d3 As Double = SideDst(X1, Y1, X3, Y3, X4, Y4)
            Dim d4 As Double = SideDst(X2, Y2, X3, Y3, X4, Y4)
            ' Each segment's ends must lie more than Gosa on opposite sides of the other's line.
            ' An endpoint on the other line, or collinear segments, gives a distance within ±Gosa
            ' and fails.
            Return (d1 > Gosa And d2 < -Gosa Or d1 < -Gosa And d2 > Gosa) And (d3 > Gosa And d4 < -Gosa Or d3 < -Gosa And d4 > Gosa)
        End Function

        ''' <summary>
        ''' 線分ABとCDが交わるか（接する、重なるも含む）
        ''' </summary>
        Public Function JdgLineIntSec2(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            If JdgLineIntSec(X1, Y1, X2, Y2, X3, Y3, X4, Y4) = True Then Return True
            ' Collinear overlapping segments always have an endpoint of one on the other, so these
            ' four tests also catch overlaps, T-junctions and shared ends.
            Return PntSegDst(X1, Y1, X3, Y3, X4, Y4) <= Gosa Or PntSegDst(X2, Y2, X3, Y3, X4, Y4) <= Gosa Or
                   PntSegDst(X3, Y3, X1, Y1, X2, Y2) <= Gosa Or PntSegDst(X4, Y4, X1, Y1, X2, Y2) <= Gosa
        End Function

        ''' <summary>
        ''' 2線分が同一直線上で重なるか接するか（向きは問わない）
        ''' </summary>
        Public Function JdgLineIncruding(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            Dim Lng As Double = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            Dim t3 As Double, t4 As Double
            If Lng < Gosa Or Math.Sqrt((X4 - X3) ^ 2 + (Y4 - Y3) ^ 2) < Gosa Then Return False
            If Math.Abs(SideDst(X3, Y3, X1, Y1, X2, Y2)) > Gosa Or Math.Abs(SideDst(X4, Y4, X1, Y1, X2, Y2)) > Gosa Then Return False
            If Math.Abs(SideDst(X1, Y1, X3, Y3, X4, Y4)) > Gosa Or Math.Abs(SideDst(X2, Y2, X3, Y3, X4, Y4)) > Gosa Then Return False
            ' 線分AB上の位置（Aから0、Bで長さ）で重なりを見る
            t3 = ((X3 - X1) * (X2 - X1) + (Y3 - Y1) * (Y2 - Y1)) / Lng
            ' t3 and t4 are positions in mm along AB. The result is True when [min, max] meets [0,
            ' Lng] with Gosa slack. Example: AB (0,0)-(10,0) and CD (10,0)-(20,0) give t3=10 and
            ' t4=20, and 10 ≤ 10.0001, so the segments touch and it returns True.
            t4 = ((X4 - X1) * (X2 - X1) + (Y4 - Y1) * (Y2 - Y1)) / Lng
            Return Math.Max(t3, t4) >= -Gosa And Math.Min(t3, t4) <= Lng + Gosa
        End Function

        Public Function JdgLineIncruding2(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            ' Identical to JdgLineIncruding.
            Return JdgLineIncruding(X1, Y1, X2, Y2, X3, Y3, X4, Y4)
        End Function

        ''' <summary>
        ''' 線分2を終点(X4,Y4)の先へ延ばすと線分1（端点を含む）に届くか
        ''' </summary>
        Public Function JdgLineExtendEnd(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Boolean
            Dim Den As Double = (X2 - X1) * (Y4 - Y3) - (Y2 - Y1) * (X4 - X3)
            Dim s As Double, t As Double
            ' Den is the cross product of the two directions, so near-parallel segments are
            ' rejected.
            If Math.Abs(Den) < 0.0000000001 Then Return False
            ' 交点 = A + s(B-A) = C + t(D-C)
            s = ((X3 - X1) * (Y4 - Y3) - (Y3 - Y1) * (X4 - X3)) / Den
            t = ((X3 - X1) * (Y2 - Y1) - (Y3 - Y1) * (X2 - X1)) / Den
            Dim Lng1 As Double = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            ' Scaling s by the length makes the tolerance mm along segment 1. t ≥ 1 has no
            ' tolerance. Example: seg1 (0,0)-(0,10) and seg2 (5,5)-(3,5) give Den=20, s=0.5 and
            ' t=2.5, so the result is True and the meeting point is (0,5).
            Return s * Lng1 >= -Gosa And (s - 1) * Lng1 <= Gosa And t >= 1
        End Function

        ''' <summary>
        ''' 2直線の交点{x, y}。平行（sinが許容値未満）の時は(X2,Y2)と(X3,Y3)の中点
        ''' </summary>
        Private Function Kouten(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double, SinGosa As Double) As Double()
            Dim Den As Double = (X2 - X1) * (Y4 - Y3) - (Y2 - Y1) * (X4 - X3)
            Dim Lng As Double = Math.Sqrt(((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2) * ((X4 - X3) ^ 2 + (Y4 - Y3) ^ 2))
            ' Den/Lng is the sine of the angle between the lines, so SinGosa sets the parallel
            ' limit regardless of length.
            If Lng = 0 OrElse Math.Abs(Den) / Lng < SinGosa Then Return New Double() {(X2 + X3) / 2, (Y2 + Y3) / 2}
            Dim s As Double = ((X3 - X1) * (Y4 - Y3) - (Y3 - Y1) * (X4 - X3)) / Den
            ' The result lies on the infinite lines and is not limited to the segments. Example:
            ' (0,0)-(10,0) with (5,-5)-(5,5) gives sin=1 and s=0.5, so the point is (5,0).
            Return New Double() {X1 + s * (X2 - X1), Y1 + s * (Y2 - Y1)}
        End Function

        Public Function LineIntSec(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Double()
            Return Kouten(X1, Y1, X2, Y2, X3, Y3, X4, Y4, 0.0000000001)
        End Function

        Public Function LineIntSecL(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, X3 As Double, Y3 As Double, X4 As Double, Y4 As Double) As Double()
            ' A sine limit of 0.001 rejects lines less than about 0.057° apart.
            Return Kouten(X1, Y1, X2, Y2, X3, Y3, X4, Y4, 0.001)
        End Function

        ''' <summary>
        ''' 線分を進行方向の右へDstだけ平行移動した{x1, y1, x2, y2}（長さ0はそのまま）
        ''' </summary>
        Public Function VecParaMoveRight(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, Dst As Single) As Double()
            Dim Lng As Double = Math.Sqrt((X2 - X1) ^ 2 + (Y2 - Y1) ^ 2)
            If Lng = 0 Then Return New Double() {X1, Y1, X2, Y2}
            ' (dy, -dx)/length is the right-hand unit normal in y-up coordinates. Example:
            ' (0,0)-(10,0) with Dst 5 moves to (0,-5)-(10,-5). A negative Dst moves left.
            Dim nx As Double = (Y2 - Y1) / Lng * Dst
            Dim ny As Double = -(X2 - X1) / Lng * Dst
            Return New Double() {X1 + nx, Y1 + ny, X2 + nx, Y2 + ny}
        End Function

        Public Function AxisToVectorC(X1 As Double, Y1 As Double, X2 As Double, Y2 As Double) As VectorXY
            Dim V As New VectorXY
            V.amtX = X2 - X1
            V.amtY = Y2 - Y1
            Return V
        End Function

        ''' <summary>
        ''' 単位ベクトル（長さ0は(0,0)）
        ''' </summary>
        Public Function VectorToUnitC(V As VectorXY) As VectorXY
            Dim U As New VectorXY
            Dim Lng As Double = Math.Sqrt(V.amtX ^ 2 + V.amtY ^ 2)
            ' A zero-length vector leaves U's fields at their default 0.
            If Lng <> 0 Then
                U.amtX = V.amtX / Lng
                U.amtY = V.amtY / Lng
            End If
            Return U
        End Function
    End Class

    ''' <summary>
    ''' A mutable reference type; NormalPntToSegLineC creates a new one on each call.
    ''' </summary>
    Public Class PointXY
        Public ptX As Double
        Public ptY As Double
    End Class

    Public Class VectorXY
        Public amtX As Double
        Public amtY As Double
    End Class
End Namespace
