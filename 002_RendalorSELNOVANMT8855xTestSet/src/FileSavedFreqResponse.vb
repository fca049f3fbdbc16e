''' <summary>
''' Pairs instrument settings with a frequency response result for serialization.
''' </summary>
<Serializable()>
Public Structure FileSavedFreqResponse
  Public instrSettings As MT8855.InstrumentSettings
  Public FreqResponseResults As MT8855.FrequencyResponseMeasurementResult
End Structure
