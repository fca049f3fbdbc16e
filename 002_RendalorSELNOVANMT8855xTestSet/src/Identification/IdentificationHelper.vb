Namespace Identification

    ''' <summary>
    ''' Test set identification values shared by the connection and the measurement configurations.
    ''' </summary>
    Friend Class IdentificationHelper

        ''' <summary>
        ''' CODE_UNKNOWN is the test set id held before a test set is connected. It is the last slot of
        ''' the device table (0 to 25), which the driver's search of 25 test sets never fills, so the
        ''' code-type checks can index it and every real slot stays usable.
        ''' </summary>
        Friend Enum IdentificationCodeType As Byte
            CODE_UNKNOWN = 25
        End Enum

    End Class

End Namespace
