' Lists outcome codes: success, older or newer version, and bad CRC.
Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports System.Runtime.Serialization.Formatters.Binary

Namespace Global.Rendalor.SELNOVAN.FileSaveHelpers

    Public Enum LoadedStatus
        Success
        OlderVersion
        NewerVersion
        BadCRC
    End Enum

End Namespace
