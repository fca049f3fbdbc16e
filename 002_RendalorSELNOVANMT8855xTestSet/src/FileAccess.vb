' Turns instrument measurement results and settings into files, and reads and writes calibration
' tables. The Fill helpers copy each measurement block from the instrument results into its export
' structure. The Export functions combine a chosen set of Fill calls with the device information
' and serialize the result to XML in a MemoryStream. ExportResultsFile picks one Export function
' by export option and writes its bytes if the path extension is accepted. Calibration files are
' tab-separated text read and written by a matching pair of functions, and settings go through
' ObjectToXMLFile, whose load status is mapped onto MT8855 status codes.
Imports Rendalor.SELNOVAN.MT8855x.TestSet.ExportStructs
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Xml.Serialization
Imports System.Xml
Imports Rendalor.SELNOVAN.FileSaveHelpers

''' <summary>
''' Each public method takes its file path and data as parameters and reports the outcome as an
''' MT8855.StatusCode.
''' </summary>
Friend Class FileAccess

#Region "Constants"

    'Allowed file extensions
    Private Const mCsvFileExtension As String = ".CSV" 'for CSV reports
    ''' <summary>
    ''' Together with the XML and CSV extensions, these are the only extensions ExportResultsFile
    ''' accepts. The match is made against the upper-cased extension, so ".grm" is accepted too.
    ''' </summary>
    Private Const mGRMFileExtension As String = ".GRM" 'for binary results export
    Private Const mGTMFileExtension As String = ".GTM" 'for binary settings export

    'Calibration file constants
    Public Const mCalibrationFileHeader As String = "CALIBRATION DATA"
    ''' <summary>
    ''' WriteCalibrationFile writes this as the second line. ReadCalibrationFile compares only the
    ''' first line, the header, and skips this one without checking it.
    ''' </summary>
    Public Const mCalibrationColumHeader As String = "FREQUENCY (Hz)" & vbTab & "RESPONSE (dB)"

    'XML Settings and results constants
    Private Const mXmlFileExtension As String = ".XML"
    Private Const mXmlMt8855SettingsElementName As String = "MT8855Settings" 'for ObjectToXMLFile settings
    Private Const mXmlMt8855ResultsElementName As String = "MT8855Results" 'for ObjectToXMLFile results

