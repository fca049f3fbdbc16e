'**************************************************************************************************
'      PURPOSE: vb.net implementation of a segment of a frequency response mask for measurement of
'               communicartion devices. Used to test if a measurement is within a segment of the
'               mask at a given frequency. 
'**************************************************************************************************
Friend Class FreqResponseLimitSegment

    ''' <summary>
    ''' Each setting carries a current value plus an allowed range; SetSegment checks against that
    ''' range with IsInRange before writing with SetValueTo.
    ''' </summary>
    Dim mStartFreq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Dim mStopFreq As NumericSetting(Of UInt16, NumericSettingHelpers)
    Dim mStartLimit As NumericSetting(Of Single, NumericSettingHelpers)
    Dim mStopLimit As NumericSetting(Of Single, NumericSettingHelpers)


    ''' <summary>
    ''' The four setting objects are kept as given; SetSegment later changes their values in place
    ''' instead of replacing them.
    ''' </summary>
    Public Sub New(ByVal startFreq As NumericSetting(Of UInt16, NumericSettingHelpers), _
                   ByVal stopFreq As NumericSetting(Of UInt16, NumericSettingHelpers), _
                   ByVal startLimit As NumericSetting(Of Single, NumericSettingHelpers), _
                   ByVal stopLimit As NumericSetting(Of Single, NumericSettingHelpers))
        mStartFreq = startFreq
        mStopFreq = stopFreq
        mStartLimit = startLimit
        mStopLimit = stopLimit
    End Sub

    '***************************************************************************
    '* Modifies an existing segment
    '***************************************************************************
    Public Function SetSegment(ByVal startFrequency As UInt16, _
                               ByVal stopFrequency As UInt16, _
                               ByVal startLimit As Single, _
                               ByVal stopLimit As Single) As Boolean

        'check for valid range
        If (mStartFreq.IsInRange(startFrequency) And _
            mStopFreq.IsInRange(stopFrequency) And _
            mStartLimit.IsInRange(startLimit) And _
            mStopLimit.IsInRange(stopLimit)) Then

            ' Writes happen only after all four range checks pass, so one out-of-range argument
            ' leaves the whole segment unchanged rather than half updated.
            mStartFreq.SetValueTo(startFrequency)
            mStopFreq.SetValueTo(stopFrequency)
            mStartLimit.SetValueTo(startLimit)
            mStopLimit.SetValueTo(stopLimit)

            ' The owning limits class combines this result with And across all six segments, so
            ' one False makes its SetLimits report failure.
            SetSegment = True
        Else
            SetSegment = False
        End If

    End Function


    '***************************************************************************
    '* Return a readonly state var
    '***************************************************************************
    Public ReadOnly Property startFrequency() As NumericSetting(Of UInt16, NumericSettingHelpers)
        Get
            ' The setting object itself is returned, so callers can still change its value through
            ' it; read-only only stops the field from being replaced.
            Return mStartFreq
        End Get
    End Property


    '***************************************************************************
    '* Return a readonly state var
    '***************************************************************************
    Public ReadOnly Property stopFrequency() As NumericSetting(Of UInt16, NumericSettingHelpers)
        Get
            Return mStopFreq
        End Get
    End Property


    '***************************************************************************
    '* Return a readonly state var
    '***************************************************************************
    Public ReadOnly Property startLimit() As NumericSetting(Of Single, NumericSettingHelpers)
        Get
            Return mStartLimit
        End Get
    End Property


    '***************************************************************************
    '* Return a readonly state var
    '***************************************************************************
    Public ReadOnly Property stopLimit() As NumericSetting(Of Single, NumericSettingHelpers)
        Get
            Return mStopLimit
        End Get
    End Property


    '***************************************************************************
    '* Given a frequency, interpolate between the start and stop limits to 
    '* determine the limit
    '***************************************************************************
    Default Public ReadOnly Property limitAtFrequency(ByVal freq As UInt16) As Double
        Get
            ' Linear interpolation from the start point. Example: frequencies 100 to 200 with
            ' limits -10 to 0 at freq 150 give delta 50 and span 100.
            Dim delta As Double = freq - startFrequency.Value
            Dim span As Double = stopFrequency.Value - startFrequency.Value
            ' Continuing the example, percent is 0.5. A freq outside the segment gives a percent
            ' below 0 or above 1, so the line is extrapolated; callers check isFreqInside first.
            Dim percent As Double = delta / span
            Dim limitSpan As Double = (stopLimit.Value - startLimit.Value)
            Dim limitDelta As Double = percent * limitSpan
            ' Continuing the example, limitSpan 10 times 0.5 is 5, so the limit returned is -10 +
            ' 5 = -5.
            Return startLimit.Value + limitDelta
        End Get
    End Property

    '***************************************************************************
    '* Checks to see if a given frequency is inside the current segment
    '***************************************************************************
    Public ReadOnly Property isFreqInside(ByVal freq As UInt16) As Boolean
        Get
            ' Both ends are inclusive, so a frequency equal to the stop of one segment and the
            ' start of the next is tested against both.
            Return ((freq >= startFrequency.Value) And (freq <= stopFrequency.Value))
        End Get
    End Property

End Class
