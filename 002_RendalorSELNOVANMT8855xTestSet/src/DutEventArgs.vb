''' <summary>
''' EventArgs discribing a change to the DUT information in the Test Set's DUT list.
''' </summary>
Public Class DutBluetoothInfoUpdateEventArgs
    ''' <summary>
    ''' Set once in the constructor and exposed read-only, so handlers see the DUT entry as it
    ''' was raised.
    ''' </summary>
    Private mDutBluetoothInformation As MT8855.DutBluetoothInfo
    Public ReadOnly Property DutBluetoothInformation As MT8855.DutBluetoothInfo
        Get
            Return mDutBluetoothInformation
        End Get
    End Property
    Public Sub New(ByVal dutBluetoothInformation As MT8855.DutBluetoothInfo)
        Me.mDutBluetoothInformation = dutBluetoothInformation
    End Sub
End Class

''' <summary>
''' EventArgs discribing a connection request made by the DUT.
''' </summary>
Public Class DutInitiatedConnectionRequestEventArgs
    ''' <summary>
    ''' Set once in the constructor and exposed read-only, so every handler sees the same
    ''' address.
    ''' </summary>
    Private mDutBluetoothAddress As MT8855.BluetoothAddress
    Public ReadOnly Property DutBluetoothAddress As MT8855.BluetoothAddress
        Get
            Return mDutBluetoothAddress
        End Get
    End Property
    Public Sub New(ByVal dutBluetoothAddress As MT8855.BluetoothAddress)
        Me.mDutBluetoothAddress = dutBluetoothAddress
    End Sub
End Class
