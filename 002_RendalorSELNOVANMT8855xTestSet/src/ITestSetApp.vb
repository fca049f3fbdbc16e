Imports System.IO
Imports FirmwareUpdate
Imports System.IO.Ports
#Region "EventArgs Classes"

'This file contains the classes that are returned via events from the
'TestSet object.  Each class provides instructions on how to
'programmatically retrieve the information returned within the class.
'All of the classes in this file are intended to be used as read-only
'objects.

''' <summary>
''' Class that will be sent via the BluetoothInquiryUpdate
''' event.  Fires when inquiry status is updated.
''' </summary>
''' <remarks>Using a Visual Basic event handler:
''' 
''' <code>
'''     Private Sub TEvents_BluetoothInquiryUpdateHandler(ByVal Sender As Object, _
'''                          ByVal TEventArgs as BluetoothInquiryUpdateEventArgs) _
''' 		                     Handles TEvents.BluetoothInquiryUpdate
''' </code>
'''
''' <code>InquiryStatus</code> can be retrieved via:
''' <code>TEventArgs.InquiryStatus</code></remarks>

Public Class BluetoothInquiryUpdateEventArgs
    ''' <summary>
    ''' Assigned only in the constructor, so each instance keeps one fixed status for its whole
    ''' life and handlers can hold on to it safely.
    ''' </summary>
    Private mInquiryStatus As MT8855.BluetoothInquiryStatus

    ''' <summary>
    ''' Get-only on purpose. Adding a setter would break the read-only contract described at the
    ''' top of this file.
    ''' </summary>
    Public ReadOnly Property InquiryStatus() As MT8855.BluetoothInquiryStatus
        Get
            Return mInquiryStatus
        End Get
    End Property

    Public Sub New(ByVal inquiryStatus As MT8855.BluetoothInquiryStatus)
        ' Stored exactly as passed. Values outside the defined BluetoothInquiryStatus members
        ' are not rejected here.
        mInquiryStatus = inquiryStatus
    End Sub
End Class

''' <summary>
''' Class that will be sent via the BluetoothConnection 
''' event.  Fires when connection state is updated.
''' </summary>
''' <remarks>Using a Visual Basic event handler:
''' 
''' <code>
'''     Private Sub TEvents_BluetoothConnectionHandler(ByVal Sender As Object, _
'''                          ByVal TEventArgs as BluetoothConnectionUpdateEventArgs) _
''' 		                     Handles TEvents.BluetoothConnection
''' </code>
'''
''' <code>ConnectionState</code> can be retrieved via:
''' <code>TEventArgs.ConnectionState</code></remarks>

Public Class BluetoothConnectionUpdateEventArgs
    ''' <summary>
    ''' Set only by the constructor, so reporting a later state needs a new instance.
    ''' </summary>
    Private mConnectionState As MT8855.BluetoothConnectionState

    Public ReadOnly Property ConnectionState() As MT8855.BluetoothConnectionState
        Get
            Return mConnectionState
        End Get
    End Property

    Public Sub New(ByVal connectionState As MT8855.BluetoothConnectionState)
        ' Stored exactly as passed, with no range check on the enum value.
        mConnectionState = connectionState
    End Sub
End Class

#End Region
