Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports GeneExpert.BusinessLogicLayer.SystemObjects
Imports Xunit

''' <summary>
''' Test helpers: the SQL Server stand-in on a new database (schema and example configuration),
''' started once for the run; the main form opened as the program opens it; and event pumping, since
''' the form's socket events arrive through its message loop.
''' </summary>
Friend Module Lab
    Private _standIn As Process

    Public Sub EnsureDatabase()
        If _standIn IsNot Nothing Then Return
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Dim root = bin
        While Not File.Exists(Path.Combine(root, "GeneExpert.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Dim port = Regex.Match(File.ReadAllText(Path.Combine(bin, "INI.xml")), "<Server>[^,]*,(\d+)<").Groups(1).Value
        Dim database = Path.Combine(Path.GetTempPath(), "geneexpert-tests-" & Guid.NewGuid().ToString("N") & ".db")
        Dim exe = Path.Combine(root, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServerStandIn.exe")
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}"" ""{4}""", exe, port, database,
            Path.Combine(bin, "Database", "GeneExpert.sql"), Path.Combine(bin, "Database", "Example.sql")))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        _standIn = Process.Start(info)
        _standIn.StandardOutput.ReadLine()
        Dim stopStandIn As EventHandler = Sub(s, e)
                                              If Not _standIn.HasExited Then _standIn.Kill()
                                              File.Delete(database)
                                          End Sub
        AddHandler AppDomain.CurrentDomain.DomainUnload, stopStandIn
        AddHandler AppDomain.CurrentDomain.ProcessExit, stopStandIn
    End Sub

    Public Function OpenForm() As frmMain
        EnsureDatabase()
        modINI.Connection.Close()
        Dim form As New frmMain()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Opens the form, connects the test analyser to its listener, runs the test, closes both.</summary>
    Public Sub WithAnalyser(test As Action(Of frmMain, TestAnalyser))
        Dim form = OpenForm()
        Try
            Using analyser As New TestAnalyser(15001)
                Assert.True(Pump(Function() form.hostsComboBox.Items.Count = 1))
                test(form, analyser)
            End Using
        Finally
            CloseForm(form)
        End Try
    End Sub

    Public Sub CloseForm(form As frmMain)
        form.server.Dispose()
        form.client.Dispose()
        form.Dispose()
        Application.DoEvents()
    End Sub

    ''' <summary>Readers still open on the shared connection (SqlClient's own count).</summary>
    Public Function OpenReaders() As Integer
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim parser = GetType(SqlClient.SqlConnection).GetProperty("Parser", flags).GetValue(modINI.Connection)
        Return CInt(parser.GetType().GetField("_nonTransactedOpenResultCount", flags).GetValue(parser))
    End Function

    ''' <summary>Runs body with the thread's culture set to name, then puts the culture back.</summary>
    Public Sub InCulture(name As String, body As Action)
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
        Try
            body()
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    Public Function Pump(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While Date.Now < deadline
        Return False
    End Function

    ''' <summary>The message column of the log grid, newest first.</summary>
    Public Function Messages(form As frmMain) As List(Of String)
        Dim grid = CType(form.Controls.Find("gMessages", True)(0), DataGridView)
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(1).Value)).ToList()
    End Function

    ''' <summary>Closes the next dialog (message box or input box) over the main form after typing
    ''' answer into it. The returned timer stops once it has answered.</summary>
    Public Function AnswerNextDialog(answer As String, ok As Boolean) As System.Windows.Forms.Timer
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) TypeOf f IsNot frmMain)
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   For Each box In dialog.Controls.OfType(Of TextBox)()
                                       box.Text = answer
                                   Next
                                   dialog.DialogResult = If(ok, DialogResult.OK, DialogResult.Cancel)
                               End Sub
        timer.Start()
        Return timer
    End Function

    Public Function Frame(number As Integer, text As String, last As Boolean) As String
        Dim body = number.ToString() & text & If(last, ETX, ETB)
        Return STX & body & (body.Sum(Function(c) AscW(c)) Mod 256).ToString("X2") & vbCrLf
    End Function

    ''' <summary>The records of one result message: profile on the O record, then (code, result) pairs.</summary>
    Public Function ResultMessage(sampleId As String, profile As String, ParamArray results As String()) As String
        Dim records As New List(Of String) From {"H|\^&|||GeneXpert^ASTM", "P|1", "O|1|" & sampleId & "||^^^" & profile & "|R"}
        For i = 0 To results.Length - 1 Step 2
            records.Add("R|" & (i \ 2 + 1) & "|^^^" & results(i) & "^|" & results(i + 1) & "^|||||F||||")
        Next
        records.Add("L|1|N")
        Return String.Join(vbCr, records) & vbCr
    End Function

    ''' <summary>"OrganismName|Qualifier" of the sample's isolates, by isolate number.</summary>
    Public Function IsolatesOf(sampleId As Double) As List(Of String)
        Dim all = If(Isolate.GetIsolateList(), New Isolate.IsolateCollection())
        Return all.Cast(Of Isolate)().Where(Function(i) i.SampleID = sampleId).OrderBy(Function(i) i.IsolateNumber).
            Select(Function(i) i.OrganismName & "|" & i.Qualifier).ToList()
    End Function

    Public Function CommentOf(sampleId As Double, discipline As String) As String
        Dim observation As New Observation
        Return If(observation.GetObservation(sampleId, discipline), observation.Comment, Nothing)
    End Function
End Module

''' <summary>The test playing the analyser over loopback.</summary>
Friend Class TestAnalyser
    Implements IDisposable
    Public ReadOnly Client As TcpClient

    Public Sub New(port As Integer, Optional localAddress As String = "127.0.0.1")
        Client = New TcpClient(New IPEndPoint(IPAddress.Parse(localAddress), 0))
        Client.Connect(IPAddress.Loopback, port)
    End Sub

    Public Sub New(accepted As TcpClient)
        Client = accepted
    End Sub

    ''' <summary>Sends text and returns what comes back while the form's events are pumped, or Nothing.</summary>
    Public Function Send(text As String, Optional seconds As Double = 5) As String
        Dim bytes = text.Select(Function(c) CByte(AscW(c))).ToArray()
        Client.GetStream().Write(bytes, 0, bytes.Length)
        If Not Pump(Function() Client.Available > 0, seconds) Then Return Nothing
        Dim buffer(Client.Available - 1) As Byte
        Dim count = Client.GetStream().Read(buffer, 0, buffer.Length)
        Return New String(buffer.Take(count).Select(Function(b) ChrW(b)).ToArray())
    End Function

    ''' <summary>ENQ, the message in one frame, EOT, as the analyser sends a short message.</summary>
    Public Sub SendMessage(message As String)
        Assert.Equal(ACK, Send(ENQ))
        Assert.Equal(ACK, Send(Frame(1, message, True), 20))
        Send(EOT, 0.2)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
