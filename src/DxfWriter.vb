''' <summary>
''' Turns the current motion block, held in shared module-level state, into one DXF entity and
''' appends its text to the accumulated dxfoutput string. DxfOut reads the axis flags, the gboolean
''' flag table, the current and previous coordinates and the arc center values. It writes a POINT
''' for flag 0 or flags 81 to 89, a LINE for flag 1, and an ARC or CIRCLE for flags 2 and 3, with
''' flags 17, 18 and 19 choosing which axes form the arc plane. Each entity is built in dxfoutput2,
''' and later branches overwrite earlier ones, so at most one entity is appended per call. The
''' previous coordinates must already hold the start of the move before it is called.
''' </summary>
Module DxfWriter

    Sub DxfOut()

        DXFOutON = True
        dxfmotion = True

        ' The guard below depends only on this value, so a block that sets none of the x, y, z, i,
        ' j or k flags appends nothing, whatever its other flags say.
        dxfmotion = (xboolean Or yboolean Or zboolean Or iboolean Or jboolean Or kboolean)

        If DXFOutON And dxfmotion Then

            ' On a lathe the Y center and the Y coordinate are forced to zero before any entity is
            ' built, so every lathe entity lies at Y = 0; these shared values stay zeroed after
            ' the call returns.
            If machinetype = "LATHE" Then
                arcyc = 0
                yvalue = 0
            End If

            Dim filestring As String
            filestring = ""

            ' Cleared first so that a call with motion but no matching entity flag appends an
            ' empty string at the end rather than the previous entity again.
            dxfoutput2 = ""

            ' A POINT is only written when X, Y and Z all have values; Trim removes the leading
            ' space Str puts before positive numbers, so 12.5 becomes "12.5" rather than " 12.5".
            If (gboolean(81) Or gboolean(82) Or gboolean(83) Or gboolean(84) Or gboolean(85) Or gboolean(86) Or gboolean(87) Or gboolean(88) Or gboolean(89)) And _
                xvalue.HasValue And yvalue.HasValue And zvalue.HasValue Then

                If Not (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If
                If (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If

                ' DXF group code 0 names the entity type, 8 gives the layer (here "1"), and
                ' 10/20/30 carry the point's X, Y and Z, each code and value on its own
                ' CRLF-terminated line.
                dxfoutput2 = "0" & vbCrLf & "POINT" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring

            End If

            ' Uses the same POINT layout as the block above; if both flag sets are on, this
            ' assignment replaces the earlier one.
            If gboolean(0) And _
            xvalue.HasValue And yvalue.HasValue And zvalue.HasValue Then

                If Not (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If
                If (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If

                dxfoutput2 = "0" & vbCrLf & "POINT" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring
            End If

            ' A LINE runs from the previous position (codes 10/20/30) to the current one (codes
            ' 11/21/31); for example, a move from 0,0,0 to 10,5,0 emits 10 0 20 0 30 0 11 10 21 5
            ' 31 0.
            If gboolean(1) Then

                If Not (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalueold)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalueold)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalueold)) & vbCrLf
                End If
                If Not (machinetype = "LATHE") Then
                    filestring = filestring & "11" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "21" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "31" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If
                If (machinetype = "LATHE") Then
                    filestring = "10" & vbCrLf & Trim(Str(xvalueold)) & vbCrLf & "20" & vbCrLf & Trim(Str(yvalueold)) & vbCrLf & "30" & vbCrLf & Trim(Str(zvalueold)) & vbCrLf
                End If
                If (machinetype = "LATHE") Then
                    filestring = filestring & "11" & vbCrLf & Trim(Str(xvalue)) & vbCrLf & "21" & vbCrLf & Trim(Str(yvalue)) & vbCrLf & "31" & vbCrLf & Trim(Str(zvalue)) & vbCrLf
                End If

                dxfoutput2 = "0" & vbCrLf & "LINE" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring

            End If

            Dim zarc As String
            Dim zangle As String
            Dim zproperty As String
            Dim plane As String
            If gboolean(2) Or gboolean(3) Then

                Dim zcenter As Point
                Dim zstartpoint As Point
                Dim zendpoint As Point
                Dim zstartangle As Double
                Dim zendangle As Double
                Dim center_x As Double
                Dim center_y As Double
                Dim center_z As Double
                Dim zradius As Double
                Dim end_x As Double
                Dim end_y As Double
                Dim end_z As Double

                ' The branches below read the arc center only from arcxc, arcyc and arczc; the
                ' string returned here is stored in Nullstring and not used by this method.
                If arcrvalue.HasValue Then
                    Nullstring = ArcCtrR2Abs()
                End If

                If zstartangle = 360 Then zstartangle = 0
                If zendangle = 360 Then zendangle = 0


                ' The radius is written as a magnitude, so an rvalue of -2.5 gives code 40 a value
                ' of 2.5.
                If (rvalue < 0) Then
                    zradius = (rvalue * -1)
                Else
                    zradius = rvalue
                End If

                ' Flag 17 keeps X and Y as the arc plane, with Z as the elevation taken from the
                ' current Z value, and adds no extrusion vector.
                If gboolean(17) Then
                    zcenter.x = arcxc
                    zcenter.y = arcyc
                    zcenter.z = arczc
                    zstartpoint.x = xvalueold
                    zstartpoint.y = yvalueold
                    zstartpoint.z = zvalueold
                    zendpoint.x = xvalue
                    zendpoint.y = yvalue
                    zendpoint.z = zvalue
                    zstartangle = AngleFromPoint(zcenter, zstartpoint)
                    zendangle = AngleFromPoint(zcenter, zendpoint)
                    center_x = arcxc
                    center_y = arcyc
                    center_z = zvalue
                    end_x = xvalue
                    end_y = yvalue
                    end_z = zvalue
                    plane = ""
                End If
                ' Flag 18 maps world Z onto the arc's local Y and negates Y for the elevation,
                ' matching the extrusion vector (0, -1, 0) written further down, because DXF arcs
                ' are stored in coordinates relative to their extrusion direction.
                If gboolean(18) Then
                    zcenter.x = arcxc
                    zcenter.y = arczc
                    zcenter.z = arcyc
                    zstartpoint.x = xvalueold
                    zstartpoint.y = zvalueold
                    zstartpoint.z = yvalueold
                    zendpoint.x = xvalue
                    zendpoint.y = zvalue
                    zendpoint.z = yvalue
                    zstartangle = AngleFromPoint(zcenter, zstartpoint)
                    zendangle = AngleFromPoint(zcenter, zendpoint)
                    center_x = arcxc
                    center_y = arczc
                    center_z = (yvalue * -1)
                End If
                ' Flag 19 treats Y and Z as the arc's local X and Y, with world X as the
                ' elevation, matching the extrusion vector (1, 0, 0) written further down.
                If gboolean(19) Then
                    zcenter.x = arcyc
                    zcenter.y = arczc
                    zcenter.z = arcxc
                    zstartpoint.x = yvalueold
                    zstartpoint.y = zvalueold
                    zstartpoint.z = xvalueold
                    zendpoint.x = yvalue
                    zendpoint.y = zvalue
                    zendpoint.z = xvalue
                    zstartangle = AngleFromPoint(zcenter, zstartpoint)
                    zendangle = AngleFromPoint(zcenter, zendpoint)
                    center_x = arcyc
                    center_y = arczc
                    center_z = xvalue
                End If

                zarc = ""
                zangle = ""
                zproperty = ""
                plane = ""


                If gboolean(2) Then
                    ' Equal start and end angles mean the move returns to its starting angle, so a
                    ' CIRCLE with only center and radius is written in place of an ARC.
                    If zstartangle = zendangle Then
                        zarc = "0" & vbCrLf & "CIRCLE" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring
                        If Not (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                        If (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If

                    Else
                        zarc = "0" & vbCrLf & "ARC" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring
                        If Not (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                        If (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                    "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                    "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                    "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If

                        ' A DXF ARC is drawn counter-clockwise from angle 50 to angle 51 around
                        ' its extrusion vector, so writing the end angle first gives a curve that
                        ' traces the flag 2 move from start to end in the opposite sense; for
                        ' example, start 90 and end 0 becomes 50 = 0, 51 = 90.
                        If gboolean(18) = False Then
                            zproperty = "50" & vbCrLf & Trim(Str(zendangle)) & vbCrLf & "51" & vbCrLf & Trim(Str(zstartangle)) & vbCrLf
                        End If
                        ' With the (0, -1, 0) extrusion of flag 18 the sense of rotation is
                        ' reversed, so the angle order is swapped relative to the other planes.
                        If gboolean(18) Then
                            zproperty = "50" & vbCrLf & Trim(Str(zstartangle)) & vbCrLf & "51" & vbCrLf & Trim(Str(zendangle)) & vbCrLf
                        End If
                    End If

                    If gboolean(17) Then
                        plane = ""
                    End If

                    ' Codes 210, 220 and 230 give the extrusion direction; with flag 17 none is
                    ' written, and DXF then uses the default +Z normal.
                    If gboolean(18) Then
                        plane = "210" & vbCrLf & "0.0000" & vbCrLf & "220" & vbCrLf & "-1.0000" & vbCrLf & "230" & vbCrLf & "0.0000" & vbCrLf
                    End If

                    If gboolean(19) Then
                        plane = "210" & vbCrLf & "1.0000" & vbCrLf & "220" & vbCrLf & "0.0000" & vbCrLf & "230" & vbCrLf & "0.0000" & vbCrLf
                    End If

                    ' Assembled in a fixed order: entity header, center and radius, angles (empty
                    ' for a circle), then the extrusion vector.
                    dxfoutput2 = zarc & zangle & zproperty & plane
                End If


                ' Flag 3 repeats the flag 2 layout with the order of the two angles reversed in
                ' every plane, so its arc sweeps the other way between the same two points.
                If gboolean(3) Then
                    If zstartangle = zendangle Then
                        zarc = "0" & vbCrLf & "CIRCLE" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring
                        If Not (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                        If (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                    Else
                        zarc = "0" & vbCrLf & "ARC" & vbCrLf & "8" & vbCrLf & "1" & vbCrLf & filestring
                        If Not (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                        If (machinetype = "LATHE") Then
                            zangle = "10" & vbCrLf & Trim(Str(center_x)) & vbCrLf & _
                                     "20" & vbCrLf & Trim(Str(center_y)) & vbCrLf & _
                                     "30" & vbCrLf & Trim(Str(center_z)) & vbCrLf & _
                                     "40" & vbCrLf & Trim(Str(zradius)) & vbCrLf
                        End If
                        If gboolean(18) = False Then
                            ' For planes other than 18, writing the start angle as 50 and the end
                            ' angle as 51 lets the counter-clockwise DXF sweep follow the flag 3
                            ' move directly from start to end.
                            zproperty = "50" & vbCrLf & Trim(Str(zstartangle)) & vbCrLf & "51" & vbCrLf & Trim(Str(zendangle)) & vbCrLf
                        End If
                        If gboolean(18) Then
                            zproperty = "50" & vbCrLf & Trim(Str(zendangle)) & vbCrLf & "51" & vbCrLf & Trim(Str(zstartangle)) & vbCrLf
                        End If
                    End If

                    If gboolean(17) Then
                        plane = ""
                    End If

                    If gboolean(18) Then
                        plane = "210" & vbCrLf & "0.0000" & vbCrLf & "220" & vbCrLf & "-1.0000" & vbCrLf & "230" & vbCrLf & "0.0000" & vbCrLf
                    End If

                    If gboolean(19) Then
                        plane = "210" & vbCrLf & "1.0000" & vbCrLf & "220" & vbCrLf & "0.0000" & vbCrLf & "230" & vbCrLf & "0.0000" & vbCrLf
                    End If

                    dxfoutput2 = zarc & zangle & zproperty & plane
                End If

            End If

            ' Only this line changes dxfoutput, and each call appends at most one entity, so
            ' callers must call once per block, in program order, to keep the entity list in
            ' sequence.
            dxfoutput = dxfoutput & dxfoutput2

        End If

    End Sub

End Module
