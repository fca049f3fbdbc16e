Namespace Global.Rendalor.SELNOVAN.FirmwareUpdate

    ''' <summary>
    ''' Processor that a code file in an update is loaded into. MT8855 stores the value as the
    ''' index of its boot-load file entries.
    ''' </summary>
    Public Enum ProcessorType
        ARM
        CSR_BC05
    End Enum

End Namespace
