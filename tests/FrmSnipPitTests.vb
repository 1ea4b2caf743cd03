Imports System.IO
Imports System.Windows.Forms
Imports SnipPit_DT
Imports Xunit

Public Class FrmSnipPitTests
    Private Const Added As String = "Your Snippet was successfully added."

    Private Shared Function Find(form As Form, name As String) As Control
        Return form.Controls.Find(name, True).Single()
    End Function

    Private Shared Sub Click(form As Form, name As String)
        CType(Find(form, name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub SettingsThatCannotBeUsedShowWhyAndCloseTheForm()
        Dim ini = Path.GetTempFileName()
        File.WriteAllLines(ini, {"my_database_server_name[\my_instance_name(if any)]", "-1", ""})
        Using dialogs As New Dialogs()
            Dim form As New frmSnipPit With {.inifile = ini}
            form.Show()
            Assert.Equal(2, dialogs.Messages.Count)
            Assert.StartsWith("You have not modified the 'SnipPit.ini' file", dialogs.Messages(0))
            Assert.Contains("line 2: -1 (for autoauthor mode - recommended) or 0 (for manual author mode)", dialogs.Messages(1))
            Assert.True(form.IsDisposed)
        End Using

        File.Delete(ini)
        Using dialogs As New Dialogs()
            Dim form As New frmSnipPit With {.inifile = ini}
            form.Show()
            Assert.StartsWith("Error:" & vbCrLf, dialogs.Messages.Single())
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub AutoAuthorModeAddsTheLoginAsAuthorAndTheSnippetWithItsKeywords()
        Using server As New StandIn(Environment.UserName), dialogs As New Dialogs()
            server.Rows("Insert into Languages (Language) VALUES (@p0)", "PYTHON")
            Dim form As New frmSnipPit With {.inifile = server.Settings("-1")}
            form.Show()
            Assert.Equal("127.0.0.1," & server.Port, Find(form, "lblThedb").Text)
            Assert.Equal(Environment.UserName, Find(form, "lblDB").Text)
            Assert.Equal({"PYTHON"}, CType(Find(form, "cmbLang"), ComboBox).Items.Cast(Of String)())
            Assert.False(Find(form, "txtAuthor").Enabled)
            Assert.Equal(Environment.UserName, Find(form, "txtAuthor").Text)
            Assert.Single(server.Rows("Select Author from Authors where Author=@p0", Environment.UserName))

            Find(form, "txtName").Text = "loop demo"
            Find(form, "cmbLang").Text = "vb"
            CType(Find(form, "chkPrivate"), CheckBox).Checked = True
            Find(form, "txtDescr").Text = "Walks a list"
            Find(form, "txtNotes").Text = "Needs a list"
            Dim code = "For Each x In xs" & vbCrLf & String.Concat(Enumerable.Repeat("    Console.WriteLine(x)" & vbCrLf, 200)) & "Next"
            Find(form, "txtCode").Text = code
            Find(form, "txtKeywords").Text = "for  each loop"
            Click(form, "btnAdd")

            Assert.Equal({Added}, dialogs.Messages)
            Assert.True(form.IsDisposed)
            Dim snippet = server.Rows("Select Name, Language, Private, Description, Notes, Code from Snippets where Author=@p0", Environment.UserName).Single()
            Assert.Equal(New Object() {"LOOP DEMO", "VB", -1L, "Walks a list", "Needs a list", code}, snippet)
            Assert.Equal({"EACH", "FOR", "LOOP"}, server.Rows("Select Keyword from Keywords where ID in (Select ID from Snippets where Name=@p0) order by Keyword", "LOOP DEMO").Select(Function(r) r(0)))
        End Using
    End Sub

    <Fact>
    Public Sub ManualModeAddsTheTypedAuthorAndLanguageUpperCasedWithoutKeywords()
        Using server As New StandIn(Environment.UserName, "alice"), dialogs As New Dialogs("alice")
            Dim form As New frmSnipPit With {.inifile = server.Settings("0")}
            form.Show()
            Assert.Equal({"You are not using AutoAuthor mode, please enter your SnipPit login ID:"}, dialogs.Messages)
            Assert.Equal("alice", Find(form, "lblDB").Text)
            Assert.True(Find(form, "txtAuthor").Enabled)

            Find(form, "txtName").Text = "hello"
            Find(form, "txtAuthor").Text = "bob"
            Find(form, "cmbLang").Text = "cobol"
            Click(form, "btnAdd")

            Assert.Equal(Added, dialogs.Messages.Last())
            Assert.Equal({"BOB"}, server.Rows("Select Author from Authors").Select(Function(r) r(0)))
            Assert.Equal({"COBOL"}, server.Rows("Select Language from Languages").Select(Function(r) r(0)))
            Assert.Equal("BOB", server.Rows("Select Author from Snippets where Name=@p0", "HELLO").Single()(0))
            Assert.Empty(server.Rows("Select Keyword from Keywords"))
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedLoginShowsTheServersErrorAndStoresNothing()
        Using server As New StandIn(Environment.UserName), dialogs As New Dialogs("mallory")
            Dim form As New frmSnipPit With {.inifile = server.Settings("0")}
            form.Show()
            Assert.Equal(2, dialogs.Messages.Count)
            Assert.StartsWith("Error:" & vbCrLf & "Login failed for user 'mallory'.", dialogs.Messages(1))
            Assert.True(form.IsDisposed)
            Assert.Empty(server.Rows("Select Author from Authors"))
            Assert.Empty(server.Rows("Select ID from Snippets"))
        End Using
    End Sub

    <Fact>
    Public Sub TheCodeBoxTakesTheGivenTextOrTheClipboard()
        Using server As New StandIn(Environment.UserName), dialogs As New Dialogs()
            Clipboard.SetText("from the clipboard")
            Dim given As New frmSnipPit With {.inifile = server.Settings("-1"), .copytext = "handed in"}
            given.Show()
            Assert.Equal("handed in", Find(given, "txtCode").Text)
            given.Close()

            Dim form As New frmSnipPit With {.inifile = server.Settings("-1")}
            form.Show()
            Assert.Equal("from the clipboard", Find(form, "txtCode").Text)
            Clipboard.SetText("grabbed")
            Click(form, "btnClip")
            Assert.Equal("grabbed", Find(form, "txtCode").Text)
            Click(form, "Button1")
            Assert.True(form.IsDisposed)
            Assert.Empty(dialogs.Messages)
        End Using
    End Sub
End Class
