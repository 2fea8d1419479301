' Stand-in for the FTPConnection component of the EnterpriseDT FTP library, which no registry
' serves: only the members that BraneRa uses, with the FTP work handed to FluentFTP.
Public Class FTPConnection
    Inherits Component

    Private Client As FtpClient

    Public Sub New()
    End Sub

    Public Sub New(container As IContainer)
        container.Add(Me)
    End Sub

    Public Property EventsEnabled As Boolean
    Public Property ParentControl As System.Windows.Forms.Control
    Public Property UseGuiThreadIfAvailable As Boolean
    Public Property TransferNotifyInterval As Long
    Public Property ServerAddress As String
    Public Property UserName As String
    Public Property Password As String

    ' Setting it changes the server's working directory.
    Public Property ServerDirectory As String
        Get
            Return Client.GetWorkingDirectory()
        End Get
        Set(value As String)
            Client.SetWorkingDirectory(value)
        End Set
    End Property

    ' Logs in; throws when it cannot.
    Public Sub Connect()
        Client = New FtpClient(ServerAddress, UserName, Password)
        Client.Connect()
    End Sub

    ' The bare names of the files in the server's directory.
    Public Function GetFiles() As String()
        Return Client.GetListing().Where(Function(f) f.Type = FtpObjectType.File).Select(Function(f) f.Name).ToArray()
    End Function

    ' Saves remoteFile into the localPath folder under its own name.
    Public Sub DownloadFile(localPath As String, remoteFile As String)
        If Client.DownloadFile(Path.Combine(localPath, remoteFile), remoteFile) = FtpStatus.Failed Then
            Throw New IOException("Download of " & remoteFile & " failed")
        End If
    End Sub

    Public Sub Close()
        If Client IsNot Nothing Then Client.Disconnect()
    End Sub
End Class
