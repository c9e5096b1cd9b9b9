' Keeps a list of logger points, each a four-string array of name, address, DPT and unit, in step
' across the loggerObject table of an Access database, the in-memory loggers list and the Tree_zon
' tree. On load it copies a template database into the shared data folder when none is there,
' opens the connection, reads every row into both lists and fills the DPT pickers. Position i in
' loggers is always tree node i, and view_ID holds the selected position used by save and delete.
' Rows are found by matching all four stored values, so each entry in loggers must equal its row
' until the SQL statement has run.
Imports System.IO

Public Class MiniLoggerConfiguration

    Private appPath As String, dataPath As String
    ''' <summary>
    ''' Each item is a String array in column order (name, address, DPT, unit), added and removed
    ''' together with its tree node.
    ''' </summary>
    Private loggers As ArrayList

    ''' <summary>
    ''' Checked only in B_new_Click; rows read at startup are not limited.
    ''' </summary>
    Private maxObjects As Integer = 20
    ''' <summary>
    ''' Set by Tree_zon_AfterSelect; save and delete use it to find the entry in loggers.
    ''' </summary>
    Private view_ID As Integer

    Private dpt As DPT_info.DPT_info.DPT_conversion

    Private sql As TB_sql.TB_sql
    ''' <summary>
    ''' Becomes True only after sql.open returns, so closeApp skips closing a connection that never
    ''' opened.
    ''' </summary>
    Private sqlOpen As Boolean = False

    Private Sub MiniLoggerConfiguration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        appPath = Application.StartupPath
        dataPath = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData

        ' Cuts after the last backslash, dropping the final folder, then removes " Configuration":
        ' "C:\Data\MiniLogger Configuration\1.0" becomes "C:\Data\MiniLogger\". The trailing
        ' backslash lets file names be appended directly.
        dataPath = dataPath.Substring(0, dataPath.LastIndexOf("\") + 1).Replace(" Configuration", "")

        ' Runs before openSQL because the database file has to exist in dataPath before it can be
        ' opened.
        checkData()

        L_info.Text = "Version " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.MinorRevision

        C_lang.SelectedItem = My.Settings.CurrentLang

        Try
            loggers = New ArrayList

            ' English is skipped here, so the controls keep the text they already have.
            If My.Settings.CurrentLang <> "English" Then setLang(My.Settings.CurrentLang)
            openSQL()
            readLoggers()

            ' dpt must exist before P_2a gets a selection, because that fires
            ' P_2a_SelectedIndexChanged, which calls dpt.
            dpt = New DPT_info.DPT_info.DPT_conversion
            Me.P_2a.Items.AddRange(dpt.getDPTMainNames(""))
            ' This selection refills P_2b through its change handler, so P_2b has items before its
            ' index is set.
            P_2a.SelectedIndex = 0
            P_2b.SelectedIndex = 0

        Catch ex As Exception
            MsgBox("Error at startup" & vbCrLf & "Application will exit" & vbCrLf & "Message: " & ex.Message)

            Me.Close()
        End Try

    End Sub

    Private Sub checkData()
        Try
            Dim fi As New FileInfo(dataPath & "MiniLogger_Data.mdb")

            If Not fi.Exists Then
                My.Computer.FileSystem.CopyFile(appPath & "\Data\MiniLogger_Data.mdb", dataPath & "MiniLogger_Data.mdb", False)
            End If

        Catch ex As Exception
            MsgBox("Error at startup" & vbCrLf & "Application will exit" & vbCrLf & "Message: " & ex.Message)

            Me.Close()
        End Try
    End Sub

    Private Sub openSQL()
        Try
            sql = New TB_sql.TB_sql
            sql.open(dataPath, "MiniLogger_Data.mdb", "")

            sqlOpen = True

        Catch ex As Exception
            ' The original exception's message is not passed on; the Load handler shows only this
            ' fixed text.
            Throw New Exception("|x| Error opening SQL connection (e1003)")
        End Try
    End Sub

    Private Sub readLoggers()
        Dim res As ArrayList

        Try
            res = sql.getTable("SELECT valName, valAddress, valDPT, valUnit FROM loggerObject")

            For i As Integer = 0 To res.Count - 1
                ' Each row is handed on as the four-value array addLogger expects.
                addLogger(res(i))
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Sub addLogger(ByVal config() As String)
        Try
            loggers.Add(config)
            ' The first value becomes the node text; appending to both lists keeps their positions
            ' equal.
            Me.Tree_zon.Nodes.Add(config(0))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Private Sub Tree_zon_AfterSelect(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles Tree_zon.AfterSelect
        Try
            ' Valid as an index into loggers because nodes and entries are appended and removed
            ' together.
            view_ID = Tree_zon.SelectedNode.Index

            ' Any error here is swallowed, so GB_para stays as it was.
            setLogger(loggers(view_ID))
            GB_para.Enabled = True

        Catch ex As Exception
        End Try
    End Sub

    Private Sub B_new_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_new.Click
        Dim config() As String
        Dim id As Integer

        Try
            ' With 20 nodes and maxObjects at 20 the new point is refused.
            If Tree_zon.Nodes.Count < maxObjects Then
                id = Tree_zon.Nodes.Count + 1

                ' With 3 nodes the new name is "New zone 4", or the next number that no node's name
                ' uses yet; the same name is used for the tree text.
                Do While Tree_zon.Nodes.Cast(Of TreeNode)().Any(Function(node) node.Text = "New zone " & id)
                    id += 1
                Loop
                config = New String() {"New zone " & id, "", "", ""}

                ' The row is inserted first, so if the insert throws, neither list is changed.
                sql.addRow("INSERT INTO loggerObject (valName, valAddress, valDPT, valUnit) VALUES ('" & sqlText(config(0)) & "', '" & sqlText(config(1)) & "', '" & sqlText(config(2)) & "', '" & sqlText(config(3)) & "')")
                loggers.Add(config)

                Tree_zon.Nodes.Add(config(0))

            Else
                MsgBox("Number of objects is restricted to " & maxObjects)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub B_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_delete.Click
        Dim res As Windows.Forms.DialogResult

        Try
            res = MsgBox("Do you want to delete zone '" & Tree_zon.SelectedNode.Text & "'?" & vbCrLf & "This can not be undone.", MsgBoxStyle.YesNo, "Confirm delete")

            If res = Windows.Forms.DialogResult.Yes Then
                ' view_ID and SelectedNode.Index point at the same entry after a selection; every
                ' row equal in all four values is deleted.
                sql.deleteRow("DELETE FROM loggerObject" & sqlWhere(loggers(view_ID)))

                loggers.RemoveAt(Tree_zon.SelectedNode.Index)
                Tree_zon.Nodes.Remove(Tree_zon.SelectedNode)
            End If

        Catch ex As Exception
            MsgBox("Error deleting" & vbCrLf & "Message: " & ex.Message)
        End Try
    End Sub

    Private Sub B_save_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_save.Click
        Dim config() As String

        Try
            ' The DPT is stored as "main.sub" built from the two pickers, which setLogger later
            ' splits again.
            config = New String() {P_0.Text, P_1.Text, P_2a.SelectedItem & "." & P_2b.SelectedItem, P_3.Text}

            ' The row is matched on the values still kept in loggers, so this must run before they
            ' are replaced below.
            sql.updateRow("UPDATE loggerObject SET valName = '" & sqlText(config(0)) & "', valAddress = '" & sqlText(config(1)) & "', valDPT = '" & sqlText(config(2)) & "', valUnit = '" & sqlText(config(3)) & "'" & sqlWhere(loggers(view_ID)))
            loggers(view_ID) = config

            ' Only the tree text changes; the node keeps its position, so view_ID still matches.
            Tree_zon.Nodes(view_ID).Text = P_0.Text

        Catch ex As Exception
            MsgBox("Error saving" & vbCrLf & "Message: " & ex.Message)
        End Try
    End Sub

    Private Sub closeApp(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            If sqlOpen Then sql.closeSql()

        Catch ex As Exception
            MsgBox("Error at closing SQL" & vbCrLf & "Message: " & ex.Message)
        End Try
    End Sub

    Private Sub C_lang_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles C_lang.SelectedIndexChanged
        Dim lang As String = C_lang.SelectedItem

        If lang <> My.Settings.CurrentLang Then
            setLang(lang)
        End If
    End Sub

    Private Sub P_2a_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles P_2a.SelectedIndexChanged
        P_2b.Items.Clear()
        ' Lists the sub names of the chosen main DPT and selects the first one.
        Me.P_2b.Items.AddRange(dpt.getDPTSubNames(P_2a.SelectedItem, ""))
        P_2b.SelectedIndex = 0
    End Sub

#Region "Subs"

    Private Sub setLogger(ByVal config() As String)

        P_0.Text = config(0)
        P_1.Text = config(1)

        If config(2) = "" Then
            P_2a.SelectedIndex = 0
            P_2b.SelectedIndex = 0
        Else
            ' Setting P_2a first refills P_2b through its change handler, so the sub name is
            ' looked up among the right items. A part not in the list gives IndexOf -1, which
            ' leaves that picker with no selection.
            Dim dptParts() As String = config(2).Split(".")
            P_2a.SelectedIndex = Me.P_2a.Items.IndexOf(dptParts(0))
            P_2b.SelectedIndex = Me.P_2b.Items.IndexOf(dptParts(1))
        End If

        P_3.Text = config(3)
    End Sub

    Private Sub setLang(ByVal lang As String)
        Dim words As String()

        Select Case lang
            Case "Svenska"
                ' The list must hold at least ten ";"-separated words, since indexes 0 to 9 are
                ' read below.
                words = My.Settings.LangArr_Svenska.Split(";")
            Case "Deutch"
                words = My.Settings.LangArr_Deutsch.Split(";")
            ' Any other name, "English" included, uses the English words.
            Case Else
                words = My.Settings.LangArr_English.Split(";")
        End Select

        L_from.Text = words(0) & " MiniLogger"
        GB_zon.Text = words(1)
        GB_para.Text = words(2)
        B_new.Text = words(3)
        B_delete.Text = words(4)
        B_save.Text = words(5)

        Label2.Text = words(6)
        Label3.Text = words(7)
        Label4.Text = words(8)

        Label6.Text = words(9)

        Select Case lang
            Case "Svenska"
                Label1.Text = My.Settings.Desc_Svenska
            Case "Deutch"
                Label1.Text = My.Settings.Desc_Deutch
            Case Else
                Label1.Text = My.Settings.Desc_English
        End Select

        ' Saved so the Load handler applies the same language at the next start.
        My.Settings.CurrentLang = lang
        My.Settings.Save()
    End Sub

    Private Function sqlText(ByVal value As String) As String
        ' Nothing is returned as it is; the string concatenation around it treats it as empty.
        If value Is Nothing Then Return value
        ' Doubles each single quote so the value stays inside its SQL literal: O'Neil becomes
        ' O''Neil.
        Return value.Replace("'", "''")
    End Function

    ' Matches a point's row on all four of its stored values, so that a point whose name another
    ' point shares is told apart by the rest.
    Private Function sqlWhere(ByVal config() As String) As String
        ' The values come from loggers, so they match the row only while loggers still holds what
        ' was last written.
        Return " WHERE valName = '" & sqlText(config(0)) & "' AND valAddress = '" & sqlText(config(1)) & "' AND valDPT = '" & sqlText(config(2)) & "' AND valUnit = '" & sqlText(config(3)) & "'"
    End Function

#End Region

End Class
