' Form1 as the program joins it, against the stand-ins that stubs/start runs (SQL Server, FTP).
Public Class Form1Tests
    Private ReadOnly Partner As String = Path.Combine(If(Environment.GetEnvironmentVariable("STUBS_DIR"), "/tmp/brane-stubs"), "ftp", "partner01")
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "brane-" & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly Today As String = Format(DateTime.Now, "yyyy_MM_dd_")

    Private Shared Function CoilLine(coilNo As String, Optional mark As String = "@") As String
        Return coilNo.PadRight(12) & "SPCC-SD".PadRight(10) & "0001.200" & "1219.000" & "0000012500" & "H2400000001".PadRight(28) & mark
    End Function

    Private Const Hidden = BindingFlags.NonPublic Or BindingFlags.Instance
    Private Const ShipmentLine As String = "S24000000120240115C24000000001ACME STEEL          0000012500"

    Private Shared Function Field(name As String) As FieldInfo
        Return GetType(Form1).GetField(name, Hidden)
    End Function

    Private Shared Function Invoke(form As Form1, name As String, file As String) As Object
        Return GetType(Form1).GetMethod(name, Hidden).Invoke(form, {file})
    End Function

    ' Runs the action while a timer answers each modal box: a message box is closed and its text
    ' kept; in a file dialog the file is typed and Open clicked.
    Private Shared Function Answering(action As Action, Optional dialog As OpenFileDialog = Nothing, Optional file As String = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                        If box.GetType().Name = "MessageBoxForm" Then
                            messages.Add(box.GetType().GetField("msgbox_text", Hidden).GetValue(box))
                            box.DialogResult = DialogResult.OK
                        Else
                            CType(GetType(FileDialog).GetField("fileNameComboBox", Hidden).GetValue(dialog), ComboBox).Text = file
                            CType(GetType(FileDialog).GetField("openSaveButton", Hidden).GetValue(dialog), Button).PerformClick()
                        End If
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Return messages
    End Function

    ' Drops the files into partner01 (and nothing else), then shows a new Form1 that downloads into Folder.
    Private Function Show(messages As List(Of String), ParamArray files As String()) As Form1
        Directory.CreateDirectory(Partner)
        Directory.CreateDirectory(Folder)
        For Each old In Directory.GetFiles(Partner)
            File.Delete(old)
        Next
        For i = 0 To files.Length - 1 Step 2
            File.WriteAllText(Path.Combine(Partner, files(i)), files(i + 1))
        Next
        Dim form As New Form1
        Field("FtpTempFolder").SetValue(form, Folder)
        messages.AddRange(Answering(AddressOf form.Show))
        Application.DoEvents() ' takes the quit message that Application.Exit leaves behind
        Return form
    End Function

    ' A Form1 left open by an error in its automatic run: today's name for held.txt is taken.
    Private Function ShowAfterFtpError(messages As List(Of String)) As Form1
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Folder & Today & "held.txt", "")
        Return Show(messages, "held.txt", ShipmentLine)
    End Function

    Private Function Rows(form As Form1, table As String, file As String) As List(Of String)
        Dim found As New List(Of String)
        Using conn As New SqlConnection(CType(Field("sqlconn").GetValue(form), SqlConnection).ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand("SELECT * FROM " & table & " WHERE DATA_FILENAME = @DATA_FILENAME", conn)
            cmd.Parameters.AddWithValue("@DATA_FILENAME", file)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    found.Add(String.Join("|", Enumerable.Range(1, r.FieldCount - 1).Select(Function(i) r(i).ToString())))
                End While
            End Using
        End Using
        Return found
    End Function

    <Fact>
    Public Sub Start_MakesForm1TheMainForm()
        Dim app As New Global.BraneRa.My.MyApplication
        GetType(Global.BraneRa.My.MyApplication).GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
        Assert.IsType(Of Form1)(GetType(Global.BraneRa.My.MyApplication).GetProperty("MainForm", Hidden).GetValue(app))
    End Sub

    <Fact>
    Public Sub AutomaticRun_FetchesRenamesAndImportsEachFile_ThenExits()
        Dim messages As New List(Of String)
        Dim form = Show(messages, "coil.txt", CoilLine("C24000000001") & vbCrLf & CoilLine("C24000000002") & vbCrLf,
                        "ship.txt", ShipmentLine & vbCrLf, "empty.txt", "")
        Assert.Empty(messages)
        Assert.False(form.Visible)
        For Each name In {"coil.txt", "ship.txt", "empty.txt", "Rename File " & Folder & "coil.txtTo" & Today & "coil.txt"}
            Assert.Contains(name, form.RichTextBox1.Text)
        Next
        Assert.Equal({Today & "coil.txt", Today & "ship.txt", "empty.txt"}.OrderBy(Function(n) n), Directory.GetFiles(Folder).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        Assert.Equal({"C24000000001|SPCC-SD   |0001.200|1219.000|0000012500|H2400000001 |@", "C24000000002|SPCC-SD   |0001.200|1219.000|0000012500|H2400000001 |@"},
                     Rows(form, "CS_QUATAVO_COIL_DATA", Folder & Today & "coil.txt"))
        Assert.Equal({"S240000001|20240115|C24000000001|ACME STEEL          |0000012500"}, Rows(form, "CS_QUATAVO_SHIPMENT_DATA", Folder & Today & "ship.txt"))
    End Sub

    <Fact>
    Public Sub AutomaticRun_Error_ShowsItsMessageAndLeavesForm1Open()
        Dim messages As New List(Of String)
        Dim form = ShowAfterFtpError(messages)
        Assert.Single(messages)
        Assert.Contains("exists", messages(0))
        Assert.True(form.Visible)
        form.Close()
    End Sub

    <Fact>
    Public Sub Import_SavesEachLineThroughTheProcedure_AndReplacesRowsOnReimport()
        Dim form = Show(New List(Of String))
        Dim file = Folder & "coil.txt"
        IO.File.WriteAllText(file, CoilLine("C24000000001") & vbCrLf & CoilLine("C24000000002") & vbCrLf)
        Invoke(form, "PushCoilData", file)
        Invoke(form, "PushCoilData", file)
        Assert.Equal({"C24000000001", "C24000000002"}, Rows(form, "CS_QUATAVO_COIL_DATA", file).Select(Function(r) r.Split("|"c)(0)))
    End Sub

    <Fact>
    Public Sub Import_ShowsAMessageForALineTooShort_AndSavesTheNext()
        Dim form = Show(New List(Of String))
        Dim file = Folder & "ship.txt"
        IO.File.WriteAllText(file, "S240000002" & vbCrLf & ShipmentLine & vbCrLf)
        Dim messages = Answering(Sub() Invoke(form, "PushShipmentData", file))
        Assert.Single(messages)
        Assert.Equal({"S240000001|20240115|C24000000001|ACME STEEL          |0000012500"}, Rows(form, "CS_QUATAVO_SHIPMENT_DATA", file))
    End Sub

    <Fact>
    Public Sub Import_WhenTheDatabaseDoesNotOpen_ShowsAMessageForEachLine_AndEnds()
        Dim form = Show(New List(Of String))
        Dim conn = CType(Field("sqlconn").GetValue(form), SqlConnection)
        Dim working = conn.ConnectionString
        IO.File.WriteAllText(Folder & "coil.txt", CoilLine("C1") & vbCrLf & CoilLine("C2") & vbCrLf)
        IO.File.WriteAllText(Folder & "ship.txt", ShipmentLine & vbCrLf & ShipmentLine & vbCrLf)
        For Each job In {("PushCoilData", "coil.txt"), ("PushShipmentData", "ship.txt")}
            conn.ConnectionString = "data source=127.0.0.1,1;Connect Timeout=1"
            ' Opens again after 3 s, which ends an import that repeats the same line.
            Using reopen As New Timer With {.Interval = 3000}
                AddHandler reopen.Tick, Sub() conn.ConnectionString = working
                reopen.Start()
                Assert.Equal(3, Answering(Sub() Invoke(form, job.Item1, Folder & job.Item2)).Count)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub IsCoilData_LooksAtColumn77OfTheFirstLine()
        Dim form = Show(New List(Of String))
        Dim cases = {(CoilLine("C1") & vbCrLf & ShipmentLine, True), (ShipmentLine & vbCrLf & CoilLine("C1"), False), (CoilLine("C1", "#"), False)}
        For i = 0 To cases.Length - 1
            IO.File.WriteAllText(Folder & i, cases(i).Item1)
            Assert.Equal(cases(i).Item2, Invoke(form, "IsCoilData", Folder & i))
        Next
    End Sub

    <Fact>
    Public Sub PreviewButtons_ShowEachLineAgainstTheirTemplate()
        Dim form = ShowAfterFtpError(New List(Of String))
        IO.File.WriteAllText(Folder & "coil.txt", CoilLine("C24000000001"))
        Answering(AddressOf form.btnLoad.PerformClick, form.OpenFileDialog1, Folder & "coil.txt")
        Assert.StartsWith("COIL_NO 1 12[C24000000001]" & vbCrLf & "GRADE 13 10[SPCC-SD   ]", form.RichTextBox1.Text)
        Assert.EndsWith("RECORD_MARK 77 1[@]" & vbCrLf, form.RichTextBox1.Text)
        IO.File.WriteAllText(Folder & "ship.txt", ShipmentLine)
        Answering(AddressOf form.Button1.PerformClick, form.OpenFileDialog1, Folder & "ship.txt")
        Assert.Equal("SHIPMENT_NO 1 10[S240000001]|SHIP_DATE 11 8[20240115]|COIL_NO 19 12[C24000000001]|CUSTOMER 31 20[ACME STEEL          ]|WEIGHT 51 10[0000012500]|",
                     form.RichTextBox1.Text.Replace(vbCrLf, "|"))
        form.Close()
    End Sub

    <Fact>
    Public Sub FetchButton_ImportsANewlyDroppedFile_AndStaysOpen()
        Dim form = ShowAfterFtpError(New List(Of String))
        File.Delete(Path.Combine(Partner, "held.txt"))
        File.WriteAllText(Path.Combine(Partner, "new.txt"), ShipmentLine)
        Assert.Empty(Answering(AddressOf form.btnFetch.PerformClick))
        Assert.Single(Rows(form, "CS_QUATAVO_SHIPMENT_DATA", Folder & Today & "new.txt"))
        Assert.True(form.Visible)
        form.Close()
    End Sub
End Class
