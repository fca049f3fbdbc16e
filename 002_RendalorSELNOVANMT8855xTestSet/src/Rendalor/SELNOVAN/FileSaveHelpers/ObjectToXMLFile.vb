Imports Rendalor.SELNOVAN.MT8855x.TestSet
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.Reflection
Imports System.Convert
Imports System.Version
Imports Rendalor.SELNOVAN.FirmwareUpdate

Namespace Global.Rendalor.SELNOVAN.FileSaveHelpers
    ''' <summary>
    ''' Generic class for storing objects in xml files
    ''' </summary>
    ''' <typeparam name="T">Type of object to be saved, must be serialisable</typeparam>
    ''' <remarks>Uses CRC to ensure file integrity</remarks>
    <Serializable()> _
    Public Class ObjectToXMLFile(Of T)

        Private mFileStructureObject As FileSavedObject
        ''' <summary>
        ''' Save and load must use the same size, polynomial and seed. Changing any one of them
        ''' makes every existing file report BadCRC.
        ''' </summary>
        Private Const CRCSize As Integer = 24
        Private Const CRCPoly As UInt32 = 1627 'optimal for 24 bit string
        Private Const CRCSeed As UInt32 = 5592405 'Optimal for 24 bit seed

        Public Sub New(ByVal objectToSave As T)
            mFileStructureObject = New FileSavedObject(objectToSave)
        End Sub

        Public Sub New()
            'For deserialisation and general default construction
        End Sub

        'Try to convert the object to a form that the xml serialiser can handle
        'To save weird binds etc. happening during serialistion, a memory stream and
        'Deseralisation is forced
        Private Function CreateXMLReadyObject(ByVal obj As T, ByRef CRC As UInt32) As T
            ' Round-tripping through XmlSerializer keeps only the members the serialiser writes.
            ' CRC receives the checksum of those serialised bytes.
            Dim ms As New MemoryStream
            XMLSerialiseToMemory(obj, ms, CRC)
            CreateXMLReadyObject = XMLDeserialiseFromMemory(ms)
        End Function

        Private Function XMLDeserialiseFromMemory(ByVal ms As MemoryStream) As T
            Dim returnObject As T
            Try
                Dim xmls As New XmlSerializer(GetType(T))
                returnObject = CType(xmls.Deserialize(ms), T)
            Catch ex As InvalidOperationException
                Throw New Exception(String.Format("Unable to Create a XML Ready object from: {0}", GetType(T).ToString), ex)
            Catch ex As SerializationException
                Throw New Exception(String.Format("Unable to Create a XML Ready object from: {0}", GetType(T).ToString), ex)
            End Try
            ' The stream is closed only when deserialising succeeds.
            ms.Close()
            Return returnObject

        End Function

        Private Sub XMLSerialiseToMemory(ByVal Obj As T, ByVal ms As MemoryStream, ByRef CRC As UInt32)
            'Try to serialise the object to memory, this should remove any weird stuff like binds etc.
            Try
                Dim xmls As New XmlSerializer(GetType(T))
                xmls.Serialize(ms, Obj)
            Catch ex As InvalidOperationException
                Throw New Exception(String.Format("Unable to Create a XML Ready object from: {0}", Obj.ToString), ex)
            Catch ex As SerializationException
                Throw New Exception(String.Format("Unable to Create a XML Ready object from: {0}", Obj.ToString), ex)
            End Try

            ms.Flush()
            ' ToArray ignores Position. The rewind is for the caller, which deserialises from this
            ' same stream.
            ms.Position = 0
            Dim crcObj As New FirmwareUpdate.CRC(CRCSize, CRCPoly)
            CRC = crcObj.GenerateCRC(ms.ToArray(), CRCSeed)
        End Sub

        Private Function LoadXMLFileToObject(ByVal fileName As String, ByRef fileObject As FileSavedObject) As LoadedStatus
            Dim returnStatus As LoadedStatus = LoadedStatus.Success
            'First, create a memory stream to test CRC without the CRC element in the file
            'We must do this as the serialiser will fail when it comes to a string in the xml file
            'where it is expecting something else, for example the CRC is saved as a UInt32, and when
            'therefore loaded would cause madness as it expects a number.
            Dim xmlDoc As New XmlDocument
            ' External DTDs or entities referenced by the file are not fetched while loading.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(fileName)
            ' This search covers the whole document in document order. The wrapper's CRC is
            ' written before the stored object, because properties are serialised in declaration
            ' order, so the first match is the wrapper's only while CRC stays declared before
            ' GetObject.
            Dim crcNodes As XmlNodeList = xmlDoc.GetElementsByTagName("CRC")
            Dim loadedCRC As UInt32
            If crcNodes.Count > 0 Then
                ' Text that is not a UInt32 throws FormatException or OverflowException, not
                ' BadCRC. The text is then reset to 0, because save computes its CRC while this
                ' element still holds the CRC property value, which the constructor sets to 0.
                loadedCRC = System.Convert.ToUInt32(crcNodes(0).InnerText)
                'Clear the ID text for CRC Generation
                crcNodes(0).InnerText = "0"
            Else
                ' A file without a CRC element throws instead of returning a status.
                Throw New Exception("Settings file invalid. Missing CRC element.")
            End If

            'Memory stream is now defined so that CRC can be generated
            Dim fileCRC As UInt32
            Dim ms As New MemoryStream
            xmlDoc.Save(ms)
            ms.Flush()
            ' Save leaves the stream at its end, so it is rewound for the Deserialize below.
            ms.Position = 0
            Dim crcObj As New CRC(CRCSize, CRCPoly)
            fileCRC = crcObj.GenerateCRC(ms.ToArray(), CRCSeed)

            Try
                Dim xmls As New XmlSerializer(GetType(FileSavedObject))
                ' Deserialising happens before the CRC comparison. fileObject is therefore
                ' replaced even when the result is BadCRC, NewerVersion or OlderVersion.
                fileObject = CType(xmls.Deserialize(ms), FileSavedObject)
            Catch ex As SerializationException
                Throw New Exception("Unable to deserialise the loaded object", ex)
            Catch ex As InvalidOperationException
                Throw New Exception("Unable to deserialise the loaded object", ex)
            Finally
                If ms IsNot Nothing Then
                    ms.Close()
                End If
            End Try

            If fileCRC <> loadedCRC Then
                returnStatus = LoadedStatus.BadCRC
            Else
                'Compare the file software version with the expected version
                Dim expectedVersion As System.Version = [Assembly].GetExecutingAssembly.GetName().Version
                Dim requiredSettingsVersion As System.Version = MT8855x.TestSet.MT8855.RequiredSettingsVersion

                If fileObject.FileVersion > expectedVersion Then
                    returnStatus = LoadedStatus.NewerVersion
                ElseIf fileObject.FileVersion < requiredSettingsVersion Then
                    returnStatus = LoadedStatus.OlderVersion
                End If

            End If

            Return returnStatus

        End Function

        Public Sub SaveXMLFile(ByVal fileName As String)

            If mFileStructureObject Is Nothing Then
                Throw New Exception("Internal object to store is nothing.")
            End If

            'First, serialise the filler object to a memory stream 
            Dim ms As New MemoryStream
            Try
                Dim xmls As New XmlSerializer(GetType(FileSavedObject))
                xmls.Serialize(ms, mFileStructureObject)
            Catch ex As SerializationException
                Throw New Exception("Unable to serialise object to file", ex)
            Catch ex As InvalidOperationException
                Throw New Exception("Unable to serialise object to file", ex)
            End Try
            ms.Flush()
            ms.Position = 0

            'Now load the memory stream into an xmlDocument, so that the CRC can neatly be stuck in.
            Dim crcObj As New CRC(CRCSize, CRCPoly)
            ' The CRC covers the serialised bytes before the CRC text is inserted, which is why
            ' load resets that text to 0 before recomputing.
            Dim fileCRC As UInt32 = crcObj.GenerateCRC(ms.ToArray(), CRCSeed)
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(ms)
            Dim x As XmlNodeList = xmlDoc.GetElementsByTagName("CRC")
            ' With no CRC element the file is still written, but loading it later throws.
            If x.Count > 0 Then
                x(0).InnerText = fileCRC.ToString
            End If
            xmlDoc.Save(fileName)
            ms.Close()

        End Sub

        Public Function LoadXMLFile(ByVal fileName As String) As LoadedStatus
            ' LoadXMLFileToObject replaces this object through ByRef when deserialising succeeds.
            If mFileStructureObject Is Nothing Then
                mFileStructureObject = New FileSavedObject()
            End If
            Dim returnResult As LoadedStatus = LoadXMLFileToObject(fileName, mFileStructureObject)
            Return returnResult
        End Function

        ''' <summary>
        ''' Loads only the file version property of the file for comparison
        ''' </summary>
        ''' <param name="fileName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CheckXMLFileVersion(ByVal fileName As String) As LoadedStatus
            ' The whole file is still deserialised and CRC-checked. Only the status is kept, and
            ' the held object is left untouched.
            Dim newFileStructure As New FileSavedObject 'Stores function result (not stored in members)
            Dim returnResult As LoadedStatus = LoadXMLFileToObject(fileName, newFileStructure)
            Return returnResult
        End Function


        ''' <summary>
        ''' This throws NullReferenceException until the object has been built with a value or
        ''' loaded from a file.
        ''' </summary>
        Public ReadOnly Property GetObject() As T
            Get
                Return mFileStructureObject.GetObject
            End Get
        End Property

        ''' <summary>
        ''' Class to store the savedobject, version and CRC
        ''' </summary>
        ''' <remarks></remarks>
        <Serializable()> _
        Public Class FileSavedObject
            Private mVersion As System.Version
            Private mCRC As UInt32
            Private mObjStored As T

            ''' <summary>
            ''' System.Version exposes only read-only properties, so XmlSerializer could not
            ''' round-trip it; FileVersionString carries the value instead.
            ''' </summary>
            <XmlIgnore()> Public Property FileVersion() As System.Version
                Get
                    Return mVersion
                End Get
                Set(ByVal value As System.Version)
                    mVersion = value
                End Set
            End Property

            ''' <summary>
            ''' The getter throws while the version is Nothing, as it is after the default
            ''' constructor. The setter throws on a malformed version string.
            ''' </summary>
            Public Property FileVersionString() As String
                Get
                    Return mVersion.ToString
                End Get
                Set(value As String)
                    mVersion = New System.Version(value)
                End Set
            End Property

            ''' <summary>
            ''' CRC stored must be 32 bit, in order to be serialised correctly
            ''' (Using an Int16 or lower causes "Overflow" errors)
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property CRC() As UInt32
                Get
                    Return mCRC
                End Get

                Set(ByVal value As UInt32)
                    mCRC = value
                End Set
            End Property

            Public Property GetObject() As T
                Get
                    Return mObjStored
                End Get
                Set(value As T)
                    mObjStored = value
                End Set
            End Property

            Public Sub New(ByVal objectToStore As T)
                mObjStored = objectToStore
                mCRC = 0 'Calculated when file saved
                ' This is the assembly holding this class, the same one load compares against. A
                ' file saved by the current build is therefore never reported as NewerVersion.
                mVersion = [Assembly].GetExecutingAssembly.GetName.Version
            End Sub

            Public Sub New()
                'For serialisation and general default construction
            End Sub
        End Class
    End Class


End Namespace
