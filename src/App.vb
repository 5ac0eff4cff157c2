Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The service's settings, kept in MelvirixMusteringService.xml in the program's folder.
''' </summary>
Public Class App
    ''' <summary>
    ''' Filled only by the Configuration getter; Read never sets it, so calling Read directly
    ''' returns a separate copy and leaves what Configuration returns unchanged.
    ''' </summary>
    Private Shared mConfiguration As App

    Public HostServerIPAdrs As String
    Public HostServerPort As Integer
    Public TransferScanTimeout_sec As Integer
    Public RFID_ReaderMode As String
    Public RFID_SearchMode As String
    Public RFID_Session As String
    Public VerboseLoggingEnabled As Boolean
    Public UserG400 As Boolean
    Public G400IPAddress As String
    Public G400IPPort As Integer
    Public Ant1TxPower_dBm As Double
    Public Ant1RxSens_dBm As Integer
    Public Ant1Enabled As Boolean
    Public Impinj_Reader_Address As String
    Public UseAudio As Boolean
    ''' <summary>
    ''' How long a drive lane's stack light stays green, in milliseconds.
    ''' </summary>
    Public GreenStackReset As Integer

    Public Shared ReadOnly Property Configuration As App
        Get
            ' The first access loads the file and caches the result; if the file is missing or
            ' malformed, Read throws, nothing is cached, and the next access tries the file again.
            If mConfiguration Is Nothing Then mConfiguration = Read()
            Return mConfiguration
        End Get
    End Property

    Private Shared ReadOnly Property FileName As String
        Get
            ' The file sits beside the assembly that holds App, whatever the working directory is.
            Return Path.Combine(Path.GetDirectoryName(GetType(App).Assembly.Location), "MelvirixMusteringService.xml")
        End Get
    End Property

    Public Shared Function Read() As App
        Using Stream = File.OpenRead(FileName)
            ' XmlSerializer fills each public field from the element of the same name; a field
            ' absent from the file keeps its default (0, False or Nothing), and the Shared cache
            ' field is not serialized.
            Return CType(New XmlSerializer(GetType(App)).Deserialize(Stream), App)
        End Using
    End Function

    Public Sub Write()
        ' File.Create truncates any existing file, so the whole file is replaced by this
        ' instance's fields.
        Using Stream = File.Create(FileName)
            Call New XmlSerializer(GetType(App)).Serialize(Stream, Me)
        End Using
    End Sub
End Class
