''' -------------------------------------------------------------------------------------------------
''' <summary>Carries an updated Bluetooth profile configuration</summary>
''' -------------------------------------------------------------------------------------------------
Public Class BluetoothProfileConfigurationUpdatedEventArgs

    Private mBluetoothProfileConfig As BluetoothProfileConfiguration
    Public ReadOnly Property BluetoothProfileConfig() As BluetoothProfileConfiguration
        Get
            Return mBluetoothProfileConfig
        End Get
    End Property

    ''' <summary>
    ''' The configuration is set only in this constructor and is then exposed, unchanged, through
    ''' the read-only BluetoothProfileConfig property.
    ''' </summary>
    Public Sub New(ByVal profileConfig As BluetoothProfileConfiguration)
        mBluetoothProfileConfig = profileConfig
    End Sub

End Class
