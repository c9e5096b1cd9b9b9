Imports System.IO
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs of ../shared/JOBS.md, each on a fresh copy of the template in an empty current folder.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test runs in its own random temporary folder, made the current directory in the
    ''' constructor and deleted with its contents in Dispose.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The test host's folder, which holds MiniLoggerConfiguration.exe and the template under Data.
    ''' </summary>
    Private ReadOnly output As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Texts of the message boxes in the order they appeared, so tests can check them by index.
    ''' </summary>
    Private ReadOnly messages As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks through the message loop, so it still fires while a modal
    ''' message box runs its own loop.
    ''' </summary>
    Private ReadOnly timer As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Tests set this before an action whose question box should get No or Yes.
    ''' </summary>
    Private answer As DialogResult = DialogResult.OK
    Private form As Global.MiniLoggerConfiguration.MiniLoggerConfiguration

    ' Every message box is answered with answer, and its text kept, so that no test waits on one.
    Public Sub New()
        Directory.CreateDirectory(folder)
        ' The form and Rows both find the data file by its bare name in the current directory.
        ' This setting is process-wide, which is why the assembly turns off parallel tests.
        Environment.CurrentDirectory = folder
        AddHandler timer.Tick, Sub()
                                   ' Setting DialogResult closes the box and changes OpenForms, so
                                   ' the loop walks a copy.
                                   For Each box As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                       ' A box already answered may still be open at the next
                                       ' tick, and skipping it keeps its text from being recorded
                                       ' twice.
                                       If TypeOf box Is Global.MiniLoggerConfiguration.MiniLoggerConfiguration OrElse box.DialogResult <> DialogResult.None Then Continue For
                                       ' Mono's message box keeps its text in this field.
                                       messages.Add(CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)))
                                       ' Giving a modal form a DialogResult ends its ShowDialog,
                                       ' which returns answer to the code that opened it.
                                       box.DialogResult = answer
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing AndAlso Not form.IsDisposed Then form.Close()
        timer.Dispose()
        Directory.Delete(folder, True)
    End Sub

    ' Opens the window. In the test host the program's folder holds no template, so the test copies it
    ' where the program looks for its data file; an existing file is kept, as the program keeps it.
    Private Sub Open()
        If form IsNot Nothing Then form.Close()
        ' Reopening keeps the file, so the second window of a test reads what the first one saved.
        If Not File.Exists("MiniLogger_Data.mdb") Then File.Copy(Path.Combine(output, "Data", "MiniLogger_Data.mdb"), "MiniLogger_Data.mdb")
        form = New Global.MiniLoggerConfiguration.MiniLoggerConfiguration
        form.Show()
        ' Opening must raise no box; because messages gathers all boxes of the test, a box shown
        ' earlier also fails here.
        Assert.Empty(messages)
    End Sub

    ' The rows of the data file, each as "name|address|DPT|unit".
    Private Function Rows() As String()
        Dim db As New TB_sql.TB_sql
        ' With an empty path the Data Source is just the file name in the test's folder, and
        ' FailIfMissing makes a missing file an error.
        db.open("", "MiniLogger_Data.mdb", "")
        Dim result As String() = db.getTable("SELECT valName, valAddress, valDPT, valUnit FROM loggerObject").Cast(Of String()).Select(Function(row) String.Join("|", row)).ToArray()
        db.closeSql()
        Return result
    End Function

    ' Selects the data point at index, enters name, address, DPT and unit, and saves them.
    Private Sub Save(ByVal index As Integer, ByVal name As String, ByVal address As String, ByVal main As String, ByVal subType As String, ByVal unit As String)
        ' The node is selected first so that its stored values load before the fields are
        ' overwritten.
        form.Tree_zon.SelectedNode = form.Tree_zon.Nodes(index)
        form.P_0.Text = name
        form.P_1.Text = address
        form.P_2a.SelectedItem = main
        ' The sub type is set after the main type, because choosing a main type refills this list
        ' and selects its first item.
        form.P_2b.SelectedItem = subType
        form.P_3.Text = unit
        form.B_save.PerformClick()
    End Sub

    Private Function TreeNames() As String()
        Return form.Tree_zon.Nodes.Cast(Of TreeNode).Select(Function(node) node.Text).ToArray()
    End Function

    <Fact>
    Public Sub StartCopiesTheTemplateAndKeepsTheWindowOpen()
        ' The real program runs under mono with the empty folder as its working directory.
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(output, "MiniLoggerConfiguration.exe") & """") With {.WorkingDirectory = folder, .UseShellExecute = False})
        Try
            Threading.Thread.Sleep(8000)
            Assert.False(program.HasExited)
            ' The folder must then hold exactly one file, the template copied by the program.
            Assert.Equal({Path.Combine(folder, "MiniLogger_Data.mdb")}, Directory.GetFiles(folder))
        Finally
            program.Kill()
            program.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub StartWithoutTemplateShowsTheErrorAndCloses()
        ' No template was copied, so loading the window fails; the timer answers the error box it
        ' shows.
        form = New Global.MiniLoggerConfiguration.MiniLoggerConfiguration
        form.Show()

        Assert.StartsWith("Error at startup", messages(0))
        Assert.False(form.Visible)
    End Sub

    <Fact>
    Public Sub SelectingADataPointShowsItsSavedValues()
        Open()
        form.B_new.PerformClick()
        Save(0, "Hall", "1/2/3", "9", "004", "lux")

        Open()
        Assert.Equal({"Hall"}, TreeNames())
        ' The parameter box stays disabled until a node is selected.
        Assert.False(form.GB_para.Enabled)
        form.Tree_zon.SelectedNode = form.Tree_zon.Nodes(0)

        Assert.Equal({"Hall", "1/2/3", "9", "004", "lux"}, {form.P_0.Text, form.P_1.Text, form.P_2a.SelectedItem, form.P_2b.SelectedItem, form.P_3.Text})
        Assert.True(form.GB_para.Enabled)
    End Sub

    <Fact>
    Public Sub NewDataAddsNumberedZonesUpToTwenty()
        Open()
        For i As Integer = 1 To 20
            form.B_new.PerformClick()
        Next
        ' New points are numbered from 1, and their rows have an empty address, DPT and unit.
        Assert.Equal({"New zone 1", "New zone 2"}, TreeNames().Take(2))
        Assert.Equal({"New zone 1|||", "New zone 2|||"}, Rows().Take(2))

        form.B_new.PerformClick()

        ' The 21st click shows only this message and adds neither a node nor a row.
        Assert.Equal({"Number of objects is restricted to 20"}, messages)
        Assert.Equal(20, TreeNames().Length)
        Assert.Equal(20, Rows().Length)
    End Sub

    <Fact>
    Public Sub SaveWritesTheValuesAsTypedAndRenamesTheNode()
        Open()
        form.B_new.PerformClick()
        form.B_new.PerformClick()
        ' The apostrophes check that text reaches the file unchanged. The saved DPT joins main and
        ' sub type, so 5 and 001 give 5.001.
        Save(1, "O'Neil's room", "1/1/7", "5", "001", "%")

        Assert.Equal({"New zone 1", "O'Neil's room"}, TreeNames())
        Assert.Equal({"New zone 1|||", "O'Neil's room|1/1/7|5.001|%"}, Rows())

        ' A name that two points share changes only the saved point's row.
        Save(0, "O'Neil's room", "1/1/8", "1", "001", "")
        Save(1, "O'Neil's room", "1/1/9", "5", "001", "%")
        Assert.Equal({"O'Neil's room|1/1/8|1.001|", "O'Neil's room|1/1/9|5.001|%"}, Rows())
    End Sub

    <Fact>
    Public Sub DeleteAsksAndRemovesOnlyOnYes()
        Open()
        ' With no node selected, Delete shows an error box, which is messages(0).
        form.B_delete.PerformClick()
        Assert.StartsWith("Error deleting", messages(0))

        form.B_new.PerformClick()
        form.B_new.PerformClick()
        form.Tree_zon.SelectedNode = form.Tree_zon.Nodes(0)
        answer = DialogResult.No
        ' The question answered No is messages(1), so the Yes question below is messages(2).
        form.B_delete.PerformClick()
        Assert.Equal({"New zone 1", "New zone 2"}, TreeNames())
        Assert.Equal(2, Rows().Length)

        answer = DialogResult.Yes
        form.B_delete.PerformClick()
        Assert.StartsWith("Do you want to delete zone 'New zone 1'?", messages(2))
        Assert.Equal({"New zone 2"}, TreeNames())
        Assert.Equal({"New zone 2|||"}, Rows())

        ' A new point takes a name that no point has, and a shared name deletes only the chosen row.
        form.B_new.PerformClick()
        Assert.Equal({"New zone 2", "New zone 3"}, TreeNames())
        ' Both points are now called New zone 2; after node 0 is deleted, only the row saved with
        ' 1/1/1 remains.
        Save(1, "New zone 2", "1/1/1", "1", "001", "")
        form.Tree_zon.SelectedNode = form.Tree_zon.Nodes(0)
        form.B_delete.PerformClick()
        Assert.Equal({"New zone 2"}, TreeNames())
        Assert.Equal({"New zone 2|1/1/1|1.001|"}, Rows())
    End Sub

    <Fact>
    Public Sub ChoosingAMainTypeListsItsSubTypes()
        Open()
        ' The main types follow the DPT table, which starts with 1, whose first sub type 001 is
        ' selected.
        Assert.Equal("1", form.P_2a.Items(0))
        Assert.Equal("001", form.P_2b.SelectedItem)

        form.P_2a.SelectedItem = "9"

        ' Main type 9 has the subs 1-11 and 20-28, which give 11 plus 9, so 20 entries, each
        ' padded to three digits.
        Assert.Equal({"001", "002", "003", "004", "005", "006", "007", "008", "009", "010", "011", "020", "021", "022", "023", "024", "025", "026", "027", "028"}, form.P_2b.Items.Cast(Of String))
        Assert.Equal(0, form.P_2b.SelectedIndex)
    End Sub

    <Fact>
    Public Sub SvenskaRelabelsTheWindowAndTheNextStart()
        Open()
        Try
            form.C_lang.SelectedItem = "Svenska"
            Assert.Equal({"Datapunkter", "Ny data", "Spara"}, {form.GB_zon.Text, form.B_new.Text, form.B_save.Text})

            ' The new window shows Swedish labels, so the choice outlived the closed window.
            Open()
            Assert.Equal({"Datapunkter", "Ny data", "Spara"}, {form.GB_zon.Text, form.B_new.Text, form.B_save.Text})
        Finally
            ' The language is set back even after a failure, so later tests still see the English
            ' texts they check.
            form.C_lang.SelectedItem = "English"
        End Try
        Assert.Equal("Data points", form.GB_zon.Text)
    End Sub

End Class
