' Holds the program's geometry helpers: trig functions that take and return degrees, 2D and 3D
' distances, a filter for numeric text, circle-circle intersection, a three-point circle center,
' and the conversion of a radius-given arc into center coordinates. ArcCtrR2Abs reads the previous
' and current endpoints and rvalue from Parse fields, builds a point on the arc midway between
' them, and passes the three points to CircleCenter, which writes the center into Parse.arcxc and
' Parse.arcyc. It then formats the center, fills the I/J/K words and values, gets the sweep from
' GetAngle and builds StrContent2. The endpoint, rvalue and gboolean fields must be set before
' ArcCtrR2Abs runs, and its results live only in these shared module and Parse fields.
Option Explicit On
Option Strict Off
Imports BackplotX.Parse

''' <summary>
''' Every call inside spells out System.Math because the bare name Math resolves to this module
''' first, and this module has no Cos, Sqrt or Atan.
''' </summary>
Module Math
    ''' <summary>
    ''' In VB.NET both declarators are String; ArcCtrR2Abs writes StrContent2 as the center words
    ''' joined by Spaces.
    ''' </summary>
    Public StrContent, StrContent2 As String 'the string content, ONE string to retain just 1 we have to change the strContent to strContent2 when calculating the circle center

    Public XSign As Boolean
    ''' <summary>
    ''' ArcCtrR2Abs sets XDir, YDir and ZDir to True only when the current value on that axis is
    ''' greater than the previous one, so equal values give False.
    ''' </summary>
    Public XDir As Boolean
    Public YSign As Boolean
    Public YDir As Boolean
    Public ZSign As Boolean
    Public ZDir As Boolean


    ''' <summary>
    ''' All twelve are String, so the Double sums stored into PtX, PtY and PtZ become text and are
    ''' read back with Val; ArcCtrR2Abs keeps the start point in Pt1, the computed arc midpoint in
    ''' Pt2 and the end point in Pt3.
    ''' </summary>
    Public Pt1X, Pt1Y, Pt1Z, Pt2X, Pt2Y, Pt2Z, Pt3X, Pt3Y, Pt3Z, PtX, PtY, PtZ As String
    ''' <summary>
    ''' Nullstring only receives whatever CircleCenter returns; the center itself comes back through
    ''' Parse fields.
    ''' </summary>
    Public TWord, Nullstring As String







    ''' <summary>
    ''' rad2deg and deg2rad are computed from PI at compile time; r2d is the same factor as rad2deg
    ''' written to fewer digits.
    ''' </summary>
    Public Const PI = 3.141592653589793   ''This is the mathematical definition of   
    Public Const r2d = 57.2957795131     ''Conversion from radians to degrees     
    Public Const rad2deg = 180.0# / PI                     ' 180/pi =57.295779513° 
    Public Const deg2rad = PI / 180.0#

    ''' <summary>
    ''' Converts degrees to radians by dividing by rad2deg before the cosine, so COSine(60) gives
    ''' 0.5, in Single precision.
    ''' </summary>
    Public Function COSine(ByVal Degrees As Single) As Single
        COSine = System.Math.Cos(Degrees / rad2deg)
    End Function

    ''' <summary>
    ''' Result is in degrees from 0 to 180; 999 only marks "not yet set" and cannot be a real
    ''' result, because every output stays in that range.
    ''' </summary>
    Public Function Acos(ByVal Value As Single) As Single
        Acos = 999
        ' Inputs at or beyond ±1 are clamped to 0 or 180 because the formula below would take the
        ' root of zero or of a negative number there.
        If Value >= 1 Then
            Acos = 0
        End If
        If Value <= -1 Then
            Acos = 180
        End If
        ' Uses acos(v) = atan(-v / sqrt(1 - v²)) + π/2, with 2 * Atan(1) giving π/2; for v = 0.5,
        ' atan(-0.577) is -30°, plus 90 gives 60.
        If Acos = 999 Then Acos = (System.Math.Atan(-Value / System.Math.Sqrt(-Value * Value + 1)) + 2 * System.Math.Atan(1)) * rad2deg
        Acos = Acos
    End Function


    Public Function Sine(ByVal Degrees As Single) As Single
        Sine = System.Math.Sin(Degrees / rad2deg)
    End Function

    ''' <summary>
    ''' Same scheme as Acos with the range -90 to 90; for 0.5, atan(0.5 / 0.866) gives 30.
    ''' </summary>
    Public Function Asin(ByVal Value As Single) As Single
        Asin = 999
        If Value >= 1 Then
            Asin = 90
        End If
        If Value <= -1 Then
            Asin = -90
        End If
        If Asin = 999 Then Asin = (System.Math.Atan(Value / System.Math.Sqrt(-Value * Value + 1))) * rad2deg
        Asin = Asin
    End Function

    Public Function Tangent(ByVal Degrees As Single) As Single
        Tangent = System.Math.Tan(Degrees / rad2deg)
    End Function

    ''' <summary>
    ''' The parameter has no type, so it is Object and is converted at run time under Option Strict
    ''' Off; the result lies between -90 and 90 degrees.
    ''' </summary>
    Public Function ATangent(ByVal Value) As Single
        ATangent = System.Math.Atan(Value) * rad2deg
    End Function

    ''' <summary>
    ''' Both conversions work in Single, so a Double angle passed in, as ArcCtrR2Abs does, is
    ''' narrowed to Single first.
    ''' </summary>
    Public Function Rad(ByVal Angle As Single) As Single     ''Convert from degrees to radians
        Rad = Angle * Math.PI / 180.0#
    End Function

    Public Function Degrees(ByVal Angle As Single) As Single ''Convert from radians to degrees
        Degrees = Angle * 180 / Math.PI
    End Function

    ''' <summary>
    ''' For (0,0) and (3,4) the result is 5.
    ''' </summary>
    Public Function Dist(ByVal x1 As Double, ByVal y1 As Double, ByVal X2 As Double, ByVal Y2 As Double) As Double
        ''------------------------------------------------------------------- 
        ''Returns the distance between a pair of 2D points                  |
        ''------------------------------------------------------------------- 
        Dist = System.Math.Sqrt((x1 - X2) ^ 2.0# + (y1 - Y2) ^ 2.0#)
    End Function

    Public Function Dist3(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal Z2 As Double) As Double
        ''------------------------------------------------------------------- 
        ''Returns the distance between a pair of 3D points                  |
        ''------------------------------------------------------------------- 
        Dist3 = System.Math.Sqrt((x1 - X2) ^ 2.0# + (y1 - Y2) ^ 2.0# + (z1 - Z2) ^ 2.0#)
    End Function

    'WE NEED FOR THE G_CODE PARSER IN BCADPARSER.VB
    Public Function PurgeNumericInput(ByVal StringVal) As Object    ''Remove all but valid characters 
        Dim i As Integer

        Dim NewStrVal As String
        Dim UstrVal As String
        ' Empty or blank input leaves the function unset, so it returns Nothing; input with no
        ' kept characters also returns Nothing.
        If Len(Trim(StringVal)) = 0 Then Exit Function
        For i = 1 To Len(StringVal)
            UstrVal = Mid(StringVal, i, 1)
            ' Only digits, "." and "-" survive, in their original order; "X-12.5A" gives "-12.5".
            ' The form is not checked, so "1-2.3.4" passes through unchanged.
            If (UstrVal >= "0" AndAlso UstrVal <= "9") _
             OrElse (UstrVal = "." OrElse UstrVal = "-") Then
                NewStrVal = NewStrVal & Mid(StringVal, i, 1)
            End If
        Next i
        PurgeNumericInput = NewStrVal

    End Function

    ''' <summary>
    ''' These module fields share names with parameters and locals below (intersection1, x2, X2 and
    ''' others); VB is case-insensitive, so inside those methods the names refer to the parameters
    ''' or locals, not to these fields.
    ''' </summary>
    Private Circles As List(Of RectangleF) = New List(Of RectangleF)
    Private X1 As Integer
    Private Y1 As Integer
    Private X2 As Integer
    Private Y2 As Integer
    Private Drawing As Boolean = False
    Private Intersection1 As PointF
    Private Intersection2 As PointF
    Private NumIntersections As Integer = 0

    'https://stackoverflow.com/questions/3349125/circle-circle-intersection-points
    Public Function FindCircleCircleIntersections( _
        ByVal cx0 As Single, ByVal cy0 As Single, _
        ByVal radius0 As Single, _
        ByVal cx1 As Single, ByVal cy1 As Single, _
        ByVal radius1 As Single, _
        ByRef intersection1 As PointF, _
        ByRef intersection2 As PointF _
    ) As Integer

        ' Works on the line between the two centers; for centers (0,0) and (8,0), both with radius
        ' 5, the distance is 8, a is 4, h is 3, and the points are (4,-3) and (4,3), returning 2.
        Dim dx As Single = cx0 - cx1
        Dim dy As Single = cy0 - cy1
        Dim center_d As Double = System.Math.Sqrt(dx * dx + dy * dy)

        ' The circles are too far apart, or one lies inside the other without touching, so no
        ' point exists and both outputs are set to NaN.
        If (center_d > radius0 + radius1) OrElse _
            (center_d < System.Math.Abs(radius0 - radius1)) Then
            intersection1 = New PointF(Single.NaN, Single.NaN)
            intersection2 = New PointF(Single.NaN, Single.NaN)
            Return 0
        End If

        ' Concentric circles of unequal radius were already caught above; equal radius and equal
        ' center means infinitely many shared points, also reported as 0.
        If (center_d = 0) AndAlso (radius0 = radius1) Then
            intersection1 = New PointF(Single.NaN, Single.NaN)
            intersection2 = New PointF(Single.NaN, Single.NaN)
            Return 0
        End If

        ' a is the distance from the first center, along the center line, to the foot of the
        ' common chord.
        Dim a As Double = _
            (radius0 * radius0 - _
             radius1 * radius1 + _
             center_d * center_d) / (2 * center_d)
        ' h is half the common chord; it is 0 when the circles touch.
        Dim h As Double = System.Math.Sqrt(radius0 * radius0 - a * a)

        ' (x2, y2) is the foot of the chord; the two results lie h away from it, one on each side,
        ' at right angles to the center line.
        Dim x2 As Double = _
            cx0 + a * (cx1 - cx0) / center_d
        Dim y2 As Double = _
            cy0 + a * (cy1 - cy0) / center_d

        intersection1 = New PointF( _
            CSng(x2 + h * (cy1 - cy0) / center_d), _
            CSng(y2 - h * (cx1 - cx0) / center_d))
        intersection2 = New PointF( _
            CSng(x2 - h * (cy1 - cy0) / center_d), _
            CSng(y2 + h * (cx1 - cx0) / center_d))

        ' Only exact outer touching returns 1, and then both points coincide; inner touching
        ' returns 2 with two equal points, and floating error usually keeps exact equality from
        ' occurring.
        If (center_d = radius0 + radius1) Then Return 1
        Return 2
    End Function

    'This is the CircleCenter function in GCADparse
    Public Function CircleCenter(x1 As Double, y1 As Double, X2 As Double, Y2 As Double, x3 As Double, y3 As Double, radius As Double) As Double
        ' Solves the two perpendicular-bisector equations by Cramer's rule, with i as twice the
        ' determinant; for (0,0), (1,1), (2,0), i is -4 and the center is (1,0). The center comes
        ' from the three points alone.
        Dim a = x1 - X2
        Dim b = y1 - Y2
        Dim c = X2 - x3
        Dim d = Y2 - y3
        Dim e = x1 * x1 - X2 * X2
        Dim f = y1 * y1 - Y2 * Y2
        Dim g = X2 * X2 - x3 * x3
        Dim h = Y2 * Y2 - y3 * y3
        Dim i = 2 * (a * d - b * c)

        ' i is zero when the three points lie on one line or two of them coincide; then arcxc and
        ' arcyc keep their previous values and only arczc is set.
        If (i <> 0) Then
            Dim xc = (d * (e + f) - b * (g + h)) / i
            Dim yc = (a * (g + h) - c * (e + f)) / i

            ' Str gives a leading space for non-negative values, and that space is carried into
            ' the words built from these fields.
            Parse.arcxc = Str(xc)
            Parse.arcyc = Str(yc)
        Else
            Dim zc As Double = 0

            Parse.arczc = Str(zc)

        End If

    End Function

    'This is the ArcCtrR2Abs function in GCADPARSE
    Public Function ArcCtrR2Abs() As Object
        ' Finds the point on the arc midway between the endpoints from the chord and the radius,
        ' then lets CircleCenter fit a circle through start, midpoint and end.
        Dim ptrStr As String
        Dim pontytStr As String
        Dim chord As Double
        Dim angletmp As Double
        Dim dx As Double
        Dim dy As Double
        Dim angle As Double 'same as the parser.vb angle
        Dim radius_eq As Double
        Dim xdpth As Double
        Dim xdist As Double
        Dim ydist As Double
        Dim zdist As Double
        Dim xdptr As Double
        Dim ydptr As Double
        Dim zdptr As Double

        ' Only one of the three blocks runs; each works in a different pair of axis values, and if
        ' no flag pair matches, nothing is changed.
        If (gboolean(17) And (gboolean(2) Or gboolean(3))) Then
            ptrStr = ""
            pontytStr = ""

            chord = Val(Dist(Val(xvalue), Val(yvalue), Val(xvalueold), Val(yvalueold)))

            Parse.chord = chord

            dx = System.Math.Abs((Val(xvalue) - Val(xvalueold)))
            dy = System.Math.Abs((Val(yvalue) - Val(yvalueold)))

            ' angletmp is the chord's angle from its longer axis, so it stays within 0 to 45
            ' degrees; a zero-length chord leaves it at 0.
            If (dx > dy) Then
                If (dx <> 0) Then angletmp = System.Math.Atan(dy / dx) * 57.29577951308238
            Else
                If (dy <> 0) Then angletmp = System.Math.Atan(dx / dy) * 57.29577951308238
            End If

            angle = angletmp

            ' This is the distance from the centre to the chord midpoint. A chord that rounding
            ' makes a little longer than 2R gives 0, the semicircle, rather than a negative root.
            radius_eq = Val(System.Math.Sqrt(System.Math.Max(0, ((Val(rvalue)) ^ 2.0#) - ((chord / 2) ^ 2.0#))))

            ' xdpth is the sagitta, the gap between the chord's midpoint and the arc's midpoint;
            ' with R = 5 and a chord of 8, radius_eq is 3 and xdpth is 2.
            xdpth = System.Math.Abs(Val(rvalue)) - radius_eq

            xvalue = xvalue

            xvalueold = xvalueold

            yvalue = yvalue

            yvalueold = yvalueold

            ' Half of old minus new, so xvalue plus xdist is the midpoint of the chord.
            xdist = ((Val(xvalueold) - Val(xvalue)) * 0.5)

            ydist = ((Val(yvalueold) - Val(yvalue)) * 0.5)

            ' ptrStr holds the sagitta times cos(angle) and pontytStr the sagitta times
            ' sin(angle); these are the two parts of an offset at right angles to the chord.
            ptrStr = CStr((xdpth) * System.Math.Cos(Rad(angle)))
            xdptr = CDbl(ptrStr)
            pontytStr = CStr((xdpth) * System.Math.Cos(Rad(Val(90) - angle)))

            ydptr = CDbl(pontytStr)

            angle = angle

            ' The two direction flags pick one of four sign patterns, which sets the side of the
            ' chord the offset points to.
            If Val(xvalue) > Val(xvalueold) Then
                XDir = True
            Else
                XDir = False
            End If

            If Val(yvalue) > Val(yvalueold) Then
                YDir = True
            Else
                YDir = False
            End If

            If System.Math.Abs(Val(xvalue) - Val(xvalueold)) > System.Math.Abs(Val(yvalue) - Val(yvalueold)) Then
                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)
            Else
                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)
            End If

            If Not XDir And Not YDir Then
                xdptr = Val(ptrStr)
                ydptr = (-1 * Val(pontytStr))

                ' Inside each pattern, this test puts the larger part, sagitta times cos(angle),
                ' on whichever axis the chord moves less along.
                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = Val(ptrStr)
                    ydptr = (-1 * Val(pontytStr))
                Else
                    xdptr = Val(pontytStr)
                    ydptr = (-1 * Val(ptrStr))
                End If

            ElseIf Not XDir And YDir Then
                xdptr = (-1 * Val(ptrStr))
                ydptr = (-1 * Val(pontytStr))

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = (-1 * Val(ptrStr))
                    ydptr = (-1 * Val(pontytStr))
                Else
                    xdptr = (-1 * Val(pontytStr))
                    ydptr = (-1 * Val(ptrStr))
                End If

            ElseIf XDir And YDir Then
                xdptr = (-1 * Val(ptrStr))
                ydptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = (-1 * Val(ptrStr))
                    ydptr = Val(pontytStr)
                Else
                    xdptr = (-1 * Val(pontytStr))
                    ydptr = Val(ptrStr)
                End If

            ElseIf XDir And Not YDir Then

                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = Val(ptrStr)
                    ydptr = Val(pontytStr)
                Else
                    xdptr = Val(pontytStr)
                    ydptr = Val(ptrStr)
                End If

            End If

            ' gboolean(3) and a negative rvalue each mirror the offset to the other side of the
            ' chord, so when both hold they cancel out.
            If gboolean(3) Then xdptr = (-1 * xdptr)
            If gboolean(3) Then ydptr = (-1 * ydptr)
            If Val(rvalue) < 0 Then xdptr = (-1 * xdptr)
            If Val(rvalue) < 0 Then ydptr = (-1 * ydptr)

            ' From (0,0) to (10,0) with R = 5 under gboolean(2), the offset is (0,5), so Pt2 is
            ' (5,5) and the center is (5,0).
            If gboolean(2) Or gboolean(3) Then PtX = (Val(xvalue) + xdist + xdptr)
            If gboolean(2) Or gboolean(3) Then PtY = (Val(yvalue) + ydist + ydptr)

            Pt1X = CStr(xvalueold)
            Pt1Y = CStr(yvalueold)
            Pt2X = PtX
            Pt2Y = PtY
            Pt3X = CStr(xvalue)
            Pt3Y = CStr(yvalue)

            ' With a negative R, Pt2 lies on the mirrored short arc, whose circle has the other of
            ' the two possible centers.
            Nullstring = CircleCenter(Val(Pt1X), Val(Pt1Y), Val(Pt2X), Val(Pt2Y), Val(Pt3X), Val(Pt3Y), System.Math.Abs(Val(rvalue)))

            ' charformat(9) and charformat(10) supply the Format patterns; firstchar gives the
            ' word letters.
            arcxc = Format(arcxc, charformat(9))
            arcyc = Format(arcyc, charformat(10))

            iword = firstchar(9) & Str(arcxc)
            jword = firstchar(10) & Str(arcyc)

            ivalue = arcxc
            jvalue = arcyc

            ' GetAngle returns the angle at the end point between the chord and the radius; in the
            ' triangle of start, end and center, two sides are radii, so the sweep is 180 minus
            ' twice that angle.
            arcsweep = GetAngle(xvalueold, yvalueold, xvalue, yvalue, arcxc, arcyc)

            ' For a quarter arc from (5,0) to (0,5) about (0,0), GetAngle gives 45 and the sweep
            ' is 90.
            arcsweep = 180 - (Val(arcsweep) * 2)

            ' A negative R asks for the long arc, so 90 becomes 270.
            If Val(rvalue) < 0 Then
                arcsweep = 360 - Val(arcsweep)
            End If

            StrContent2 = firstchar(9) + Str(arcxc) + Spaces + firstchar(10) + Str(arcyc)

            StrContent2 = StrContent2
        ElseIf (gboolean(18) And (gboolean(2) Or gboolean(3))) Then
            ptrStr = ""
            pontytStr = ""

            chord = Val(Dist(Val(xvalue), Val(zvalue), Val(xvalueold), Val(zvalueold)))

            Parse.chord = chord

            dx = System.Math.Abs((Val(xvalue) - Val(xvalueold)))
            dy = System.Math.Abs((Val(zvalue) - Val(zvalueold)))

            If (dx > dy) Then
                If (dx <> 0) Then angletmp = System.Math.Atan(dy / dx) * 57.29577951308238
            Else
                If (dy <> 0) Then angletmp = System.Math.Atan(dx / dy) * 57.29577951308238
            End If

            angle = angletmp

            radius_eq = Val(System.Math.Sqrt(System.Math.Max(0, ((Val(rvalue)) ^ 2.0#) - ((chord / 2) ^ 2.0#))))

            xdpth = System.Math.Abs(Val(rvalue)) - radius_eq

            xdist = ((Val(xvalueold) - Val(xvalue)) * 0.5)

            zdist = ((Val(zvalueold) - Val(zvalue)) * 0.5)

            ptrStr = CStr((xdpth) * System.Math.Cos(Rad(angle)))

            xdptr = Val(ptrStr)

            pontytStr = CStr((xdpth) * System.Math.Cos(Rad(Val(90) - angle)))

            zdptr = CDbl(pontytStr)

            angle = angle

            If Val(xvalue) > Val(xvalueold) Then
                XDir = True
            Else
                XDir = False
            End If

            If Val(zvalue) > Val(zvalueold) Then
                ZDir = True
            Else
                ZDir = False
            End If

            If System.Math.Abs(Val(xvalue) - Val(xvalueold)) > System.Math.Abs(Val(zvalue) - Val(zvalueold)) Then
                xdptr = Val(ptrStr)
                zdptr = Val(pontytStr)
            Else
                xdptr = Val(ptrStr)
                zdptr = Val(pontytStr)
            End If

            If Not XDir And Not ZDir Then
                xdptr = (-1 * Val(ptrStr))
                zdptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(zdist) Then
                    xdptr = (-1 * Val(ptrStr))
                    zdptr = Val(pontytStr)
                Else
                    xdptr = (-1 * Val(pontytStr))
                    zdptr = Val(ptrStr)
                End If

            ElseIf Not XDir And ZDir Then

                xdptr = Val(ptrStr)
                zdptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(zdist) Then
                    xdptr = Val(ptrStr)
                    zdptr = Val(pontytStr)
                Else
                    xdptr = Val(pontytStr)
                    zdptr = Val(ptrStr)
                End If

            ElseIf XDir And ZDir Then

                xdptr = Val(ptrStr)
                zdptr = (-1 * Val(pontytStr))

                If System.Math.Abs(xdist) <= System.Math.Abs(zdist) Then
                    xdptr = Val(ptrStr)
                    zdptr = (-1 * Val(pontytStr))
                Else
                    xdptr = Val(pontytStr)
                    zdptr = (-1 * Val(ptrStr))
                End If

            ElseIf XDir And Not ZDir Then

                xdptr = Val(ptrStr)
                zdptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(zdist) Then
                    xdptr = (-1 * Val(ptrStr))
                    zdptr = (-1 * Val(pontytStr))
                Else
                    xdptr = (-1 * Val(pontytStr))
                    zdptr = (-1 * Val(ptrStr))
                End If

            End If


            If gboolean(3) Then xdptr = (-1 * xdptr)
            If gboolean(3) Then zdptr = (-1 * zdptr)
            If Val(rvalue) < 0 Then xdptr = (-1 * xdptr)
            If Val(rvalue) < 0 Then zdptr = (-1 * zdptr)

            If gboolean(2) Or gboolean(3) Then PtX = Val(xvalue) + xdist + xdptr
            If gboolean(2) Or gboolean(3) Then PtZ = Val(zvalue) + zdist + zdptr

            Pt1X = CStr(xvalueold)
            Pt1Z = CStr(zvalueold)
            Pt2X = PtX
            Pt2Z = PtZ
            Pt3X = CStr(xvalue)
            Pt3Z = CStr(zvalue)

            Nullstring = CircleCenter(Val(Pt1X), Val(Pt1Z), Val(Pt2X), Val(Pt2Z), Val(Pt3X), Val(Pt3Z), System.Math.Abs(Val(rvalue)))

            ' CircleCenter writes the plane's second coordinate into arcyc, so here arcyc holds
            ' the Z of the center.
            arcxc = Format(arcxc, charformat(9))
            arcyc = Format(arcyc, charformat(11))
            arczc = Format(arcyc, charformat(11))
            iword = firstchar(9) & Str(arcxc)
            ' The Y word does not apply in this plane and is cleared so that no earlier value
            ' remains.
            jword = Nothing
            kword = firstchar(11) & Str(arczc)
            ivalue = arcxc
            jvalue = arcyc
            kvalue = arczc
            arcsweep = GetAngle(xvalueold, zvalueold, xvalue, zvalue, arcxc, arczc)
            arcsweep = 180 - (Val(arcsweep) * 2)

            If Val(rvalue) < 0 Then
                arcsweep = 360 - Val(arcsweep)
            End If

            arcsweep = arcsweep
            StrContent2 = firstchar(9) + Str(arcxc) + Spaces + firstchar(11) + Str(arczc)

            StrContent2 = StrContent2

        ElseIf (gboolean(19) And (gboolean(2) Or gboolean(3))) Then
            ptrStr = ""
            pontytStr = ""

            chord = Val(Dist(Val(yvalue), Val(zvalue), Val(yvalueold), Val(zvalueold)))

            Parse.chord = chord

            dx = System.Math.Abs((Val(yvalue) - Val(yvalueold)))
            dy = System.Math.Abs((Val(zvalue) - Val(zvalueold)))

            If (dx > dy) Then
                If (dx <> 0) Then angletmp = System.Math.Atan(dy / dx) * 57.29577951308238
            Else
                If (dy <> 0) Then angletmp = System.Math.Atan(dx / dy) * 57.29577951308238
            End If

            angle = angletmp

            radius_eq = Val(System.Math.Sqrt(System.Math.Max(0, ((Val(rvalue)) ^ 2.0#) - ((chord / 2) ^ 2.0#))))

            xdpth = System.Math.Abs(Val(rvalue)) - radius_eq

            xdist = ((Val(yvalueold) - Val(yvalue)) * 0.5)

            ydist = ((Val(zvalueold) - Val(zvalue)) * 0.5)

            ptrStr = CStr((xdpth) * System.Math.Cos(Rad(angle)))

            xdptr = Val(ptrStr)

            pontytStr = CStr((xdpth) * System.Math.Cos(Rad(Val(90) - angle)))

            ydptr = CDbl(pontytStr)

            angle = angle

            If Val(yvalue) > Val(yvalueold) Then
                YDir = True
            Else
                YDir = False
            End If

            If Val(zvalue) > Val(zvalueold) Then
                ZDir = True
            Else
                ZDir = False
            End If

            If System.Math.Abs(Val(yvalue) - Val(yvalueold)) > System.Math.Abs(Val(zvalue) - Val(zvalueold)) Then
                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)
            Else
                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)
            End If

            If Not YDir And Not ZDir Then
                xdptr = Val(ptrStr)
                ydptr = (-1 * Val(pontytStr))

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = Val(ptrStr)
                    ydptr = (-1 * Val(pontytStr))
                Else
                    xdptr = Val(pontytStr)
                    ydptr = (-1 * Val(ptrStr))
                End If

            ElseIf Not YDir And ZDir Then
                xdptr = (-1 * Val(ptrStr))
                ydptr = (-1 * Val(pontytStr))

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = (-1 * Val(ptrStr))
                    ydptr = (-1 * Val(pontytStr))
                Else
                    xdptr = (-1 * Val(pontytStr))
                    ydptr = (-1 * Val(ptrStr))
                End If
            ElseIf YDir And ZDir Then
                xdptr = (-1 * Val(ptrStr))
                ydptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = (-1 * Val(ptrStr))
                    ydptr = Val(pontytStr)
                Else
                    xdptr = (-1 * Val(pontytStr))
                    ydptr = Val(ptrStr)
                End If
            ElseIf YDir And Not ZDir Then
                xdptr = Val(ptrStr)
                ydptr = Val(pontytStr)

                If System.Math.Abs(xdist) <= System.Math.Abs(ydist) Then
                    xdptr = Val(ptrStr)
                    ydptr = Val(pontytStr)
                Else
                    xdptr = Val(pontytStr)
                    ydptr = Val(ptrStr)
                End If
            End If


            If gboolean(3) Then xdptr = (-1 * xdptr)
            If gboolean(3) Then ydptr = (-1 * ydptr)
            If Val(rvalue) < 0 Then xdptr = (-1 * xdptr)
            If Val(rvalue) < 0 Then ydptr = (-1 * ydptr)

            If gboolean(2) Or gboolean(3) Then PtY = Val(yvalue) + xdist + xdptr
            If gboolean(2) Or gboolean(3) Then PtZ = Val(zvalue) + ydist + ydptr

            Pt1Y = CStr(yvalueold)
            Pt1Z = CStr(zvalueold)
            Pt2Y = PtY
            Pt2Z = PtZ
            Pt3Y = CStr(yvalue)
            Pt3Z = CStr(zvalue)

            Nullstring = CircleCenter(Val(Pt1Y), Val(Pt1Z), Val(Pt2Y), Val(Pt2Z), Val(Pt3Y), Val(Pt3Z), System.Math.Abs(Val(rvalue)))

            ' CircleCenter put the Y center in arcxc and the Z center in arcyc; arczc must be
            ' copied before arcyc is overwritten.
            arczc = arcyc
            arcyc = arcxc

            arcxc = Format(arcxc, charformat(9))
            arcyc = Format(arcyc, charformat(10))
            arczc = Format(arczc, charformat(11))

            iword = Nothing
            jword = firstchar(10) & Str(arcyc)
            kword = firstchar(11) & Str(arczc)
            ivalue = arcxc
            jvalue = arcyc
            kvalue = arczc
            ' Reads the center after the shift above, so arcyc and arczc are Y and Z.
            arcsweep = GetAngle(yvalueold, zvalueold, yvalue, zvalue, arcyc, arczc)

            arcsweep = 180 - (Val(arcsweep) * 2)

            If Val(rvalue) < 0 Then
                arcsweep = 360 - Val(arcsweep)
            End If

            arcsweep = arcsweep
            StrContent2 = firstchar(10) & Str(arcyc) & Spaces & firstchar(11) & Str(arczc)
            StrContent2 = StrContent2
        End If
    End Function

    ''' <summary>
    ''' Returns, in degrees, the angle at vertex B between the lines to A and to C.
    ''' </summary>
    Public Function GetAngle(Ax As Double, Ay As Double, Bx As Double, By As Double, Cx As Double, Cy As Double) As Double

        'The arc's angle is found by the angle of the law of cosines by the 3 points
        '(according with internet), the 3 points are in this case:
        'the starting point, the radius point, and the end point (Pt1, Pt3, Pt5)
        Dim BC As Double : BC = System.Math.Sqrt((Bx - Cx) ^ 2.0# + (By - Cy) ^ 2.0#)
        Dim AC As Double : AC = System.Math.Sqrt((Ax - Cx) ^ 2.0# + (Ay - Cy) ^ 2.0#)
        Dim AB As Double : AB = System.Math.Sqrt((Ax - Bx) ^ 2.0# + (Ay - By) ^ 2.0#)
        ' From AC² = AB² + BC² - 2·AB·BC·cos B; Acos takes a Single, so the result carries Single
        ' precision.
        GetAngle = Acos((AC ^ 2.0# - BC ^ 2.0# - AB ^ 2.0#) / (-2.0# * BC * AB))
    End Function

    'From the following internet addresses:
    'https://stackoverflow.com/questions/18756608/drawing-an-arc-dim-as-two-points-and-angle-between
    Public Function AngleFromPoint(ByVal FromPoint As Parse.Point, ByVal ToPoint As Parse.Point) As Double

        Dim addition As Integer
        ' Boolean ToString gives "True" or "False", so the key is one of four strings describing
        ' where ToPoint lies relative to FromPoint.
        Dim ToRight As String = String.Concat((FromPoint.x < ToPoint.x).ToString, ":", (FromPoint.y < ToPoint.y).ToString)

        ' Atan covers only -90 to 90, so targets to the left get 180 whatever their y, and targets
        ' right and below get 360 to turn the negative result into 270 to 360.
        Select Case ToRight
            Case "True:True"
                addition = 0
            Case "True:False"
                addition = 360
            Case "False:False"
                addition = 180
            Case "False:True"
                addition = 180
        End Select

        ' When both x values are equal, the division yields ±Infinity, and Atan turns that into
        ' ±90; straight up gives 90 and straight down gives 270.
        Dim dValue As Double = FromPoint.x - ToPoint.x

        ' From (0,0) to (1,1) gives 45, to (-1,1) gives 135, to (-1,-1) gives 225 and to (1,-1)
        ' gives 315; a target straight to the right gives 360, not 0.
        Return System.Math.Atan((FromPoint.y - ToPoint.y) / dValue) * rad2deg + addition

    End Function

End Module
