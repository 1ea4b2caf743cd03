' Adds a code snippet to a SQL Server database named SnipPit through a Windows form. On load the
' form reads the server name, an author-mode flag and a password from an ini file. It checks the
' login when authors are typed by hand, fills the language list and, in auto-author mode, makes
' sure an Authors row exists for the Windows user name. On Add, missing author and language rows
' are created, the snippet row is inserted, its ID is looked up by name and author, and each
' space-separated keyword is inserted against that ID. Every query opens its own connection from
' the server, user name and password fields, so the load handler must set those fields before any
' click.
Imports System.Data.SqlClient

Public Class frmSnipPit
    ''' <summary>
    ''' Filled by parsekeywords from index 1 upward, so index 0 stays unused and at most 100
    ''' keywords fit.
    ''' </summary>
    Public keywords(100) As String
    ''' <summary>
    ''' Serves as the SQL Server login ID and, in auto-author mode, as the snippet author; the load
    ''' handler replaces it with typed input when auto-author is off.
    ''' </summary>
    Public myusername As String = Environment.UserName
    ''' <summary>
    ''' Text placed in the code box on load; when it is empty the clipboard text is used instead.
    ''' </summary>
    Public copytext As String = ""
    Public autoauthor As Boolean = True
    Public thedb As String = ""
    ''' <summary>
    ''' Fixed path read by the load handler; it holds three lines: server, author-mode flag,
    ''' password.
    ''' </summary>
    Public inifile As String = "C:\Program Files\SnipPit\SnipPit.ini"
    Public mypwd As String = ""

    ''' <summary>
    ''' Saves the form as a new snippet. The steps run in a fixed order because later inserts refer
    ''' to earlier rows: author and language first, then the snippet, then its keywords keyed by the
    ''' snippet ID. A wrong insert count shows a message and leaves the form open; an exception
    ''' shows the message and closes the form.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim num As Integer
        ' Checked gives -1 and unchecked gives 0; the number is placed directly into the snippet
        ' insert text for the Private column.
        Dim privi As Integer = IIf(chkPrivate.Checked = True, -1, 0)
        Dim str, str1, str2, str3 As String
        Dim conn1, conn2, conn3, conn4 As SqlConnection
        Dim qry2, qry22, qry, qry41, qry23, qry11 As String
        Dim num1 As Integer
        Dim dr2, dr22, dr23 As SqlDataReader
        Dim cmd2, cmd1, cmd3, cmd4 As SqlCommand
        Dim str21, str11, str23, str51 As String
        Dim conn21, conn11, conn51 As SqlConnection
        Dim qry111 As String
        Dim cmd21, cmd11, cmd51 As SqlCommand
        Dim x As Integer

        ' Uppercases name, language and, in manual mode only, author before any lookup, so the
        ' values checked and inserted below match the stored uppercase forms.
        ucasethem()

        ' In auto-author mode the Authors row was already ensured on load, so this check runs only
        ' when the author is typed.
        If autoauthor = False Then
            Try
                'See if author is in database, if not, insert

                qry = "Select Author from Authors where Author=@Author"
                ' Connection string pattern repeated for every query: a SQL Server login with the
                ' user name and ini password, database SnipPit.
                str = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                str += ";initial catalog=""SnipPit"""
                conn1 = New SqlConnection(str)
                cmd1 = New SqlCommand(qry, conn1)
                cmd1.Parameters.AddWithValue("@Author", txtAuthor.Text)
                conn1.Open()
                dr2 = cmd1.ExecuteReader
                ' No row means the author is new; it is inserted on a second connection while the
                ' reader on the first is still open.
                If Not dr2.Read Then
                    qry2 = "Insert into Authors (Author) VALUES (@Author)"
                    str2 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                    str2 += ";initial catalog=""SnipPit"""
                    conn2 = New SqlConnection(str2)
                    cmd2 = New SqlCommand(qry2, conn2)
                    cmd2.Parameters.AddWithValue("@Author", txtAuthor.Text)
                    conn2.Open()
                    num = cmd2.ExecuteNonQuery
                    If num <> 1 Then
                        MsgBox("Error:  Could not add Author record.  Error accessing the database.")
                        conn2.Close()
                        Exit Sub
                    Else
                        conn2.Close()
                    End If
                End If
                dr2.Close()
                conn1.Close()
            Catch ex As Exception
                MsgBox("Error:" & vbCrLf & ex.Message)
                Me.Close()
                Exit Sub
            End Try
        End If

        Try


            'first check to see if language is in the database, if not insert.
            qry22 = "Select Language from Languages where Language =@Language"
            str3 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
            str3 += ";initial catalog=""SnipPit"""
            conn3 = New SqlConnection(str3)
            cmd3 = New SqlCommand(qry22, conn3)
            cmd3.Parameters.AddWithValue("@Language", cmbLang.Text)
            conn3.Open()
            dr22 = cmd3.ExecuteReader
            ' Same check-then-insert pattern as for authors, so a language typed into the combo
            ' box that is not in the table gets added here.
            If Not dr22.Read Then
                qry23 = "Insert into Languages (Language) VALUES (@Language)"
                str51 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                str51 += ";initial catalog=""SnipPit"""
                conn51 = New SqlConnection(str51)
                cmd51 = New SqlCommand(qry23, conn51)
                cmd51.Parameters.AddWithValue("@Language", cmbLang.Text)
                conn51.Open()
                num = cmd51.ExecuteNonQuery
                If num <> 1 Then
                    MsgBox("Error:  Could not add Language record.  Error accessing the database.")
                    conn51.Close()
                    Exit Sub
                Else
                    conn51.Close()
                End If
            End If
            dr22.Close()
            conn3.Close()

            'now that we have the author and language primary keys in the database
            'lets add the snippet
            qry41 = "Insert into Snippets (Name,Author,Language,Private,Description,Notes,Code) VALUES (@Name,@Author,@Language," & privi & ",@Description,@Notes,@Code)"
            ' privi is joined into the statement text while the other values go in as parameters;
            ' the insert must report exactly one affected row to continue.
            str1 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
            str1 += ";initial catalog=""SnipPit"""
            conn4 = New SqlConnection(str1)
            cmd4 = New SqlCommand(qry41, conn4)
            cmd4.Parameters.AddWithValue("@Name", txtName.Text)
            cmd4.Parameters.AddWithValue("@Author", txtAuthor.Text)
            cmd4.Parameters.AddWithValue("@Language", cmbLang.Text)
            cmd4.Parameters.AddWithValue("@Description", txtDescr.Text)
            cmd4.Parameters.AddWithValue("@Notes", txtNotes.Text)
            cmd4.Parameters.AddWithValue("@Code", txtCode.Text)
            conn4.Open()
            num = cmd4.ExecuteNonQuery
            If num <> 1 Then
                MsgBox("Error:  Snippet not added.  Error accessing the database.")
                conn4.Close()
                Exit Sub
            Else
                conn4.Close()
            End If

            'get primary key of snippet (for foreign key in keywords table)
            qry111 = "Select ID from snippets where Name=@Name AND Author=@Author"
            ' The ID is found by name and author, and only the first row the reader returns is
            ' used.
            str21 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
            str21 += ";initial catalog=""SnipPit"""
            conn21 = New SqlConnection(str21)
            cmd21 = New SqlCommand(qry111, conn21)
            cmd21.Parameters.AddWithValue("@Name", txtName.Text)
            cmd21.Parameters.AddWithValue("@Author", txtAuthor.Text)
            conn21.Open()
            dr23 = cmd21.ExecuteReader
            If Not dr23.Read Then
                MsgBox("Error:  Could not locate Snippet, error locating record's ID")
                dr23.Close()
                conn21.Close()
                Exit Sub
            End If

            ' The ID is turned into text and joined into each keyword insert statement below.
            str11 = String.Format("{0}", dr23(0))
            dr23.Close()
            conn21.Close()

            'now that snippet has been added, add each of its keywords to the keywords table
            txtKeywords.Text = txtKeywords.Text.Trim
            ' The trimmed, uppercased text is written back to the box and then split; for example
            ' "sort  list" gives keywords(1)="SORT", keywords(2)="LIST" and num1=2.
            txtKeywords.Text = txtKeywords.Text.ToUpper
            num1 = parsekeywords(txtKeywords.Text)
            ' One insert and one connection per keyword; an empty keyword box gives num1 = 0 and
            ' the loop does nothing. A failure part way leaves the earlier keyword rows in place.
            For x = 1 To num1
                qry11 = "Insert into Keywords (ID,Keyword) VALUES (" & str11 & ",@Keyword)"
                str23 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                str23 += ";initial catalog=""SnipPit"""
                conn11 = New SqlConnection(str23)
                cmd11 = New SqlCommand(qry11, conn11)
                cmd11.Parameters.AddWithValue("@Keyword", keywords(x))
                conn11.Open()
                num = cmd11.ExecuteNonQuery
                If num <> 1 Then
                    MsgBox("Error:  Could not add Keyword record.  Error accessing the database.")
                    conn11.Close()
                    Exit Sub
                Else
                    conn11.Close()
                End If
            Next
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
            Me.Close()
            Exit Sub
        End Try
        ' Reached only when every step above succeeded; the form then closes.
        MsgBox("Your Snippet was successfully added.")
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reads settings, checks the login in manual mode, fills the code box and language list, and
    ''' in auto-author mode ensures the user has an Authors row. Any failure reading settings or
    ''' logging in closes the form.
    ''' </summary>
    Private Sub frmSnipPit_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim str, str2, str4 As String
        Dim conn, conn2, conn21, conn4 As SqlConnection
        Dim qry, qry2, qry21, qry4 As String
        Dim dr, dr21, dr3 As SqlDataReader
        Dim cmd, cmd2, cmd21, cmd4 As SqlCommand
        Dim snipget As frmSnipPit_Get
        Dim num As Integer
        Dim objReader As System.IO.StreamReader = Nothing

        Try
            'The following reads database info from the settings/config file.
            objReader = My.Computer.FileSystem.OpenTextFileReader(inifile)

            thedb = Trim(objReader.ReadLine)
            If thedb = "my_database_server_name[\my_instance_name(if any)]" Then
                MsgBox("You have not modified the 'SnipPit.ini' file in your '%ProgramFiles%\SnipPit' directory.  You must modify this file in order to successfully run SnipPit!")
                MsgBox("SnipPit.ini file layout:" & vbCr & vbCr & "line 1: the name of your SQL Server (and instance if you have one)" & vbCr & "line 2: -1 (for autoauthor mode - recommended) or 0 (for manual author mode)" & vbCr & "line 3: blank/empty or your clear-text password to your SQL Server")
                objReader.Close()
                Me.Close()
                Exit Sub
            End If
            ' VB converts the text to Boolean, so "-1" gives True and "0" gives False. Text it
            ' cannot convert throws and lands in the Catch below, which closes the file.
            autoauthor = objReader.ReadLine
            mypwd = Trim(objReader.ReadLine)
            objReader.Close()
        Catch ex As Exception
            If objReader IsNot Nothing Then objReader.Close()
            MsgBox("Error:" & vbCrLf & ex.Message)
            Me.Close()
            Exit Sub
        End Try

        lblThedb.Text = thedb
        lblThedb.Update()
        If autoauthor = False Then
            ' Manual mode asks for the login ID, which replaces the Windows user name for every
            ' later connection and is shown in the user label.
            myusername = InputBox("You are not using AutoAuthor mode, please enter your SnipPit login ID:", "Author/Login ID")
            myusername = Trim(myusername)
            Try
                ' A trivial query tests the login: bad credentials make Open throw, which closes
                ' the form, while a query that returns no row opens frmSnipPit_Get instead.
                qry21 = "Select 'Hello World'"
                str2 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                str2 += ";initial catalog=""SnipPit"""
                conn21 = New SqlConnection(str2)
                cmd21 = New SqlCommand(qry21, conn21)
                conn21.Open()
                dr21 = cmd21.ExecuteReader
                If Not dr21.Read Then
                    MsgBox("Invalid username, please retry ...")
                    dr21.Close()
                    conn21.Close()
                    snipget = New frmSnipPit_Get
                    Me.Close()
                    snipget.Show()
                    Exit Sub
                End If
                dr21.Close()
                conn21.Close()
            Catch ex As Exception
                MsgBox("Error:" & vbCrLf & ex.Message)
                Me.Close()
                Exit Sub
            End Try
        End If
        lblDB.Text = myusername
        lblDB.Update()
        ' copytext wins over the clipboard; only an empty copytext falls back to clipboard text.
        txtCode.Text = copytext
        If txtCode.Text = "" Then
            txtCode.Text = My.Computer.Clipboard.GetText
        End If
        ' A failure here only shows the message, and the form stays open with an empty language
        ' list.
        Try
            'Add Language(s) to the ComboBox
            qry4 = "Select Language from Languages"
            str4 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
            str4 += ";initial catalog=""SnipPit"""
            conn4 = New SqlConnection(str4)
            cmd4 = New SqlCommand(qry4, conn4)
            conn4.Open()
            dr3 = cmd4.ExecuteReader()
            Do While dr3.Read
                cmbLang.Items.Add(String.Format("{0}", dr3(0)))
            Loop
            dr3.Close()
            conn4.Close()
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try

        'If autoauthoring is enabled, fill the author box with the user name
        'make it same as their SQLServer login ID and make it non-editable
        If autoauthor = True Then
            ' The author box is locked to the login ID, and an empty user name skips the Authors
            ' check.
            txtAuthor.Enabled = False
            txtAuthor.TabStop = False
            txtAuthor.Text = ""
            txtAuthor.Text = myusername
            If txtAuthor.Text <> "" Then
                Try
                    qry = "Select Author from Authors where Author=@Author"
                    str = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                    str += ";initial catalog=""SnipPit"""
                    conn = New SqlConnection(str)
                    cmd = New SqlCommand(qry, conn)
                    cmd.Parameters.AddWithValue("@Author", myusername)
                    conn.Open()
                    dr = cmd.ExecuteReader
                    ' Inserts the login ID as an author when absent, so the snippet insert in the
                    ' Add handler can refer to it.
                    If Not dr.Read Then
                        qry2 = "Insert into Authors (Author) VALUES (@Author)"
                        str2 = "server=" & thedb & ";uid=" & myusername & ";pwd=" & mypwd
                        str2 += ";initial catalog=""SnipPit"""
                        conn2 = New SqlConnection(str2)
                        cmd2 = New SqlCommand(qry2, conn2)
                        cmd2.Parameters.AddWithValue("@Author", myusername)
                        conn2.Open()
                        num = cmd2.ExecuteNonQuery
                        conn2.Close()
                    End If
                    dr.Close()
                    conn.Close()
                Catch ex As Exception
                    MsgBox("Error:" & vbCrLf & ex.Message)
                    Me.Close()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uppercases the fields used as lookup keys; in auto-author mode the author box keeps the
    ''' login ID exactly as it is.
    ''' </summary>
    Private Sub ucasethem()
        txtName.Text = txtName.Text.ToUpper
        cmbLang.Text = cmbLang.Text.ToUpper
        If autoauthor = False Then txtAuthor.Text = txtAuthor.Text.ToUpper
    End Sub

    ''' <summary>
    ''' Rewrites the code box with each single quote doubled, so it's becomes it''s.
    ''' </summary>
    Private Sub parsecode()
        Dim key As String
        Dim x As Integer
        Dim str As String
        key = Chr(39)
        str = ""
        Try
            ' Mid is 1-based, so x runs from 1 to the text length.
            For x = 1 To txtCode.Text.Length
                str += Mid(txtCode.Text, x, 1)
                If Mid(txtCode.Text, x, 1) = key Then str += key
            Next
            txtCode.Text = str
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form without saving.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Replaces the code box with the current clipboard text.
    ''' </summary>
    Private Sub btnClip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClip.Click
        txtCode.Text = My.Computer.Clipboard.GetText
    End Sub

    ''' <summary>
    ''' Splits on spaces into keywords(1..n) and returns n. Trace "A B C": A is taken before the
    ''' loop; each pass cuts past a space and stores the next word only if another space follows it
    ''' (B); the remaining C is added after the loop, giving 3. Runs of spaces add no empty entries,
    ''' because a word is stored only when its space index is above 0.
    ''' </summary>
    Private Function parsekeywords(ByVal mystring As String) As Integer
        Dim spc As String = Chr(32)
        Dim x As Integer
        Dim string1 As String = ""
        x = 0
        string1 = Trim(mystring)

        Try
            ' IndexOf is 0-based and Mid is 1-based, so Mid(s, 1, IndexOf) is exactly the text
            ' before the first space.
            If string1.IndexOf(spc) > 0 Then
                x += 1
                keywords(x) = Mid(string1, 1, string1.IndexOf(spc))
            End If
            While string1.IndexOf(spc) >= 0
                ' IndexOf + 1 is the space's 1-based position, so IndexOf + 2 starts just after
                ' it.
                string1 = Mid(string1, string1.IndexOf(spc) + 2, string1.Length)
                If string1.IndexOf(spc) > 0 Then
                    x += 1
                    keywords(x) = Mid(string1, 1, string1.IndexOf(spc))
                End If
            End While
            ' The last word has no trailing space, so it is added here, and an empty input returns
            ' 0. More than 100 words index past the array, which lands in the Catch and closes the
            ' form.
            If mystring.Length > 0 Then
                x += 1
                keywords(x) = Mid(string1, 1, string1.Length)
            End If
        Catch ex As Exception
            MsgBox("Error:" & vbCrLf & ex.Message)
            Me.Close()
        End Try

        Return x
    End Function

End Class
