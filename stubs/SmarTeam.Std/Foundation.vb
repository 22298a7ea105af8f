' Stand-in for the host's foundation services: translated messages and settings files.
Imports System.IO

Namespace SmarTeam.Std.Foundation

    Public Class NlsUtility
        ' The stand-in holds no translations, so each message is its default text.
        Public Function GetTranslatedMessage(ByVal Location As String, ByVal Key As String, ByVal DefaultText As String) As String
            Return DefaultText
        End Function
    End Class

    Public Class Configuration
        Private ReadOnly Folder As String

        Private Sub New(ByVal Folder As String)
            Me.Folder = Folder
        End Sub

        ' The settings of a session: files in the folder that the setting PMS_CONFIG_DIR names
        ' (relative to the application's folder), else in the application's folder.
        Public Shared Function GetInstance(ByVal Usid As String) As Configuration
            Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory
            Return New Configuration(Path.Combine(baseDir, Interop.SmarTeam.SmApplic.Setting("PMS_CONFIG_DIR", baseDir)))
        End Function

        ' A key of a settings file (appSettings: add key, value); Nothing when it is missing.
        Default Public ReadOnly Property Item(ByVal File As String, ByVal Key As String) As String
            Get
                Dim doc As XDocument = XDocument.Load(Path.Combine(Folder, File))
                Dim entry As XElement = doc.Descendants("add").FirstOrDefault(Function(e) CStr(e.Attribute("key")) = Key)
                Return If(entry Is Nothing, Nothing, CStr(entry.Attribute("value")))
            End Get
        End Property
    End Class

End Namespace
