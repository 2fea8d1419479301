' On start-up the form loads two fixed-width layouts (coil and shipment) from the database. It
' then downloads every file in an FTP folder to a local folder and renames each non-empty file
' with a date prefix. Each file is classed as coil or shipment data by its first line. Its lines
' are sliced by the matching layout and saved one by one through a stored procedure. The shared
' SqlConnection is opened and closed around each step, and the buttons let an operator preview a
' local file against either layout or fetch again.
Imports System.Data.SqlClient
Imports System.IO
Imports EnterpriseDT.Net.Ftp

Public Class Form1
    Dim sqlconn As New SqlConnection
    ''' <summary>
    ''' The three coil tables share the same ITEM_NO keys. Column holds the parameter name, Start
    ''' holds a 1-based character position and Length holds a character count, all as strings. Loops
    ''' read keys 1 through Count, so item numbers are expected to run from 1 without gaps.
    ''' </summary>
    Private CoilColumnHash As New Hashtable
    Private CoilStartHash As New Hashtable
    Private CoilLengthHash As New Hashtable

    Private ShipmentColumnHash As New Hashtable
    Private ShipmentStartHash As New Hashtable
    Private ShipmentLengthHash As New Hashtable
    ''' <summary>
    ''' File names are appended to this value directly, so it must end with a path separator for the
    ''' joined paths to be valid.
    ''' </summary>
    Private FtpTempFolder As String = System.Configuration.ConfigurationManager.AppSettings("FtpTempFolder")

    ''' <summary>
    ''' Builds the connection with the server and credentials from app settings but does not
    ''' connect; Form1_Load stores the result in FtpConnection1 and the FTP loops call Connect on
    ''' it.
    ''' </summary>
    Private Function GetFTPConnection() As FTPConnection
        Dim conn As FTPConnection = New FTPConnection()
        ' specify minimal required connection paqrameter's
        conn.ServerAddress = "ftp-server.example"
        conn.UserName = System.Configuration.ConfigurationManager.AppSettings("FtpUserName")
        conn.Password = System.Configuration.ConfigurationManager.AppSettings("FtpPassword")
        Return conn

    End Function
    ''' <summary>
    ''' Only the first line decides the answer. It is coil data if it is at least 77 characters long
    ''' and its 77th character is "@". A shorter first line, an empty file or a read error all
    ''' return False, so the file is then treated as shipment data.
    ''' </summary>
    Private Function IsCoilData(FileName As String) As Boolean
        Dim FileLine As String = Nothing
        Dim Sr As New StreamReader(FileName)
        Try
            While Sr.Peek <> -1
                FileLine = Sr.ReadLine
                If FileLine.Length < 77 Then
                    Return False
                Else
                    If FileLine.Substring(76, 1) = "@" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End While
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Sr.Close()
        End Try
        Return False

    End Function
    ''' <summary>
    ''' Deletes earlier rows stored under the same file name before inserting, so loading one path
    ''' twice replaces its rows rather than doubling them. If the delete fails, a message is shown
    ''' and the inserts still run.
    ''' </summary>
    Private Sub PushCoilData(FileName As String)
        Dim FileLine As String = Nothing
        Dim LineNo As Integer = 1
        Dim Sr As New StreamReader(FileName)
        Try
            sqlconn.Open()
            Dim Sqlcmdu As SqlCommand = sqlconn.CreateCommand
            Sqlcmdu.Connection = sqlconn
            Sqlcmdu.CommandText = "DELETE FROM CS_QUATAVO_COIL_DATA WHERE DATA_FILENAME = @DATA_FILENAME "
            Sqlcmdu.Parameters.Add("@DATA_FILENAME", SqlDbType.VarChar)
            Sqlcmdu.Parameters("@DATA_FILENAME").Value = FileName
            Sqlcmdu.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            sqlconn.Close()
        End Try
        While Sr.Peek <> -1
            ' A new command with a full parameter set is built for every line, so no values carry
            ' over from the previous line.
            Dim SqlCmd As SqlCommand = sqlconn.CreateCommand
            SqlCmd.Connection = sqlconn
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.CommandText = "[CS_QUATAVO_COIL_DATA_SAVE]"
            SqlCmd.Parameters.Add("@DATA_FILENAME", SqlDbType.VarChar)
            ' Parameter names come from ITEM_COLUMN, so they must match the stored procedure's
            ' parameter names.
            For i = 1 To CoilColumnHash.Count
                SqlCmd.Parameters.Add("@" & CoilColumnHash(i).ToString, SqlDbType.VarChar)
            Next

            Try
                ' The line is read before the Open, so a line that fails, or a connection that does
                ' not open, still consumes it. It is skipped with a message, and the next line goes
                ' on. Each line is saved on its own, and nothing already saved is undone.
                FileLine = Sr.ReadLine
                sqlconn.Open()
                SqlCmd.Parameters("@DATA_FILENAME").Value = FileName
                For i = 1 To CoilColumnHash.Count
                    ' Start is 1-based, hence the minus one. For example, START 5 and LENGTH 3 on
                    ' the line "ABCDEFGHIJ" give "EFG". A line shorter than START + LENGTH - 1
                    ' throws, and that line is reported and skipped.
                    SqlCmd.Parameters("@" & CoilColumnHash(i).ToString).Value = FileLine.Substring(CInt(CoilStartHash(i).ToString) - 1, CInt(CoilLengthHash(i).ToString))
                Next
                SqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                sqlconn.Close()
            End Try
            LineNo += 1
        End While
        Sr.Close()
    End Sub

    ''' <summary>
    ''' Does the same as PushCoilData, but uses the shipment table, the shipment layout tables and
    ''' the shipment save procedure. It follows the same rules for deleting first, saving per line
    ''' and skipping failed lines.
    ''' </summary>
    Private Sub PushShipmentData(FileName As String)
        Dim FileLine As String = Nothing
        Dim LineNo As Integer = 1
        Dim Sr As New StreamReader(FileName)
        Try
            sqlconn.Open()

            Dim Sqlcmdu As SqlCommand = sqlconn.CreateCommand
            Sqlcmdu.Connection = sqlconn
            Sqlcmdu.CommandText = "DELETE FROM CS_QUATAVO_SHIPMENT_DATA WHERE DATA_FILENAME = @DATA_FILENAME "
            Sqlcmdu.Parameters.Add("@DATA_FILENAME", SqlDbType.VarChar)
            Sqlcmdu.Parameters("@DATA_FILENAME").Value = FileName
            Sqlcmdu.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            sqlconn.Close()
        End Try

        While Sr.Peek <> -1
            Dim SqlCmd As SqlCommand = sqlconn.CreateCommand
            SqlCmd.Connection = sqlconn
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.CommandText = "[CS_QUATAVO_SHIPMENT_DATA_SAVE]"
            SqlCmd.Parameters.Add("@DATA_FILENAME", SqlDbType.VarChar)
            For i = 1 To ShipmentColumnHash.Count
                SqlCmd.Parameters.Add("@" & ShipmentColumnHash(i).ToString, SqlDbType.VarChar)
            Next

            Try
                FileLine = Sr.ReadLine
                sqlconn.Open()

                SqlCmd.Parameters("@DATA_FILENAME").Value = FileName
                For i = 1 To ShipmentColumnHash.Count
                    SqlCmd.Parameters("@" & ShipmentColumnHash(i).ToString).Value = FileLine.Substring(CInt(ShipmentStartHash(i).ToString) - 1, CInt(ShipmentLengthHash(i).ToString))
                Next
                SqlCmd.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                sqlconn.Close()
            End Try
            LineNo += 1
        End While
        Sr.Close()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The connection string must be set before any Open, since every method here uses this one
        ' connection.
        sqlconn.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("PRODUCTION_DB").ConnectionString
        Me.FtpConnection1 = GetFTPConnection()
        Dim FileList() As String
        Try
            ' If a layout query fails, a message is shown and loading goes on with whatever rows
            ' were already added. A duplicate ITEM_NO makes Hashtable.Add throw, which stops
            ' reading that layout.
            sqlconn.Open()
            Dim SqlCmd As SqlCommand = sqlconn.CreateCommand
            SqlCmd.CommandText = " SELECT ITEM_NO, ITEM_COLUMN, ITEM_DESC, [START], [LENGTH], [SAMPLE] " & _
                                 "FROM QUATAVO_COIL_TEMPLATE "
            Dim dr As SqlDataReader = SqlCmd.ExecuteReader()
            While dr.Read()
                ' The key is converted with CInt so it matches the Integer loop counters used to
                ' read these tables.
                Me.CoilColumnHash.Add(CInt(dr("ITEM_NO")), dr("ITEM_COLUMN").ToString)
                Me.CoilStartHash.Add(CInt(dr("ITEM_NO")), dr("START").ToString)
                Me.CoilLengthHash.Add(CInt(dr("ITEM_NO")), dr("LENGTH").ToString)
            End While
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            sqlconn.Close()
        End Try


        Try
            sqlconn.Open()
            Dim SqlCmd As SqlCommand = sqlconn.CreateCommand
            SqlCmd.CommandText = " SELECT ITEM_NO, ITEM_COLUMN, ITEM_DESC, [START], [LENGTH], [SAMPLE] " & _
                                 "FROM QUATAVO_SHIPMENT_TEMPLATE "
            Dim dr As SqlDataReader = SqlCmd.ExecuteReader()
            While dr.Read()
                Me.ShipmentColumnHash.Add(CInt(dr("ITEM_NO")), dr("ITEM_COLUMN").ToString)
                Me.ShipmentStartHash.Add(CInt(dr("ITEM_NO")), dr("START").ToString)
                Me.ShipmentLengthHash.Add(CInt(dr("ITEM_NO")), dr("LENGTH").ToString)
            End While
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            sqlconn.Close()
        End Try

        '** FTP DATA
        Try
            ' connect 
            Me.FtpConnection1.Connect()
            ' set transfer folder
            Me.FtpConnection1.ServerDirectory = "/partner01/"
            ' Each returned name is used both as the remote file to download and as the local file
            ' name.
            FileList = Me.FtpConnection1.GetFiles()
            For i = 0 To FileList.Count - 1
                RichTextBox1.Text = RichTextBox1.Text.ToString & FileList(i).ToString & vbCrLf
                ' The next line expects the download at FtpTempFolder plus the remote name.
                FtpConnection1.DownloadFile(FtpTempFolder, FileList(i))

                Dim Fileinfo As New FileInfo(FtpTempFolder & FileList(i).ToString)
                ' Zero-length files keep their original name and are neither renamed nor loaded.
                If Fileinfo.Length > 0 Then
                    ' RenameFile takes only the new name, so the file stays in the download folder. If a
                    ' file with today's prefixed name already exists, this throws and the outer
                    ' Catch ends the whole batch.
                    My.Computer.FileSystem.RenameFile(FtpTempFolder & FileList(i).ToString, Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    RichTextBox1.Text = RichTextBox1.Text.ToString & "Rename File " & FtpTempFolder & FileList(i).ToString & "To" & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString & vbCrLf
                    ' The path is rebuilt from DateTime.Now, and must equal the folder plus the
                    ' name given in the rename above.
                    If IsCoilData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString) Then
                        PushCoilData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    Else
                        PushShipmentData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    End If
                End If
            Next
        Catch eh As Exception
            MsgBox(eh.Message)
            ' Returning here skips Application.Exit, so the form stays open after the message. The
            ' Finally block still closes the FTP connection.
            Return
        Finally
            ' disconnect 
            Me.FtpConnection1.Close()
        End Try

        ' Reached only when the whole FTP batch finishes without an exception, so an unattended
        ' run closes itself.
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Preview only, and nothing is written to the database. For each line of the chosen file it
    ''' prints every coil field as its name, start and length, followed by the sliced value in
    ''' brackets, for example "COL 5 3[EFG]".
    ''' </summary>
    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        Dim dr As DialogResult
        Dim FileLine As String = Nothing
        Dim LineNo As Integer = 1
        dr = OpenFileDialog1.ShowDialog()
        If dr = DialogResult.OK Then
            Using Sr As New StreamReader(OpenFileDialog1.FileName)
                Me.RichTextBox1.Text = ""
                While Sr.Peek <> -1
                    FileLine = Sr.ReadLine
                    For i = 1 To CoilColumnHash.Count
                        Me.RichTextBox1.Text = Me.RichTextBox1.Text.ToString & CoilColumnHash(i).ToString & " " & CoilStartHash(i).ToString & " " & CoilLengthHash(i).ToString & "[" & FileLine.Substring(CInt(CoilStartHash(i).ToString) - 1, CInt(CoilLengthHash(i).ToString)) & "]" & vbCrLf
                    Next
                    LineNo += 1
                End While
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Does the same preview as btnLoad_Click, but uses the shipment layout tables.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim dr As DialogResult
        Dim FileLine As String = Nothing
        Dim LineNo As Integer = 1

        dr = OpenFileDialog1.ShowDialog()
        If dr = DialogResult.OK Then
            Using Sr As New StreamReader(OpenFileDialog1.FileName)
                Me.RichTextBox1.Text = ""
                While Sr.Peek <> -1
                    FileLine = Sr.ReadLine
                    For i = 1 To ShipmentColumnHash.Count
                        Me.RichTextBox1.Text = Me.RichTextBox1.Text.ToString & ShipmentColumnHash(i).ToString & " " & ShipmentStartHash(i).ToString & " " & ShipmentLengthHash(i).ToString & "[" & FileLine.Substring(CInt(ShipmentStartHash(i).ToString) - 1, CInt(ShipmentLengthHash(i).ToString)) & "]" & vbCrLf
                    Next
                    LineNo += 1
                End While
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs the same download, rename and load loop as Form1_Load on the FtpConnection1 set up
    ''' there. It writes no rename line to the log and does not exit the application afterwards.
    ''' </summary>
    Private Sub btnFetch_Click(sender As Object, e As EventArgs) Handles btnFetch.Click
        Dim FileList() As String
        Try
            ' connect 
            Me.FtpConnection1.Connect()
            ' set transfer folder
            Me.FtpConnection1.ServerDirectory = "/partner01/"
            FileList = Me.FtpConnection1.GetFiles()
            For i = 0 To FileList.Count - 1
                RichTextBox1.Text = RichTextBox1.Text.ToString & FileList(i).ToString & vbCrLf
                FtpConnection1.DownloadFile(FtpTempFolder, FileList(i))

                Dim Fileinfo As New FileInfo(FtpTempFolder & FileList(i).ToString)
                If Fileinfo.Length > 0 Then
                    ' As in Form1_Load, RenameFile takes only the new name, so the file stays in
                    ' FtpTempFolder under its date-prefixed name.
                    My.Computer.FileSystem.RenameFile(FtpTempFolder & FileList(i).ToString, Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    If IsCoilData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString) Then
                        PushCoilData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    Else
                        PushShipmentData(FtpTempFolder & Format(DateTime.Now, "yyyy_MM_dd_") & FileList(i).ToString)
                    End If

                End If
            Next
        Catch eh As Exception
            MsgBox(eh.Message)
        Finally
            ' disconnect 
            Me.FtpConnection1.Close()
        End Try
    End Sub
End Class
