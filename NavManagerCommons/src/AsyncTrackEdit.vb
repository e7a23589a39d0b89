''' <summary>
''' Edits recorded track points on a background task: it despikes or smooths one chosen series,
''' projects points onto a reference route for KP and DCC, or samples elevation from a terrain grid.
''' Each public method starts its private worker through Task.Factory.StartNew with the same
''' EditSettings. The worker changes the TrackPoint objects of Settings.TrackFiles in place and
''' returns that same list. Despike and smooth copy the series picked by ValueToEdit (X and Y
''' separately, Z, or Heading) into a list, filter it, and write it back by index. The edits land on
''' the caller's objects from another thread, so the task should be awaited before those tracks are
''' read or changed.
''' </summary>
Public Class AsyncTrackEdit

    Public Enum EditValue
        PositionXY
        Elevation
        Heading
        ''' <summary>
        ''' Despike and smooth have no case for this value, so with it selected they leave every
        ''' track unchanged.
        ''' </summary>
        KpDcc
    End Enum

    ''' <summary>
    ''' Each worker reads only part of this. Despike uses SpikeTollerance and SpikeRange, and smooth
    ''' uses SmoothIterations and SmoothRange, both with ValueToEdit. KP/DCC uses RefRoute and the
    ''' two Is...Computed flags, and elevation uses RefTerrain and IsElevationOverrideAll.
    ''' </summary>
    Public Class EditSettings
        Public TrackFiles As List(Of TrackLine)
        Public RefRoute As JakRoute.Route
        Public RefTerrain As JakTerrain.Grid

        Public SpikeTollerance As Double
        Public SpikeRange As Integer
        Public SmoothIterations As Integer
        Public SmoothRange As Integer

        Public IsKpComputed As Boolean
        Public IsDccComputed As Boolean

        Public IsElevationOverrideAll As Boolean
        Public ValueToEdit As EditValue

    End Class

    ''' <summary>
    ''' The task's result is Settings.TrackFiles itself, not a copy. The lambda captures the
    ''' settings object, so changing its fields while the task runs changes the work done.
    ''' </summary>
    Function DespikeTracksAsync(ByVal Settings As EditSettings) As Task(Of List(Of TrackLine))

        Return Task.Factory.StartNew(Function() TrackDespike(Settings))

    End Function

    Function SmoothTracksAsync(ByVal Settings As EditSettings) As Task(Of List(Of TrackLine))

        Return Task.Factory.StartNew(Function() TrackSmooth(Settings))

    End Function

    Function GetTrackKpDccAsync(ByVal Settings As EditSettings) As Task(Of List(Of TrackLine))

        Return Task.Factory.StartNew(Function() ComputeKpDcc(Settings))

    End Function

    Function GetTrackElevetionAsync(ByVal Settings As EditSettings) As Task(Of List(Of TrackLine))

        Return Task.Factory.StartNew(Function() ComputeElevation(Settings))

    End Function

    Private Function TrackDespike(ByVal Settings As EditSettings) As List(Of TrackLine)

        Dim X As New List(Of Double)
        Dim Y As New List(Of Double)

        Dim Values As New List(Of Double)
        Dim ValuesX As New List(Of Double)
        Dim ValuesY As New List(Of Double)

        For Each Track As TrackLine In Settings.TrackFiles

            ' X and Y are reused for every track; without this clear, a later track would be
            ' filtered with the earlier track's values in front and written back misaligned.
            X.Clear()
            Y.Clear()

            ' A ValueToEdit that matches no case skips the track untouched.
            Select Case Settings.ValueToEdit

                Case EditValue.PositionXY

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Position.X)
                        Y.Add(pnt.Position.Y)
                    Next

                    ' Each axis is despiked on its own, so a spike in X alone only moves X.
                    ValuesX = DespikeArray(X, Settings.SpikeTollerance, Settings.SpikeRange)
                    ValuesY = DespikeArray(Y, Settings.SpikeTollerance, Settings.SpikeRange)

                    ' Index i lines up because DespikeArray returns one value per input value, in
                    ' the same order.
                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Position.X = ValuesX(i)
                        Track.Points(i).Position.Y = ValuesY(i)
                    Next i

                Case EditValue.Elevation

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Position.Z)
                    Next

                    Values = DespikeArray(X, Settings.SpikeTollerance, Settings.SpikeRange)

                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Position.Z = Values(i)
                    Next i

                Case EditValue.Heading

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Heading)
                    Next

                    Values = DespikeArray(X, Settings.SpikeTollerance, Settings.SpikeRange)

                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Heading = Values(i)
                    Next i

            End Select
            
        Next

        Return Settings.TrackFiles
    End Function

    ''' <summary>
    ''' Unlike DespikeArray, SmoothArray overwrites and returns the list it is given, so ValuesX,
    ''' ValuesY and Values are X or Y themselves. They are written back before the next track's
    ''' Clear empties them.
    ''' </summary>
    Private Function TrackSmooth(ByVal Settings As EditSettings) As List(Of TrackLine)

        Dim X As New List(Of Double)
        Dim Y As New List(Of Double)

        Dim Values As New List(Of Double)
        Dim ValuesX As New List(Of Double)
        Dim ValuesY As New List(Of Double)

        For Each Track As TrackLine In Settings.TrackFiles

            X.Clear()
            Y.Clear()

            Select Case Settings.ValueToEdit

                Case EditValue.PositionXY

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Position.X)
                        Y.Add(pnt.Position.Y)
                    Next

                    ValuesX = SmoothArray(X, Settings.SmoothIterations, Settings.SmoothRange)
                    ValuesY = SmoothArray(Y, Settings.SmoothIterations, Settings.SmoothRange)

                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Position.X = ValuesX(i)
                        Track.Points(i).Position.Y = ValuesY(i)
                    Next i

                Case EditValue.Elevation

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Position.Z)
                    Next

                    Values = SmoothArray(X, Settings.SmoothIterations, Settings.SmoothRange)

                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Position.Z = Values(i)
                    Next i

                Case EditValue.Heading

                    For Each pnt As TrackPoint In Track.Points
                        X.Add(pnt.Heading)
                    Next

                    Values = SmoothArray(X, Settings.SmoothIterations, Settings.SmoothRange)

                    For i As Integer = 0 To Track.Points.Count - 1
                        Track.Points(i).Heading = Values(i)
                    Next i

            End Select

        Next

        Return Settings.TrackFiles
    End Function

    Private Function ComputeKpDcc(ByVal Settings As EditSettings) As List(Of TrackLine)

        Dim x As Double
        Dim y As Double
        Dim kp As Double
        Dim dcc As Double

        For Each track As TrackLine In Settings.TrackFiles
            For Each pnt As TrackPoint In track.Points

                ' kp and dcc are filled by this call and shared across points; the projected x and
                ' y are not used. Projection runs even when both flags are off.
                Settings.RefRoute.ProjectPointOnRoute(pnt.Position.X, pnt.Position.Y, x, y, kp, dcc)

                If Settings.IsDccComputed Then
                    pnt.DCC = dcc
                End If

                If Settings.IsKpComputed Then
                    pnt.MetricKP = kp
                End If

            Next
        Next

        Return Settings.TrackFiles
    End Function

    Private Function ComputeElevation(ByVal Settings As EditSettings) As List(Of TrackLine)

        Dim elev As Double

        For Each track As TrackLine In Settings.TrackFiles
            For Each pnt As TrackPoint In track.Points

                elev = Settings.RefTerrain.GetPointElevation(pnt.Position)

                ' A NaN from the terrain is written only with IsElevationOverrideAll, which then
                ' sets Z to NaN; otherwise the point keeps its old Z. Any other elevation always
                ' replaces Z.
                If Double.IsNaN(elev) Then
                    If Settings.IsElevationOverrideAll Then
                        pnt.Position.Z = elev
                    End If
                Else
                    pnt.Position.Z = elev
                End If
            Next
        Next

        Return Settings.TrackFiles
    End Function

    ''' <summary>
    ''' Applies a moving average of half-width Range, repeated Iterations times, in place.
    ''' alldata(i) is replaced at once, so the window for i+1 already holds the smoothed value at i.
    ''' Near either end the window shrinks to stay symmetric, so the first and last values never
    ''' change. Empty input, or Iterations below 1, leaves the values as they were.
    ''' </summary>
    Private Function SmoothArray(ByVal Values As List(Of Double), ByVal Iterations As Integer, ByVal Range As Integer) As List(Of Double)
        Dim alldata(Values.Count - 1) As Double
        Dim tempData() As Double

        ' Shrinks Range so the full window fits the list, e.g. 10 values with Range 5 gives Range
        ' 3, and one or two values give Range 0.
        If Range * 2 > Values.Count - 1 Then
            Range = Math.Max(CInt(Math.Floor((Values.Count - 1) / 2)) - 1, 0)
        End If

        For i As Integer = 0 To Values.Count - 1
            alldata(i) = Values(i)
        Next

        For sm As Integer = 1 To Iterations
            For i As Integer = 0 To Values.Count - 1

                If i < Range Then
                    ' Start zone: the window is alldata(0) to alldata(2*i), centred on i.
                    ReDim tempData(i * 2)
                    For j As Integer = 0 To i
                        tempData(i + j) = alldata(i + j)
                        tempData(i - j) = alldata(i - j)
                    Next j
                ElseIf i > Values.Count - 1 - Range Then
                    ' Mirror of the start zone: half-width Count-1-i, so the window ends on the
                    ' last value.
                    ReDim tempData((Values.Count - 1 - i) * 2)
                    For j As Integer = 0 To Values.Count - 1 - i
                        tempData(Values.Count - 1 - i + j) = alldata(i + j)
                        tempData(Values.Count - 1 - i - j) = alldata(i - j)
                    Next j
                Else
                    ReDim tempData(Range * 2)
                    For j As Integer = 0 To Range
                        tempData(Range + j) = alldata(i + j)
                        tempData(Range - j) = alldata(i - j)
                    Next j
                End If

                ' If Average returns the mean, [0,0,9,0,0] with Range 1 and one pass gives
                ' [0,3,4,1.33,0]. The 4 averages the already-smoothed 3 with 9 and 0.
                alldata(i) = JakMathLib.Values.Average(tempData)

            Next
        Next

        ' The caller's list is overwritten and returned, not copied.
        For i As Integer = 0 To Values.Count - 1
            Values(i) = alldata(i)
        Next

        Return Values

    End Function

    ''' <summary>
    ''' Checks each value against the local trend, reading only OriginalData so that a replaced
    ''' value never sways later checks. Points up to index Range look only ahead, points from
    ''' Count-Range+1 on look only back, and the rest look both ways. Range must be at least 2 and
    ''' there must be at least 2*Range values, because windows are indexed at 1 or Range-2 and the
    ''' head reaches index 2*Range-1; Range is not clamped here. Returns a new list and leaves
    ''' Values as it was.
    ''' </summary>
    Private Function DespikeArray(ByVal Values As List(Of Double), ByVal Tollerance As Double, ByVal Range As Integer) As List(Of Double)
        Dim pastData(Range - 1) As Double
        Dim futureData(Range - 1) As Double
        Dim pastTrend As Double
        Dim futureTrend As Double
        Dim futureLowerLimit As Double
        Dim futureUpperLimit As Double
        Dim pastLowerLimit As Double
        Dim pastUpperLimit As Double
        Dim OriginalData(Values.Count - 1) As Double
        Dim computedValues(Values.Count - 1) As Double

        'Assigned original data
        For i As Integer = 0 To Values.Count - 1
            OriginalData(i) = Values(i)
            computedValues(i) = Values(i)
        Next

        For posValue As Integer = 0 To Values.Count - 1

            If posValue <= Range Then
                For j As Integer = 0 To Range - 1
                    futureData(j) = OriginalData(posValue + j)
                Next j

                futureTrend = JakMathLib.Values.Trend(futureData)

                ' The limits bracket the trend by the fraction Tollerance of its size, with lower
                ' below upper for either sign. Trend 2 with Tollerance 0.5 gives 1 to 3, and trend
                ' -2 gives -3 to -1.
                If futureTrend >= 0 Then
                    futureLowerLimit = Math.Abs(futureTrend) - Math.Abs(futureTrend) * Tollerance
                    futureUpperLimit = Math.Abs(futureTrend) + Math.Abs(futureTrend) * Tollerance
                Else
                    futureLowerLimit = -(Math.Abs(futureTrend) + Math.Abs(futureTrend) * Tollerance)
                    futureUpperLimit = -(Math.Abs(futureTrend) - Math.Abs(futureTrend) * Tollerance)
                End If

                ' The point is checked against the next one stepped back by the trend.
                If OriginalData(posValue) > futureData(1) - futureUpperLimit And OriginalData(posValue) < futureData(1) - futureLowerLimit Then
                    computedValues(posValue) = OriginalData(posValue)
                Else
                    ' Example: with next value 10, trend 2 and Tollerance 0.5, values strictly
                    ' between 7 and 9 are kept, and 20 becomes 8. A zero trend leaves an empty
                    ' open interval, so the value always becomes the next one.
                    computedValues(posValue) = futureData(1) - futureTrend
                End If


            ElseIf posValue >= Values.Count - (Range - 1) Then
                For j As Integer = 0 To Range - 1
                    ' The window is the last Range values ending at posValue, in order, so element
                    ' Range-2 is the previous value.
                    pastData(j) = OriginalData(posValue - (Range - 1) + j)
                Next

                pastTrend = JakMathLib.Values.Trend(pastData)

                If pastTrend >= 0 Then
                    pastLowerLimit = Math.Abs(pastTrend) - Math.Abs(pastTrend) * Tollerance
                    pastUpperLimit = Math.Abs(pastTrend) + Math.Abs(pastTrend) * Tollerance
                Else
                    pastLowerLimit = -(Math.Abs(pastTrend) + Math.Abs(pastTrend) * Tollerance)
                    pastUpperLimit = -(Math.Abs(pastTrend) - Math.Abs(pastTrend) * Tollerance)
                End If

                ' Here against the previous one stepped on by the trend.
                If OriginalData(posValue) > pastData(Range - 2) + pastLowerLimit And OriginalData(posValue) < pastData(Range - 2) + pastUpperLimit Then
                    computedValues(posValue) = OriginalData(posValue)
                Else
                    computedValues(posValue) = pastData(Range - 2) + pastTrend
                End If


            Else
                ' futureData runs forward from posValue while pastData runs backward, so element 1
                ' of each is the next and the previous value.
                For j As Integer = 0 To Range - 1
                    futureData(j) = OriginalData(posValue + j)
                Next
                For j As Integer = 0 To Range - 1
                    pastData(j) = OriginalData(posValue - j)
                Next

                futureTrend = JakMathLib.Values.Trend(futureData)
                pastTrend = JakMathLib.Values.Trend(pastData)

                If futureTrend >= 0 Then
                    futureLowerLimit = Math.Abs(futureTrend) - Math.Abs(futureTrend) * Tollerance
                    futureUpperLimit = Math.Abs(futureTrend) + Math.Abs(futureTrend) * Tollerance
                Else
                    futureLowerLimit = -(Math.Abs(futureTrend) + Math.Abs(futureTrend) * Tollerance)
                    futureUpperLimit = -(Math.Abs(futureTrend) - Math.Abs(futureTrend) * Tollerance)
                End If

                If pastTrend >= 0 Then
                    pastLowerLimit = Math.Abs(pastTrend) - Math.Abs(pastTrend) * Tollerance
                    pastUpperLimit = Math.Abs(pastTrend) + Math.Abs(pastTrend) * Tollerance
                Else
                    pastLowerLimit = -(Math.Abs(pastTrend) + Math.Abs(pastTrend) * Tollerance)
                    pastUpperLimit = -(Math.Abs(pastTrend) - Math.Abs(pastTrend) * Tollerance)
                End If

                ' Bounds are inclusive here, unlike the one-sided zones. The value stays if either
                ' neighbour's test accepts it, and both tests subtract the limits from the
                ' neighbour.
                If OriginalData(posValue) >= futureData(1) - futureUpperLimit And OriginalData(posValue) <= futureData(1) - futureLowerLimit Then
                    computedValues(posValue) = OriginalData(posValue)
                ElseIf OriginalData(posValue) >= pastData(1) - pastUpperLimit And OriginalData(posValue) <= pastData(1) - pastLowerLimit Then
                    computedValues(posValue) = OriginalData(posValue)
                Else
                    ' Averages the two neighbour-based estimates. For example, next 10 with trend
                    ' 2 and previous 4 with trend -2 give (8 + 6) / 2 = 7.
                    computedValues(posValue) = ((futureData(1) - futureTrend + (pastData(1) - pastTrend)) / 2)
                End If
            End If

        Next
        Return computedValues.ToList
    End Function

End Class
