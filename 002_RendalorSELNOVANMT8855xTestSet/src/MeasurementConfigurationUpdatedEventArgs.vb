' Carries an MT8855 measurement configuration as event data; it is set once in the constructor and
' can only be read afterwards.
Imports Rendalor.SELNOVAN

Public Class MeasurementConfigurationUpdatedEventArgs
	Private mMeasurementConfig As MT8855.MeasurementConfiguration
	Public ReadOnly Property MeasurementConfig() As MT8855.MeasurementConfiguration
		Get
			Return mMeasurementConfig
		End Get
	End Property
	Public Sub New(measurementConfig As MT8855.MeasurementConfiguration)
		mMeasurementConfig = measurementConfig
	End Sub
End Class
