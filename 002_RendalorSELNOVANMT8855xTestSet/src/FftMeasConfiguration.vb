' Holds the FFT update mode for one configuration profile and translates between the public
' MT8855.FftUpdateMode and the driver API's FftUpdateMode. The constructor runs Preset, so a new
' instance starts as NumericalAndGraphical. SetConfiguration and GetConfiguration pass values
' through the UpdateMode property. Nothing reaches the hardware until SendConfigToTestSet, which
' sends the stored driver value over the shared USB connection and maps the driver status to an
' MT8855.StatusCode.
Imports Rendalor.SELNOVAN.MT8855x.Driver

'Every configuration passed to the TestSet
Class FftMeasConfiguration
    ''' <summary>
    ''' The setter falls back to this value for any public mode it does not recognize.
    ''' </summary>
    Private Const FFT_UPDATE_MODE_DEFAULT As MT8855xDriverAPI.FftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalAndGraphical

    ' Human-readable setting names
    Private Const FFT_UPDATE_MODE_NAME As String = "FFT Update Mode"

    'member variables
    Dim mUsbConnection As UsbConnection
    Dim mConfigProfile As InstrMeasurementConfiguration.ConfigProfileType

    ' Owner data/settings
    Private mFftUpdateMode As MT8855xDriverAPI.FftUpdateMode

    Friend Property UpdateMode() As MT8855.FftUpdateMode
        Get
            ' The getter maps the stored driver value back to the public enum, and throws if the
            ' value matches none of the three modes.
            If mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalMeasurements Then Return MT8855.FftUpdateMode.NumericalMeasurements
            If mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.GraphMeasPoints Then Return MT8855.FftUpdateMode.GraphMeasPoints
            If mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalAndGraphical Then Return MT8855.FftUpdateMode.NumericalAndGraphical
            Throw New Exceptions.UnhandledSettingsConversionException(FftMeasConfiguration.FFT_UPDATE_MODE_NAME)
        End Get
        Private Set(ByVal value As MT8855.FftUpdateMode)
            ' An unknown public value does not throw; it quietly becomes the default mode.
            Select Case value
                Case MT8855.FftUpdateMode.NumericalMeasurements
                    mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalMeasurements
                Case MT8855.FftUpdateMode.GraphMeasPoints
                    mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.GraphMeasPoints
                Case MT8855.FftUpdateMode.NumericalAndGraphical
                    mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalAndGraphical
                Case Else
                    mFftUpdateMode = FFT_UPDATE_MODE_DEFAULT
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Gives the raw driver value, so SendConfigToTestSet can fill the driver structure without
    ''' converting again.
    ''' </summary>
    Private ReadOnly Property UpdateModeInst() As MT8855xDriverAPI.FftUpdateMode
        Get
            Return mFftUpdateMode
        End Get
    End Property

    'ctor
    Public Sub New(ByVal configProfile As InstrMeasurementConfiguration.ConfigProfileType, _
                   ByRef usb As UsbConnection)
        mConfigProfile = configProfile
        ' The connection object is kept, and its Connected and TestSetId values are read each time
        ' the configuration is sent.
        mUsbConnection = usb
        'default settings
        Preset()
    End Sub

    'methods
    Friend Sub Preset()
        mFftUpdateMode = MT8855xDriverAPI.FftUpdateMode.NumericalAndGraphical
    End Sub

    Friend Sub SetConfiguration(ByVal newCfg As MT8855.FftMeasurementConfiguration)
        UpdateMode = newCfg.updateMode
    End Sub

    Friend Sub GetConfiguration(ByRef cfg As MT8855.FftMeasurementConfiguration)
        cfg.updateMode = UpdateMode
    End Sub

    Friend Function SendConfigToTestSet() As MT8855.StatusCode
        ' Nothing is sent unless the unit is connected and its CodeType is not 66.
        If (mUsbConnection.Connected = False Or MT8855.CodeType(mUsbConnection.TestSetId) = 66) Then
            Return MT8855.StatusCode.NoTestSetConnected
        End If
        ' The driver structure carries only the update mode.
        Dim config As MT8855xDriverAPI.FftMeasCfg
        config.updateMode = UpdateModeInst
        Dim statCode As MT8855xDriverAPI.UsbCmdStatusCode = MT8855xDriverAPI.ConfigureFftMeas(mUsbConnection.TestSetId, _
                                                                                            config)
        ' Every driver status other than Success is reported as TestSetCommsFailure.
        If statCode <> MT8855xDriverAPI.UsbCmdStatusCode.Success Then
            Return MT8855.StatusCode.TestSetCommsFailure
        End If
        Return MT8855.StatusCode.Success
    End Function
End Class
