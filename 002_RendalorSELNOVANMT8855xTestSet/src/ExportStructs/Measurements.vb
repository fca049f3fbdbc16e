' Defines value structures for measurement results and for the Bluetooth address and profile of
' the device under test. Each Results wrapper pairs one DUTInfo with either every result, the
' numeric set, or a single graph, so one object describes both the device and its data.
' NumericalMeasurments and GraphicalMeasurements group the individual results that those wrappers
' embed. Curve-type results keep their points in a Data array beside separate count, Valid and
' Stereo fields, and most results also store their averaging settings.
Namespace ExportStructs
  ' These structures are to be used as exported file data
  <Serializable()> Public Structure DUTInfo
    Dim BluetoothAddress As MT8855.BluetoothAddress
    Dim BluetoothProfile As MT8855.BluetoothProfileConfiguration
  End Structure

  <Serializable()> Public Structure AllResults
    Dim DUTInformation As DUTInfo
    Dim Numerical As NumericalMeasurments
    Dim Graphical As GraphicalMeasurements
  End Structure

  <Serializable()> Public Structure NumericalResults
    Dim DUTInformation As DUTInfo
    Dim Numerical As NumericalMeasurments
  End Structure

  <Serializable()> Public Structure FrequencyResponseResults
    Dim DUTInformation As DUTInfo
    Dim FrequencyResponse As FrequencyResponseMeasurementResult
  End Structure

  <Serializable()> Public Structure FFTResults
    Dim DUTInformation As DUTInfo
    Dim FFT As FFTMeasurementResult
  End Structure

  <Serializable()> Public Structure THDpNvsFrequencyResults
    Dim DUTInformation As DUTInfo
    ''' <summary>
    ''' The type argument picks the x-axis. Here each point is keyed by Frequency, whereas
    ''' THDpNvsLevel below uses LevelResultData keyed by Level.
    ''' </summary>
    Dim THDpNvsFrequency As THDpNvsMeasurementResult(Of FrequencyResultData)
  End Structure

  <Serializable()> Public Structure THDpNvsLevelResults
    Dim DUTInformation As DUTInfo
    Dim THDpNvsLevel As THDpNvsMeasurementResult(Of LevelResultData)
  End Structure
  ' These structures are used to hold GUI numeric information
  ' These structures are NOT to be exported as file data
  Public Structure NumericalMeasurments
    Dim MultipleFrequencyLevel As MutipleFrequencyLevelResult
    Dim THD As ThdMeasurementResult
    Dim THDplusN As ThdMeasurementResult
    Dim SINAD As SinadMeasurementResult
    Dim StereoPhase As StereoPhaseMeasurementResult
    Dim StereoSeparation As StereoSeparationMeasurementResult
  End Structure

  <Serializable()> Public Structure ThdMeasurementResult
    Dim Valid As Boolean
    Dim Stereo As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim Units As MT8855.ThdMeasurementResultUnits
    Dim LeftValue As Single
    Dim RightValue As Single
  End Structure

  <Serializable()> Public Structure SinadMeasurementResult
    Dim Valid As Boolean
    Dim Stereo As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim LeftValue As Single
    Dim RightValue As Single
  End Structure

  <Serializable()> Public Structure StereoPhaseMeasurementResult
    Dim Valid As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    ''' <summary>
    ''' Phase is held as a whole number, while separation below uses Single.
    ''' </summary>
    Dim Value As Integer
  End Structure

  <Serializable()> Public Structure StereoSeparationMeasurementResult
    Dim Valid As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim Value As Single
  End Structure

  <Serializable()> Public Structure FrequencyResponseMeasurementResult
    Dim Valid As Boolean
    Dim Stereo As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim LeftChannelReference As Single
    Dim RightChannelReference As Single
    Dim ReferenceUnits As MT8855.MeasurementLevelUnits
    Dim NumberOfPoints As Integer
    ''' <summary>
    ''' Each entry pairs a frequency with left and right values. NumberOfPoints is a separate field,
    ''' so whoever fills Data must keep the two consistent.
    ''' </summary>
    Dim Data() As FrequencyResultData
  End Structure

  <Serializable()> Public Structure FFTMeasurementResult
    Dim Valid As Boolean
    Dim Stereo As Boolean
    ''' <summary>
    ''' FFT results carry no averaging fields. SamplingFrequency and NumberOfBins describe the
    ''' spectrum, and Data holds the bins as frequency with left and right values.
    ''' </summary>
    Dim SamplingFrequency As Integer
    Dim NumberOfBins As Integer
    Dim Data() As FrequencyResultData
  End Structure

  ''' <summary>
  ''' The structure is generic over the point type so that one structure serves both sweeps declared
  ''' above; T is FrequencyResultData or LevelResultData in this code.
  ''' </summary>
  <Serializable()> Public Structure THDpNvsMeasurementResult(Of T)
    Dim Valid As Boolean
    Dim Stereo As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim Units As MT8855.ThdMeasurementResultUnits
    Dim NumberOfPoints As Integer
    Dim Data() As T
  End Structure

  Public Structure GraphicalMeasurements
    Dim FFT As FFTMeasurementResult
    Dim FrequencyResponse As FrequencyResponseMeasurementResult
    Dim THDpNvsFrequency As THDpNvsMeasurementResult(Of FrequencyResultData)
    Dim THDpNvsLevel As THDpNvsMeasurementResult(Of LevelResultData)
  End Structure

  <Serializable()> Public Structure FrequencyResultData
    Dim Frequency As Single
    Dim Left As Single
    Dim Right As Single
  End Structure

  <Serializable()> Public Structure LevelResultData
    Dim Level As Single
    Dim Left As Single
    Dim Right As Single
  End Structure

  Public Structure LevelRefMeasurement
    Dim Valid As Boolean
    ''' <summary>
    ''' UInt16 limits each reading's frequency to 0 through 65535.
    ''' </summary>
    Dim Frequency As UInt16
    Dim LeftValue As Single
    Dim RightValue As Single
    Dim Units As MT8855.MeasurementLevelUnits
  End Structure

  ''' <summary>
  ''' Relative readings store no units of their own; only the reference carries Units.
  ''' </summary>
  <Serializable()> Public Structure LevelRelMeasurement
    Dim Valid As Boolean
    Dim Frequency As UInt16
    Dim LeftValue As Single
    Dim RightValue As Single
  End Structure

  ''' <summary>
  ''' Holds one reference reading plus four relative readings, each with its own frequency and Valid
  ''' flag, under a shared stereo and averaging setting.
  ''' </summary>
  <Serializable()> Public Structure MutipleFrequencyLevelResult
    Dim Stereo As Boolean
    Dim AveragingOn As Boolean
    Dim AveragingCount As Integer
    Dim Reference As LevelRefMeasurement
    Dim Relative1 As LevelRelMeasurement
    Dim Relative2 As LevelRelMeasurement
    Dim Relative3 As LevelRelMeasurement
    Dim Relative4 As LevelRelMeasurement
  End Structure

End Namespace