#End Region

    Private CRCSize As Integer = 24
    Private CRCPoly As ULong = &H65B
    Private CRCSeed As UInteger = &H555555UI

    Private mUsbConnection As UsbConnection

    ''' <summary>
    ''' Stores the connection reference. ByRef only allows the caller's variable to be reassigned,
    ''' and the constructor never does that.
    ''' </summary>
    Public Sub New(ByRef usb As UsbConnection)
        mUsbConnection = usb
    End Sub

    ''' <summary>
    ''' Copies the DUT address and the active Bluetooth profile into the export structure. DUT is
    ''' ByRef so the call writes straight into the field the caller passes, such as
    ''' xmlResults.DUTInformation, instead of into a copy that would be thrown away.
    ''' </summary>
    Private Sub FillDUTInfo(ByRef DUT As ExportStructs.DUTInfo, ByVal currentConfig As MT8855.InstrumentSettings)

        DUT.BluetoothAddress = currentConfig.bluetoothConfig.dutAddress
        DUT.BluetoothProfile = currentConfig.CurrentBluetoothProfileConfig

    End Sub

    ''' <summary>
    ''' Valid is taken from the FFT block's enabled flag, so a disabled block is still copied but
    ''' marked invalid.
    ''' </summary>
    Private Sub FillFFTData(ByRef FFT As ExportStructs.FFTMeasurementResult, ByVal measResults As InstrMeasurementResults)

        FFT.Valid = measResults.FftMeasurementResult.enabled
        FFT.Stereo = measResults.FftMeasurementResult.stereo
        FFT.SamplingFrequency = measResults.FftMeasurementResult.samplingFrequency
        FFT.NumberOfBins = measResults.FftMeasurementResult.numberOfPoints

        ' The array is sized from the reported bin count. For example, 4 bins gives indices 0 to
        ' 3. A count of 0 gives ReDim (0 To -1), which is an empty array, and the loop does not
        ' run. The frequency, left and right source arrays must each hold at least NumberOfBins
        ' entries.
        ReDim FFT.Data(0 To FFT.NumberOfBins - 1)
        For currentFreq As Integer = 0 To FFT.NumberOfBins - 1
            FFT.Data(currentFreq).Frequency = measResults.FftMeasurementResult.frequencyPoints(currentFreq)
            FFT.Data(currentFreq).Left = measResults.FftMeasurementResult.leftChannelResults(currentFreq)
            FFT.Data(currentFreq).Right = measResults.FftMeasurementResult.rightChannelResults(currentFreq)
        Next

    End Sub

    ''' <summary>
    ''' Follows the same pattern as FillFFTData, and also carries the per-channel reference values
    ''' and their units.
    ''' </summary>
    Private Sub FillFreqRespData(ByRef FreqResp As ExportStructs.FrequencyResponseMeasurementResult, ByVal measResults As InstrMeasurementResults)

        FreqResp.Valid = measResults.FrequencyResponseMeasurementResult.enabled
        FreqResp.Stereo = measResults.FrequencyResponseMeasurementResult.stereo
        ' Averaging counts as on only when more than one measurement is averaged. For example,
        ' avgSize 8 with avgCount 3 exports AveragingOn True and AveragingCount 3. With avgSize 1,
        ' AveragingCount is always exported as 1, whatever avgCount holds. The other Fill helpers
        ' repeat this rule for their own blocks.
        FreqResp.AveragingOn = (measResults.FrequencyResponseMeasurementResult.avgSize > 1)
        If FreqResp.AveragingOn Then
            FreqResp.AveragingCount = measResults.FrequencyResponseMeasurementResult.avgCount
        Else
            FreqResp.AveragingCount = 1
        End If
        FreqResp.LeftChannelReference = measResults.FrequencyResponseMeasurementResult.leftChannelReference
        FreqResp.RightChannelReference = measResults.FrequencyResponseMeasurementResult.rightChannelReference
        FreqResp.ReferenceUnits = measResults.FrequencyResponseMeasurementResult.channelReferenceUnits
        FreqResp.NumberOfPoints = measResults.FrequencyResponseMeasurementResult.numberOfPoints

        ' Sized the same way as the FFT data. A point count of 0 leaves an empty Data array.
        ReDim FreqResp.Data(0 To FreqResp.NumberOfPoints - 1)
        For currentFreq As Integer = 0 To FreqResp.NumberOfPoints - 1
            FreqResp.Data(currentFreq).Frequency = measResults.FrequencyResponseMeasurementResult.frequencyPoints(currentFreq)
            FreqResp.Data(currentFreq).Left = measResults.FrequencyResponseMeasurementResult.leftChannelResults(currentFreq)
            FreqResp.Data(currentFreq).Right = measResults.FrequencyResponseMeasurementResult.rightChannelResults(currentFreq)
        Next

    End Sub

    'THDpNvsMeasurementResult is a template structure
    Private Sub FillTHDvsFreqData(ByRef THDvsFreq As ExportStructs.THDpNvsMeasurementResult(Of ExportStructs.FrequencyResultData), ByVal measResults As InstrMeasurementResults)

        ' Fills the generic result with FrequencyResultData points, so each entry pairs a
        ' frequency with left and right values.
        THDvsFreq.Valid = measResults.ThdPlusNvsFrequencyMeasurementResult.enabled
        THDvsFreq.Stereo = measResults.ThdPlusNvsFrequencyMeasurementResult.stereo
        THDvsFreq.Units = measResults.ThdPlusNvsFrequencyMeasurementResult.resultUnits
        THDvsFreq.AveragingOn = (measResults.ThdPlusNvsFrequencyMeasurementResult.avgSize > 1)
        If THDvsFreq.AveragingOn Then
            THDvsFreq.AveragingCount = measResults.ThdPlusNvsFrequencyMeasurementResult.avgCount
        Else
            THDvsFreq.AveragingCount = 1
        End If
        THDvsFreq.NumberOfPoints = measResults.ThdPlusNvsFrequencyMeasurementResult.NumberOfPoints

        ' The point count comes from NumberOfPoints on the THD+N vs frequency block. The three
        ' source arrays must be at least that long.
        ReDim THDvsFreq.Data(0 To THDvsFreq.NumberOfPoints - 1)
        For currentFreq As Integer = 0 To THDvsFreq.NumberOfPoints - 1
            THDvsFreq.Data(currentFreq).Frequency = measResults.ThdPlusNvsFrequencyMeasurementResult.frequencyPoints(currentFreq)
            THDvsFreq.Data(currentFreq).Left = measResults.ThdPlusNvsFrequencyMeasurementResult.leftChannelResults(currentFreq)
            THDvsFreq.Data(currentFreq).Right = measResults.ThdPlusNvsFrequencyMeasurementResult.rightChannelResults(currentFreq)
        Next

    End Sub

    'THDpNvsMeasurementResult is a template structure
    Private Sub FillTHDvsLevelData(ByRef THDvsLevel As ExportStructs.THDpNvsMeasurementResult(Of ExportStructs.LevelResultData), ByVal measResults As InstrMeasurementResults)

        ' Same as FillTHDvsFreqData, except that each point is keyed by a level value from
        ' levelValues instead of by a frequency.
        THDvsLevel.Valid = measResults.ThdPlusNvsLevelMeasurementResult.enabled
        THDvsLevel.Stereo = measResults.ThdPlusNvsLevelMeasurementResult.stereo
        THDvsLevel.Units = measResults.ThdPlusNvsLevelMeasurementResult.resultUnits
        THDvsLevel.AveragingOn = (measResults.ThdPlusNvsLevelMeasurementResult.avgSize > 1)
        If THDvsLevel.AveragingOn Then
            THDvsLevel.AveragingCount = measResults.ThdPlusNvsLevelMeasurementResult.avgCount
        Else
            THDvsLevel.AveragingCount = 1
        End If
        THDvsLevel.NumberOfPoints = measResults.ThdPlusNvsLevelMeasurementResult.NumberOfPoints

        ReDim THDvsLevel.Data(0 To THDvsLevel.NumberOfPoints - 1)
        For currentLevel As Integer = 0 To THDvsLevel.NumberOfPoints - 1
            THDvsLevel.Data(currentLevel).Level = measResults.ThdPlusNvsLevelMeasurementResult.levelValues(currentLevel)
            THDvsLevel.Data(currentLevel).Left = measResults.ThdPlusNvsLevelMeasurementResult.leftChannelResults(currentLevel)
            THDvsLevel.Data(currentLevel).Right = measResults.ThdPlusNvsLevelMeasurementResult.rightChannelResults(currentLevel)
        Next

    End Sub

    ''' <summary>
    ''' The reference entry takes its Valid flag from the block's overall enabled flag. Each of the
    ''' four relative entries takes Valid from its own relativeNResultEnabled flag. Units are set
    ''' only on the reference entry.
    ''' </summary>
    Private Sub FillLevel(ByRef Level As ExportStructs.MutipleFrequencyLevelResult, ByVal measResults As InstrMeasurementResults)

        Level.Stereo = measResults.LevelMeasurementResult.stereo
        Level.AveragingOn = (measResults.LevelMeasurementResult.avgSize > 1)
        If Level.AveragingOn Then
            Level.AveragingCount = measResults.LevelMeasurementResult.avgCount
        Else
            Level.AveragingCount = 1
        End If
        ' When the whole level measurement is disabled, only the reference entry is marked
        ' invalid. The relative entries keep their own flags.
        Level.Reference.Valid = measResults.LevelMeasurementResult.enabled
        Level.Reference.Frequency = measResults.LevelMeasurementResult.referenceResultFrequency
        Level.Reference.LeftValue = measResults.LevelMeasurementResult.leftChannelReferenceResult
        Level.Reference.RightValue = measResults.LevelMeasurementResult.rightChannelReferenceResult
        Level.Reference.Units = measResults.LevelMeasurementResult.resultUnits
        Level.Relative1.Valid = measResults.LevelMeasurementResult.relative1ResultEnabled
        Level.Relative1.Frequency = measResults.LevelMeasurementResult.relative1ResultFrequency
        Level.Relative1.LeftValue = measResults.LevelMeasurementResult.leftChannelRelative1Result
        Level.Relative1.RightValue = measResults.LevelMeasurementResult.rightChannelRelative1Result
        Level.Relative2.Valid = measResults.LevelMeasurementResult.relative2ResultEnabled
        Level.Relative2.Frequency = measResults.LevelMeasurementResult.relative2ResultFrequency
        Level.Relative2.LeftValue = measResults.LevelMeasurementResult.leftChannelRelative2Result
        Level.Relative2.RightValue = measResults.LevelMeasurementResult.rightChannelRelative2Result
        Level.Relative3.Valid = measResults.LevelMeasurementResult.relative3ResultEnabled
        Level.Relative3.Frequency = measResults.LevelMeasurementResult.relative3ResultFrequency
        Level.Relative3.LeftValue = measResults.LevelMeasurementResult.leftChannelRelative3Result
        Level.Relative3.RightValue = measResults.LevelMeasurementResult.rightChannelRelative3Result
        Level.Relative4.Valid = measResults.LevelMeasurementResult.relative4ResultEnabled
        Level.Relative4.Frequency = measResults.LevelMeasurementResult.relative4ResultFrequency
        Level.Relative4.LeftValue = measResults.LevelMeasurementResult.leftChannelRelative4Result
        Level.Relative4.RightValue = measResults.LevelMeasurementResult.rightChannelRelative4Result

    End Sub

    ''' <summary>
    ''' THD and THD+N share the ThdMeasurementResult export type. FillTHD reads the THD block and
    ''' FillTHDpN reads the THD+N block.
    ''' </summary>
    Private Sub FillTHD(ByRef THD As ExportStructs.ThdMeasurementResult, ByVal measResults As InstrMeasurementResults)

        THD.Valid = measResults.ThdMeasurementResult.enabled
        THD.AveragingOn = (measResults.ThdMeasurementResult.avgSize > 1)
        If THD.AveragingOn Then
            THD.AveragingCount = measResults.ThdMeasurementResult.avgCount
        Else
            THD.AveragingCount = 1
        End If
        THD.Stereo = measResults.ThdMeasurementResult.stereo
        THD.Units = measResults.ThdMeasurementResult.resultUnits
        THD.LeftValue = measResults.ThdMeasurementResult.leftChannelResult
        THD.RightValue = measResults.ThdMeasurementResult.rightChannelResult

    End Sub

    ''' <summary>
    ''' Same field mapping as FillTHD, taken from ThdPlusNMeasurementResult.
    ''' </summary>
    Private Sub FillTHDpN(ByRef THDpN As ExportStructs.ThdMeasurementResult, ByVal measResults As InstrMeasurementResults)

        THDpN.Valid = measResults.ThdPlusNMeasurementResult.enabled
        THDpN.AveragingOn = (measResults.ThdPlusNMeasurementResult.avgSize > 1)
        If THDpN.AveragingOn Then
            THDpN.AveragingCount = measResults.ThdPlusNMeasurementResult.avgCount
        Else
            THDpN.AveragingCount = 1
        End If
        THDpN.Stereo = measResults.ThdPlusNMeasurementResult.stereo
        THDpN.Units = measResults.ThdPlusNMeasurementResult.resultUnits
        THDpN.LeftValue = measResults.ThdPlusNMeasurementResult.leftChannelResult
        THDpN.RightValue = measResults.ThdPlusNMeasurementResult.rightChannelResult

    End Sub

    ''' <summary>
    ''' Stereo separation is one value with no per-channel split, so there are no Stereo or Units
    ''' fields to fill.
    ''' </summary>
    Private Sub FillStereoSep(ByRef StereoSep As ExportStructs.StereoSeparationMeasurementResult, ByVal measResults As InstrMeasurementResults)

        StereoSep.Valid = measResults.StereoSeparationMeasurementResult.enabled
        StereoSep.AveragingOn = (measResults.StereoSeparationMeasurementResult.avgSize > 1)
        If StereoSep.AveragingOn Then
            StereoSep.AveragingCount = measResults.StereoSeparationMeasurementResult.avgCount
        Else
            StereoSep.AveragingCount = 1
        End If
        StereoSep.Value = measResults.StereoSeparationMeasurementResult.result

    End Sub

    ''' <summary>
    ''' Like stereo separation, phase is exported as a single Value plus the validity and averaging
    ''' fields.
    ''' </summary>
    Private Sub FillStereoPhase(ByRef StereoPhase As ExportStructs.StereoPhaseMeasurementResult, ByVal measResults As InstrMeasurementResults)

        StereoPhase.Valid = measResults.StereoPhaseMeasurementResult.enabled
        StereoPhase.AveragingOn = (measResults.StereoPhaseMeasurementResult.avgSize > 1)
        If StereoPhase.AveragingOn Then
            StereoPhase.AveragingCount = measResults.StereoPhaseMeasurementResult.avgCount
        Else
            StereoPhase.AveragingCount = 1
        End If
        StereoPhase.Value = measResults.StereoPhaseMeasurementResult.result

    End Sub

    ''' <summary>
    ''' SINAD carries left and right values but no Units field, unlike THD.
    ''' </summary>
    Private Sub FillSINAD(ByRef Sinad As ExportStructs.SinadMeasurementResult, ByVal measResults As InstrMeasurementResults)

        Sinad.Valid = measResults.SinadMeasurementResult.enabled
        Sinad.AveragingOn = (measResults.SinadMeasurementResult.avgSize > 1)
        If Sinad.AveragingOn Then
            Sinad.AveragingCount = measResults.SinadMeasurementResult.avgCount
        Else
            Sinad.AveragingCount = 1
        End If
        Sinad.Stereo = measResults.SinadMeasurementResult.stereo
        Sinad.LeftValue = measResults.SinadMeasurementResult.leftChannelResult
        Sinad.RightValue = measResults.SinadMeasurementResult.rightChannelResult

    End Sub

    'Export All Results
    Private Function ExportAllResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' The stream is created here and handed back to the caller, who is responsible for closing
        ' it. ExportResultsFile closes it on every path that returns after the stream is built.
        Dim results As New MemoryStream
        Dim xmlResults As AllResults

        xmlResults = New AllResults

        ' Each Fill call writes a separate field of xmlResults, so their order does not change the
        ' output.
        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Graphical
        FillFFTData(xmlResults.Graphical.FFT, measurementResults)
        FillFreqRespData(xmlResults.Graphical.FrequencyResponse, measurementResults)
        FillTHDvsFreqData(xmlResults.Graphical.THDpNvsFrequency, measurementResults)
        FillTHDvsLevelData(xmlResults.Graphical.THDpNvsLevel, measurementResults)
        'Numeric
        FillLevel(xmlResults.Numerical.MultipleFrequencyLevel, measurementResults)
        FillSINAD(xmlResults.Numerical.SINAD, measurementResults)
        FillStereoPhase(xmlResults.Numerical.StereoPhase, measurementResults)
        FillStereoSep(xmlResults.Numerical.StereoSeparation, measurementResults)
        FillTHD(xmlResults.Numerical.THD, measurementResults)
        FillTHDpN(xmlResults.Numerical.THDplusN, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(AllResults))
        ' After serializing, the stream position is at the end. ExportResultsFile takes the bytes
        ' with ToArray, which copies the whole buffer whatever the position is, so no rewind is
        ' needed.
        serializer.Serialize(results, xmlResults)
        ' Assigning to the function name sets the return value.
        ExportAllResults = results

    End Function

    'Export FFT Results
    Private Function ExportFFTResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' Exports the DUT information and the FFT block only, using the FFTResults root type.
        Dim results As New MemoryStream
        Dim xmlResults As New FFTResults

        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Graphical
        FillFFTData(xmlResults.FFT, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(FFTResults))
        serializer.Serialize(results, xmlResults)
        ExportFFTResults = results

    End Function

    'Export Frequency Response Results
    Private Function ExportFreqResponseResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' Exports the DUT information and the frequency response block only.
        Dim results As New MemoryStream
        Dim xmlResults As New FrequencyResponseResults

        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Graphical
        FillFreqRespData(xmlResults.FrequencyResponse, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(FrequencyResponseResults))
        serializer.Serialize(results, xmlResults)
        ExportFreqResponseResults = results

    End Function

    'Export THD+N vs Frequency Results
    Private Function ExportTHDplusNvsFreqResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' Exports the DUT information and the THD+N vs frequency block only.
        Dim results As New MemoryStream
        Dim xmlResults As New THDpNvsFrequencyResults

        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Graphical
        FillTHDvsFreqData(xmlResults.THDpNvsFrequency, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(THDpNvsFrequencyResults))
        serializer.Serialize(results, xmlResults)
        ExportTHDplusNvsFreqResults = results

    End Function

    'Export THD+N vs Amplitude Results
    Private Function ExportTHDplusNvsLevelResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' Exports the DUT information and the THD+N vs level block only.
        Dim results As New MemoryStream
        Dim xmlResults As New THDpNvsLevelResults

        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Graphical
        FillTHDvsLevelData(xmlResults.THDpNvsLevel, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(THDpNvsLevelResults))
        serializer.Serialize(results, xmlResults)
        ExportTHDplusNvsLevelResults = results

    End Function

    'Export Numerical Results
    Private Function ExportNumericResults(ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults) As MemoryStream

        ' Exports the numeric blocks without the graphical ones. The call order differs from
        ' ExportAllResults, but each call fills its own field, so the content is the same.
        Dim results As New MemoryStream
        Dim xmlResults As New NumericalResults

        FillDUTInfo(xmlResults.DUTInformation, currentConfiguration)
        'Numeric
        FillLevel(xmlResults.Numerical.MultipleFrequencyLevel, measurementResults)
        FillTHD(xmlResults.Numerical.THD, measurementResults)
        FillTHDpN(xmlResults.Numerical.THDplusN, measurementResults)
        FillSINAD(xmlResults.Numerical.SINAD, measurementResults)
        FillStereoSep(xmlResults.Numerical.StereoSeparation, measurementResults)
        FillStereoPhase(xmlResults.Numerical.StereoPhase, measurementResults)

        'create XML with results
        Dim serializer As New XmlSerializer(GetType(NumericalResults))
        serializer.Serialize(results, xmlResults)
        ExportNumericResults = results

    End Function

    ''' <summary>
    ''' Expected layout: a header line matching mCalibrationFileHeader, one line that is skipped, a
    ''' "label&lt;TAB&gt;count" line, then count lines of "frequency&lt;TAB&gt;response". For
    ''' example, "Number of Entries\t2" followed by "1000\t-0.5" and "2000\t0.25" gives two entries.
    ''' A missing file returns FilePathInvalid, a wrong header returns FileDataInvalid, and any
    ''' other format problem returns FileDataCorrupt.
    ''' </summary>
    Public Function ReadCalibrationFile(ByVal filePath As String, ByRef calibrationData() As MT8855.CalibrationData) As MT8855.StatusCode

        Dim StreamReader As StreamReader
        Dim dataLine As String
        Dim lineExportSymbol As String
        Dim retStatus As MT8855.StatusCode
        Dim capasity As Integer
        Dim tValuePairstring() As String
        Dim valueString() As String
        Dim separatorString() As Char
        Dim index As Integer

        If (File.Exists(filePath) = False) Then
            Return MT8855.StatusCode.FilePathInvalid
        End If

        StreamReader = New StreamReader(filePath)

        tValuePairstring = Nothing
        'Read file HEADER
        dataLine = StreamReader.ReadLine()
        ' For an empty file ReadLine returns Nothing. String.Equals then returns False, so the
        ' result is FileDataInvalid.
        If (String.Equals(dataLine, mCalibrationFileHeader) = False) Then
            'File Bad
            StreamReader.Close()
            Return MT8855.StatusCode.FileDataInvalid
        Else
            'COMMENTS IGNORED
            dataLine = StreamReader.ReadLine()
        End If

        dataLine = StreamReader.ReadLine()
        separatorString = New Char(0) {}
        ' Builds a one-element separator array holding the tab character, for use with Split.
        lineExportSymbol = Chr(Asc(vbTab)).ToString
        separatorString(0) = lineExportSymbol.ToCharArray(0, 1)(0)
        ' If(dataLine, String.Empty) covers a file that ends early. Nothing becomes an empty
        ' string, Split returns one element, and the length check returns FileDataCorrupt without
        ' throwing.
        valueString = If(dataLine, String.Empty).Split(separatorString)
        If Not (valueString.Length = 2) Then
            'File format issue
            StreamReader.Close()
            retStatus = MT8855.StatusCode.FileDataCorrupt
            Return retStatus
        Else
            ' Only the second field is parsed as the entry count. The label text before the tab is
            ' not checked. A count of 0 gives an empty array, and the method returns Success.
            If Not Integer.TryParse(valueString(1), capasity) Then
                StreamReader.Close()
                Return MT8855.StatusCode.FileDataCorrupt
            End If
            'DataPoints per channel has to be equal to this value
        End If

        ' This replaces the caller's array through ByRef before any data line is checked. If a
        ' later line fails, the caller keeps an array that is only partly filled, up to the bad
        ' line.
        ReDim calibrationData(capasity - 1)
        ' Exactly capasity lines are read. Lines after them are ignored. If the file has fewer
        ' lines, the read yields Nothing, which becomes an empty split and returns
        ' FileDataCorrupt.
        For index = 0 To capasity - 1
            dataLine = StreamReader.ReadLine()
            separatorString = New Char(0) {}
            lineExportSymbol = Chr(Asc(vbTab)).ToString
            separatorString(0) = lineExportSymbol.ToCharArray(0, 1)(0)
            tValuePairstring = If(dataLine, String.Empty).Split(separatorString)
            If (tValuePairstring.Length = 2) Then
                'line is read and have valid keys
                If (IsNumeric(tValuePairstring(0)) And IsNumeric(tValuePairstring(1))) Then
                    ' Frequency is parsed as Int64 and response as Single, both with the current
                    ' culture. This matches the String.Format that WriteCalibrationFile uses when
                    ' it writes the values.
                    calibrationData(index).frequency = Int64.Parse(tValuePairstring(0))
                    calibrationData(index).response = Single.Parse(tValuePairstring(1))
                Else
                    StreamReader.Close()
                    retStatus = MT8855.StatusCode.FileDataCorrupt
                    Return retStatus
                End If
            Else
                'File format issue, even though could point to multiple issues.
                StreamReader.Close()
                retStatus = MT8855.StatusCode.FileDataCorrupt
                Return retStatus
            End If
        Next

        StreamReader.Close()
        retStatus = MT8855.StatusCode.Success
        Return retStatus

    End Function


    ''' <summary>
    ''' Writes the layout that ReadCalibrationFile expects: the header, the column line it skips,
    ''' "Number of Entries&lt;TAB&gt;n", then one "frequency&lt;TAB&gt;response" line per entry.
    ''' StreamWriter replaces any existing file. An IOException, such as the file being open
    ''' elsewhere, is reported as FilePathInvalid.
    ''' </summary>
    Public Function WriteCalibrationFile(ByVal filePath As String, ByRef calibrationData() As MT8855.CalibrationData) As MT8855.StatusCode

        Dim index As Integer
        Dim tValueString As String

        Try
            Using StreamWriter As StreamWriter = New StreamWriter(filePath)

            ' write some dummy header information
            StreamWriter.WriteLine(mCalibrationFileHeader)

            'Write FREQUENCY and RESPONSE headers as Columns
            StreamWriter.WriteLine(mCalibrationColumHeader)

            'write number of entries
            StreamWriter.WriteLine("Number of Entries{0}{1}", vbTab, If(calibrationData Is Nothing, 0, calibrationData.Length))

            ' A Nothing array writes a count of 0 and no data lines. Reading that file back gives
            ' an empty array with Success.
            If Not IsNothing(calibrationData) Then
                For index = 0 To calibrationData.Length - 1
                    tValueString = String.Format("{0}{1}{2}", calibrationData(index).frequency, vbTab, calibrationData(index).response)
                    StreamWriter.WriteLine(tValueString)
                Next
            End If

            StreamWriter.Close()
            End Using
        Catch ex As IOException
            'File getting wrriten or already open
            Return MT8855.StatusCode.FilePathInvalid
        End Try

    End Function

    ''' <summary>
    ''' Only checks the saved file's version and CRC through ObjectToXMLFile, without applying any
    ''' settings. Any exception during the check is reported as FileDataCorrupt.
    ''' </summary>
    Public Function CheckSettingsFileVersion(ByVal filePath As String) As MT8855.StatusCode

        If (File.Exists(filePath) = False) Then
            Return MT8855.StatusCode.FilePathInvalid
        End If

        Dim saver As New ObjectToXMLFile(Of MT8855.InstrumentSettings)
        Dim status As LoadedStatus

        Try
            status = saver.CheckXMLFileVersion(filePath)
        Catch ex As Exception
            Return MT8855.StatusCode.FileDataCorrupt
        End Try

        ' Here an older file is reported as FileOlderVersion. LoadSettingsFile accepts such a file
        ' and applies it.
        Select Case status
            Case LoadedStatus.BadCRC
                Return MT8855.StatusCode.FileCRCCheckFailed
            Case LoadedStatus.NewerVersion
                Return MT8855.StatusCode.FileNewerVersion
            Case LoadedStatus.OlderVersion
                Return MT8855.StatusCode.FileOlderVersion
            Case LoadedStatus.Success
                Return MT8855.StatusCode.Success
        End Select

    End Function

    'Loads settings file
    Public Function LoadSettingsFile(ByVal testSet As MT8855, ByVal filePath As String, ByRef invalidList As List(Of MT8855.InvalidSettingInfo)) As MT8855.StatusCode

        Dim status As MT8855.StatusCode
        Dim retVal As MT8855.StatusCode

        If (File.Exists(filePath) = False) Then
            Return MT8855.StatusCode.FilePathInvalid
        End If

        Dim saver As New ObjectToXMLFile(Of MT8855.InstrumentSettings)
        Dim fileStatus As LoadedStatus

        ' Any exception while reading or deserializing the XML is reported as FileDataCorrupt.
        Try
            fileStatus = saver.LoadXMLFile(filePath)
        Catch ex As Exception
            Return MT8855.StatusCode.FileDataCorrupt
        End Try


        ' Only BadCRC and NewerVersion stop the load. NewerVersion maps to FileDifferentVersion,
        ' not to the FileNewerVersion code used by CheckSettingsFileVersion. Every other status,
        ' OlderVersion included, goes on to apply the settings.
        If (fileStatus = LoadedStatus.BadCRC) Then
            Return MT8855.StatusCode.FileCRCCheckFailed
        ElseIf (fileStatus = LoadedStatus.NewerVersion) Then
            Return MT8855.StatusCode.FileDifferentVersion
        Else
            'File loaded with no issue
            retVal = testSet.SetInstrumentConfiguration(saver.GetObject, invalidList)
            ' Both branches give status the value of retVal. Success and failure codes from
            ' SetInstrumentConfiguration are passed through unchanged.
            If retVal = MT8855.StatusCode.Success Then
                status = MT8855.StatusCode.Success
            Else
                status = retVal
            End If
        End If

        Return status

    End Function

    'Save settings file
    Public Function SaveSettingsFile(ByVal testSet As MT8855, ByVal filePath As String) As MT8855.StatusCode

        Dim instrConfig As MT8855.InstrumentSettings
        'Set all fields as default
        instrConfig = Nothing

        testSet.GetInstrumentConfiguration(instrConfig)
        Dim saver As New ObjectToXMLFile(Of MT8855.InstrumentSettings)(instrConfig)
        saver.SaveXMLFile(filePath)

        Return MT8855.StatusCode.Success

    End Function

    'Export results file with specified settings (measure)
    Public Function ExportResultsFile(ByVal exportOptions As MT8855.ExportOptions, ByVal currentConfiguration As MT8855.InstrumentSettings, ByVal measurementResults As InstrMeasurementResults, ByVal filePath As String) As MT8855.StatusCode

        ' Upper-casing makes the comparison with the extension constants case-insensitive. A path
        ' with no extension gives an empty string, which falls to Case Else.
        Dim fileExtension As String = Path.GetExtension(filePath).ToUpper
        Dim stream As MemoryStream

        Select Case exportOptions
            Case MT8855.ExportOptions.All
                stream = ExportAllResults(currentConfiguration, measurementResults)
            Case MT8855.ExportOptions.FftResultOnly
                stream = ExportFFTResults(currentConfiguration, measurementResults)
            Case MT8855.ExportOptions.FrequencyResponseResultOnly
                stream = ExportFreqResponseResults(currentConfiguration, measurementResults)
            Case MT8855.ExportOptions.ThdPlusNvsFrequencyResultOnly
                stream = ExportTHDplusNvsFreqResults(currentConfiguration, measurementResults)
            Case MT8855.ExportOptions.ThdPlusNvsLevelResultOnly
                stream = ExportTHDplusNvsLevelResults(currentConfiguration, measurementResults)
            Case MT8855.ExportOptions.NumericResultsOnly
                stream = ExportNumericResults(currentConfiguration, measurementResults)
            Case Else
                ' An option with no Case leaves stream as Nothing, which turns into InvalidSetting
                ' just below.
                stream = Nothing
        End Select

        If stream Is Nothing Then
            Return MT8855.StatusCode.InvalidSetting
        End If

        Select Case fileExtension
            ' Every accepted extension receives the same serialized XML bytes. WriteAllBytes
            ' creates the file or overwrites it.
            Case mXmlFileExtension, mGTMFileExtension, mGRMFileExtension
                File.WriteAllBytes(filePath, stream.ToArray)
            Case mCsvFileExtension
                File.WriteAllBytes(filePath, stream.ToArray)
            Case Else
                ' Closes the stream here because this branch returns before the Close after the
                ' Select.
                stream.Close()
                Return MT8855.StatusCode.FilePathInvalid
        End Select

        stream.Close()

        Return MT8855.StatusCode.Success

    End Function

End Class
