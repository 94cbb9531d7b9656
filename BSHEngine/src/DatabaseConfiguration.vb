Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq

''' <summary>
''' The settings of one backup. Every value set is saved at once in an XML file beside the
''' catalogue database (its name plus ".xml"), so a later BackupEngine on the same database reads
''' it back. The settings are not kept in the catalogue, because a backup run holds a write
''' transaction on it while CheckMedium sets MediaVolumeSerial.
''' </summary>
Public Class DatabaseConfiguration
    ''' <summary>
    ''' Path the constructor reads and every SetValue call overwrites; it never changes after
    ''' construction.
    ''' </summary>
    Private ReadOnly SettingsFile As String
    ''' <summary>
    ''' All settings keyed by property name. The dictionary's default comparer is case-sensitive, so
    ''' a name in the file must match the property name exactly. Entries are written back in the
    ''' dictionary's enumeration order.
    ''' </summary>
    Private ReadOnly Values As New Dictionary(Of String, String)
    ''' <summary>
    ''' Serialises lookups, updates and the file save, so one setter's rewrite never interleaves
    ''' with another's and a getter never sees the dictionary mid-update.
    ''' </summary>
    Private ReadOnly SettingsLock As New Object

    Public Sub New(settingsFile As String)
        Me.SettingsFile = settingsFile
        ' Without the file, every property starts at its getter's default, and nothing is written
        ' until the first setter runs.
        If File.Exists(settingsFile) Then
            For Each setting As XElement In XDocument.Load(settingsFile).Root.Elements("setting")
                ' A name that occurs twice keeps its last value, since the indexer overwrites.
                ' Element text is taken as is, with no type check until a getter converts it.
                Values(setting.Attribute("name").Value) = setting.Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' The compiler fills name with the calling property, so MediumType's getter looks up
    ''' "MediumType". Renaming a property therefore changes its key and leaves an older saved value
    ''' unread.
    ''' </summary>
    Private Function GetValue(Optional defaultValue As String = "", <CallerMemberName> Optional name As String = Nothing) As String
        SyncLock SettingsLock
            Dim value As String = Nothing
            ' A stored value wins even when it is empty, so the default applies only to names
            ' absent from the file.
            If Values.TryGetValue(name, value) Then Return value
            Return defaultValue
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes its key the same way GetValue does, then rebuilds the whole document from every entry
    ''' rather than patching one element.
    ''' </summary>
    Private Sub SetValue(value As String, <CallerMemberName> Optional name As String = Nothing)
        SyncLock SettingsLock
            Values(name) = value
            Dim settings As New XElement("configuration")
            For Each entry In Values
                ' Writes the same configuration/setting/name shape the constructor parses, so a
                ' saved file loads back with the same values.
                settings.Add(New XElement("setting", New XAttribute("name", entry.Key), entry.Value))
            Next
            ' Runs under the lock. If saving throws, the new value already sits in Values while
            ' the file still holds the old one.
            settings.Save(SettingsFile)
        End SyncLock
    End Sub

#Region "Zahlen und Schalter"
    ''' <summary>
    ''' 3 is an FTP server; any other value is a local or network folder.
    ''' </summary>
    Public Property MediumType As Integer
        Get
            ' CInt parses the stored text, so "3" gives 3 (FTP). Text that is not a number throws
            ' InvalidCastException here.
            Return CInt(GetValue("0"))
        End Get
        Set(value As Integer)
            SetValue(value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' 1 zips every file on its own, unless Encrypt is 1.
    ''' </summary>
    Public Property Compression As Integer
        Get
            Return CInt(GetValue("0"))
        End Get
        Set(value As Integer)
            SetValue(value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' DotNetZip's level (0 stores); DotNetZip's default, 6, when not set.
    ''' </summary>
    Public Property CompressionLevel As Integer
        Get
            ' With nothing saved this yields 6; a saved "0" yields 0 and overrides it.
            Return CInt(GetValue("6"))
        End Get
        Set(value As Integer)
            SetValue(value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' 1 encrypts every file; an encrypted file is not zipped.
    ''' </summary>
    Public Property Encrypt As Integer
        Get
            Return CInt(GetValue("0"))
        End Get
        Set(value As Integer)
            SetValue(value.ToString)
        End Set
    End Property

    Public Property ftpPort As Integer
        Get
            ' The default 21 is the standard FTP control port.
            Return CInt(GetValue("21"))
        End Get
        Set(value As Integer)
            SetValue(value.ToString)
        End Set
    End Property

    Public Property showlocalizedpath As Boolean
        Get
            ' Boolean.ToString in the setter writes "True" or "False", which CBool reads back; the
            ' default "False" yields False.
            Return CBool(GetValue("False"))
        End Get
        Set(value As Boolean)
            SetValue(value.ToString)
        End Set
    End Property
#End Region

#Region "Texte"
    Public Property BackupFolder As String
        Get
            ' Text settings default to an empty string, so an unset folder reads as "", never
            ' Nothing.
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The source folders, separated by "|".
    ''' </summary>
    Public Property SourceFolder As String
        Get
            ' Kept as one string, so a single folder path containing "|" cannot be told apart from
            ' two folders.
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeCompression As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeFolder As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeFileTypes As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeFileBigger As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeMask As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ExcludeFile As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property EncryptPassMD5 As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ftpHost As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ftpUser As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ftpPass As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ftpCoding As String
        Get
            ' When no encoding name was saved, this returns the text "UTF-8".
            Return GetValue("UTF-8")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property ftpFolder As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property UNCUsername As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Base64 of the share password protected with LocalMachine scope.
    ''' </summary>
    Public Property UNCPassword As String
        Get
            ' The stored text is what Crypto.DecryptString takes with
            ' DataProtectionScope.LocalMachine; this property neither protects nor decodes it.
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property MediaVolumeSerial As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' The counter that backup.bshv on the medium must hold.
    ''' </summary>
    Public Property OldBackupPrevent As String
        Get
            ' Returned as text with the default "0"; no numeric conversion happens here.
            Return GetValue("0")
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property LastVersionDate As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property LastBackupDone As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    Public Property FreeSpace As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Sizes are held as text in whatever format the setter was given.
    ''' </summary>
    Public Property BackupSize As String
        Get
            Return GetValue()
        End Get
        Set(value As String)
            SetValue(value)
        End Set
    End Property
#End Region
End Class
