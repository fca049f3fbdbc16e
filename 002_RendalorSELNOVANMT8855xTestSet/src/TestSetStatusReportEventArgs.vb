''' <summary>
''' Carries one status report from the test set: either a plain condition (analogue output
''' unlevelled or load too low) or a hardware error with a numeric code. The UInteger constructor
''' sets the type to HardwareError and stores the code. The type-only constructor stores code 0.
''' HardwareErrorCode returns 0 whenever the type is not HardwareError.
''' </summary>
Public Class TestSetStatusReportEventArgs

    Private mReportType As StatusReportType
    Private mHardwareErrorCode As UInteger

    Public Enum StatusReportType
        AnalogueOutputUnlevelled
        AnalogueOutputLoadLow
        HardwareError
    End Enum

    Public ReadOnly Property ReportType() As StatusReportType
        Get
            Return Me.mReportType
        End Get
    End Property

    Public ReadOnly Property HardwareErrorCode() As UInteger
        Get
            If Me.mReportType = StatusReportType.HardwareError Then
                Return Me.mHardwareErrorCode
            Else
                Return 0
            End If
        End Get
    End Property

    Public Sub New(ByVal reportType As StatusReportType)
        Me.mReportType = reportType
        Me.mHardwareErrorCode = 0
    End Sub

    Public Sub New(ByVal hardwareErrorCode As UInteger)
        Me.mReportType = StatusReportType.HardwareError
        Me.mHardwareErrorCode = hardwareErrorCode
    End Sub

End Class
