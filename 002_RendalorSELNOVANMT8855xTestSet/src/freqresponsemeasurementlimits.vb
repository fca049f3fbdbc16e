''' <summary>
''' Holds two fixed masks of NUM_SEGMENTS segments each. A measurement passes only if it meets every
''' segment that covers its frequency.
''' </summary>
Friend Class FreqResponseMeasurementLimits

    ' *********************************************************************************
    ' * Data for a frequency response limit mask is stored as a series of segments
    ' * defined as a start and stop frequency and the upper and lower limits at those
    ' * frequencies. Limts within the segment can be interpolated and confirm that a
    ' * given measurement is within the mask. This class has defined upper and lower
    ' * limit masks as a series of 3 segments each
    ' *
    ' *
    ' * Constants:
    ' *    NUM_SEGMENTS -- defines the number of segemnts, fixed at 3.
    ' *
    ' * Public Variables:
    ' *    UpperSegments(segmentnumber) -- 0 based array of up to the allowed number
    ' *      of segements passing the upper limits
    ' *    LowerSegments(segmentnumber) -- 0 based array of up to the allowed number
    ' *      of segements passing the lower limits. Note that these segments need not
    ' *      have the same number of segments as the upper limit. Additionally, segments
    ' *      need not be in any given order, though they must be within the 3 given
    ' *
    ' * Public Methods:
    ' *    New(Upperlimit segs() of defaults, Lowerlimit segs() of defaults) -- Intitializes
    ' *      the class with a defined set of segment defaults
    ' *    SetLimits(name of new limits) -- Frequency Response Measurement Limits with new
    ' *      limits to valididate against. Lower limit segments must be within the upper
    ' *      limits segemnts to avoid validation errors
    ' *    checkLimit(segment, freqency in Mhz, measurement guess) -- determines if a guess
    ' *      is within the specified segment if the guess is at the given frequency
    ' *      Returns false if either the check upper or lower limit fails
    ' *    checkUpperSegment(segment, freqency in Mhz, measurement guess) -- determines if a 
    ' *      guess is BELOW the upper limit in the specific segment at the guess frequency
    ' *    checkLowerSegment(segment, freqency in Mhz, measurement guess) -- determines if a 
    ' *      guess is ABOVE the lower limit in the specific segment at the guess frequency
    ' *    checkLimits(frequency, measurement) -- does a checklimit over all segments and 
    ' *      returns false at first segment that the limit is violated in
    ' *    ValidateSegments(*found segment #, 0 based) -- determines if the segments in the
    ' *      lower segment array fall within the limits defined in the upper array. Caution: 
    ' *      this function is order NxN and can be computationally intensive
    ' *
    ' **********************************************************************************
    Public Const NUM_SEGMENTS = 3
    ''' <summary>
    ''' Valid segment indexes are 0 to NUM_SEGMENTS - 1. Any other index passed to the check methods
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public UpperSegments(NUM_SEGMENTS - 1) As FreqResponseLimitSegment
    Public LowerSegments(NUM_SEGMENTS - 1) As FreqResponseLimitSegment


    Public Sub New(ByVal UpperSegDefaults() As FreqResponseLimitSegment, _
                   ByVal LowerSegDefaults() As FreqResponseLimitSegment)
        ' Each default array needs at least NUM_SEGMENTS elements. Only the references are stored,
        ' so SetLimits changes the same segment objects that the caller passed in.
        For x As Integer = 0 To NUM_SEGMENTS - 1
            UpperSegments(x) = UpperSegDefaults(x)
            LowerSegments(x) = LowerSegDefaults(x)
        Next x
    End Sub

    '***************************************************************************
    '* Set the upper and lower measurement limits for a series of 3 segements each
    '* The lower measurement shall stay inside the segments defined on the
    '* upper limit
    '***************************************************************************
    Public Function SetLimits(ByVal newLimits As MT8855.FrequencyResponseMeasurementLimits) As Boolean

        ' And is not short-circuited, so all six SetSegment calls run even after one fails. A
        ' False result can therefore leave some segments updated and others at their old values.
        ' This does not call ValidateSegments.
        SetLimits = (UpperSegments(0).SetSegment(newLimits.UpperSegment1StartFrequency, _
                                newLimits.UpperSegment1StopFrequency, _
                                newLimits.UpperSegment1StartLimit, _
                                newLimits.UpperSegment1StopLimit) _
                And UpperSegments(1).SetSegment(newLimits.UpperSegment2StartFrequency, _
                                newLimits.UpperSegment2StopFrequency, _
                                newLimits.UpperSegment2StartLimit, _
                                newLimits.UpperSegment2StopLimit) _
                And UpperSegments(2).SetSegment(newLimits.UpperSegment3StartFrequency, _
                                newLimits.UpperSegment3StopFrequency, _
                                newLimits.UpperSegment3StartLimit, _
                                newLimits.UpperSegment3StopLimit) _
                And LowerSegments(0).SetSegment(newLimits.LowerSegment1StartFrequency, _
                                newLimits.LowerSegment1StopFrequency, _
                                newLimits.LowerSegment1StartLimit, _
                                newLimits.LowerSegment1StopLimit) _
                And LowerSegments(1).SetSegment(newLimits.LowerSegment2StartFrequency, _
                                newLimits.LowerSegment2StopFrequency, _
                                newLimits.LowerSegment2StartLimit, _
                                newLimits.LowerSegment2StopLimit) _
                And LowerSegments(2).SetSegment(newLimits.LowerSegment3StartFrequency, _
                                newLimits.LowerSegment3StopFrequency, _
                                newLimits.LowerSegment3StartLimit, _
                                newLimits.LowerSegment3StopLimit))

    End Function

    '***************************************************************************
    '* checks to see if a given frequency and measured value is within all segments
    '***************************************************************************
    Public Function checkLimits(ByVal freq As UInt16, ByVal measurement As Single) As Boolean

        'test all segments; the first segment whose limit test fails returns false
        For x As Integer = 0 To NUM_SEGMENTS - 1
            ' A segment that does not cover freq passes. A frequency outside every segment is
            ' accepted, and where segments overlap, all of them must pass.
            If Not checkLimit(x, freq, measurement) Then
                Return False
            End If
        Next x
        Return True
    End Function


    '***************************************************************************
    '* checks to see if a given frequency and measured value is within THIS segment
    '* This will check to make sure that this value is below the upper limit
    '* and above the lower limit
    '***************************************************************************
    Public Function checkLimit(ByVal segment As Integer, ByVal freq As UInt16, ByVal measurement As Single) As Boolean

        ' Both sides are always evaluated. The result is True when neither the upper nor the lower
        ' segment covers freq.
        checkLimit = checkUpperSegment(segment, freq, measurement) And _
                     checkLowerSegment(segment, freq, measurement)

    End Function


    '***************************************************************************
    '* checks to see if a given frequency and measured value is within THIS segment
    '* of the upper limit
    '***************************************************************************
    Public Function checkUpperSegment(ByVal segment As Integer, ByVal freq As UInt16, ByVal measurement As Single) As Boolean

        If (UpperSegments(segment).isFreqInside(freq)) Then
            ' The comparison is inclusive, so a measurement equal to the limit passes. The Single
            ' is widened to Double for the comparison.
            Return (measurement <= UpperSegments(segment).limitAtFrequency(freq))
        End If

        Return True ' accept if we are not within the limit's range

    End Function

    '***************************************************************************
    '* checks to see if a given frequency and measured value is within THIS segment
    '* of the lower limit
    '***************************************************************************
    Public Function checkLowerSegment(ByVal segment As Integer, ByVal freq As UInt16, ByVal measurement As Single) As Boolean

        If (LowerSegments(segment).isFreqInside(freq)) Then
            ' The comparison is inclusive, so a measurement equal to the lower limit passes.
            Return (measurement >= LowerSegments(segment).limitAtFrequency(freq))
        End If

        Return True ' accept if we are not within the limit's range

    End Function


    '***************************************************************************
    '* Confirms that all segments are within limits
    '* Method: confirms that all lower limit segment end points are within the
    '* upper limits
    '***************************************************************************
    Public Function ValidateSegments(ByRef failedLowerSegment As Integer) As Boolean

        ' Checks each lower segment's two endpoints against every upper segment, 18 checks in all.
        ' The first failure found ends the search.
        For u As Integer = 0 To NUM_SEGMENTS - 1
            For l As Integer = 0 To NUM_SEGMENTS - 1

                ' An endpoint outside every upper segment's frequency range passes, because
                ' checkUpperSegment accepts frequencies it does not cover. Since both limits are
                ' straight lines, checking the endpoints covers the whole lower segment when one
                ' upper segment spans it.
                If (Not checkUpperSegment(u, _
                                          LowerSegments(l).startFrequency.Value, _
                                          LowerSegments(l).startLimit.Value)) Then
                    ' failedLowerSegment is written only on failure. It keeps the caller's value
                    ' when True is returned.
                    failedLowerSegment = l
                    Return False
                End If

                If (Not checkUpperSegment(u, _
                                          LowerSegments(l).stopFrequency.Value, _
                                          LowerSegments(l).stopLimit.Value)) Then
                    failedLowerSegment = l
                    Return False
                End If
            Next l
        Next u

        Return True
    End Function

End Class
