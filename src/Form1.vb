' Keeps a music listening log in one window, where each record is an XML file of twelve fields
' stored in a folder named C:/ plus the title label's text. Form1_Load creates and places every
' control, then check_key decides whether the app may run. If it may, ListFiles fills the side
' panel with one button per file in that folder. Save, Delete and Attach build a shared file-name
' prefix from the three required fields, write or remove files, then call ListFiles again so the
' panel matches the folder. Clicking a button loads a record or opens an attachment, and printing,
' exporting and email go out through OpenTarget. The label texts double as XML element names, so
' saving, loading, printing and exporting all depend on them staying the same.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions


''' <summary>
''' The controls are fields so that every handler can read the boxes and captions directly; all of
''' their texts, sizes and positions are set in Form1_Load.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Starts True so that Form1_Load still lists the files during the trial window, where
    ''' check_key never assigns it; check_key sets it False only when it rejects a key.
    ''' </summary>
    Dim valid_key As Boolean = True
    ''' <summary>
    ''' Its Text is more than a caption. Every handler builds the storage folder as C:/ plus this
    ''' text, and Save writes it, with spaces turned to underscores, as the root element name of
    ''' each record.
    ''' </summary>
    Dim LabelApp As New Label
    ''' <summary>
    ''' Each LabelN pairs with TextBoxN for N from 4 to 15. The label's text with spaces replaced by
    ''' underscores is the XML element name the field is saved under and looked up by. The plain
    ''' text heads the field in print, export and email output.
    ''' </summary>
    Dim Label4 As New Label
    Dim TextBox4 As New TextBox
    ''' <summary>
    ''' The LabelReqN stars mark artist, song and album, the three fields that Save and Attach
    ''' insist on, because those three make up every record and attachment file name.
    ''' </summary>
    Dim LabelReq4 As New Label
    Dim Label5 As New Label
    Dim TextBox5 As New TextBox
    Dim LabelReq5 As New Label
    Dim Label6 As New Label
    Dim TextBox6 As New TextBox
    Dim LabelReq6 As New Label
    Dim Label7 As New Label
    Dim TextBox7 As New TextBox
    Dim Label8 As New Label
    Dim TextBox8 As New TextBox
    Dim Label9 As New Label
    Dim TextBox9 As New TextBox
    Dim Label10 As New Label
    Dim TextBox10 As New TextBox
    Dim Label11 As New Label
    Dim TextBox11 As New TextBox
    Dim Label12 As New Label
    Dim TextBox12 As New TextBox
    Dim Label13 As New Label
    Dim TextBox13 As New TextBox
    Dim Label14 As New Label
    Dim TextBox14 As New TextBox
    Dim Label15 As New Label
    Dim TextBox15 As New TextBox
    ''' <summary>
    ''' Shows the required-field message from Save or Attach; Reset, Delete and Attach clear it
    ''' first.
    ''' </summary>
    Dim LabelErr As New Label
    Dim labelH As New Label
    Dim labelcopy As New Label
    Dim linkl As New LinkLabel

    ''' <summary>
    ''' Holds one button per file in the storage folder; ListFiles empties and refills it after
    ''' every change to the folder.
    ''' </summary>
    Dim panel1 As New FlowLayoutPanel


    ''' <summary>
    ''' Builds the whole form and runs the key check last, because check_key and ListFiles both
    ''' derive the folder path from LabelApp.Text, which must already be set by then.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This is the size the window returns to when it is restored from the maximized state set
        ' next.
        Me.Size = New Size(1000, 800)
        WindowState = FormWindowState.Maximized
        Me.Text = "Music Listening Tracker"

        Dim mainMenuMain As New MainMenu
        Dim mnuFile As MenuItem = New MenuItem("File")
        ' All four items share MenuClick, which tells them apart by caption, so a caption changed
        ' here must be changed in its Case as well, ampersands included.
        mnuFile.MenuItems.Add("&Print Current Record", New EventHandler(AddressOf MenuClick))
        mnuFile.MenuItems.Add("Print All &Data", New EventHandler(AddressOf MenuClick))
        mnuFile.MenuItems.Add("&Export All Data", New EventHandler(AddressOf MenuClick))
        mnuFile.MenuItems.Add("E&xit", New EventHandler(AddressOf MenuClick))
        mainMenuMain.MenuItems.Add(mnuFile)
        Menu = mainMenuMain

        LabelApp.Text = "Music Listening Tracker"
        LabelApp.Size = New Size(400, 20)
        LabelApp.Location = New Point(25, 10)
        LabelApp.Font = New Font("Arial", 12, FontStyle.Bold)
        Me.Controls.Add(LabelApp)

        ' Rows are 30 pixels apart starting at y 60, with the caption at x 25 and the box at x
        ' 250; the red star sits just left of the caption at x 15.
        Label4.Text = "Artist Name"
        LabelReq4.Text = "* "
        LabelReq4.Size = New Size(10, 20)
        LabelReq4.ForeColor = Color.Red
        LabelReq4.Location = New Point(15, 60)
        Me.Controls.Add(LabelReq4)
        Label4.Size = New Size(200, 20)
        Label4.Location = New Point(25, 60)
        TextBox4.Size = New Size(400, 20)
        TextBox4.Location = New Point(250, 60)
        Me.Controls.Add(Label4)
        Me.Controls.Add(TextBox4)

        Label5.Text = "Song Name"
        LabelReq5.Text = "* "
        LabelReq5.Size = New Size(10, 20)
        LabelReq5.ForeColor = Color.Red
        LabelReq5.Location = New Point(15, 90)
        Me.Controls.Add(LabelReq5)
        Label5.Size = New Size(200, 20)
        Label5.Location = New Point(25, 90)
        TextBox5.Size = New Size(400, 20)
        TextBox5.Location = New Point(250, 90)
        Me.Controls.Add(Label5)
        Me.Controls.Add(TextBox5)

        Label6.Text = "Album"
        LabelReq6.Text = "* "
        LabelReq6.Size = New Size(10, 20)
        LabelReq6.ForeColor = Color.Red
        LabelReq6.Location = New Point(15, 120)
        Me.Controls.Add(LabelReq6)
        Label6.Size = New Size(200, 20)
        Label6.Location = New Point(25, 120)
        TextBox6.Size = New Size(400, 20)
        TextBox6.Location = New Point(250, 120)
        Me.Controls.Add(Label6)
        Me.Controls.Add(TextBox6)

        ' Fields from here on carry no star, and Save accepts them empty.
        Label7.Text = "Recommend to friends"
        Label7.Size = New Size(200, 20)
        Label7.Location = New Point(25, 150)
        TextBox7.Size = New Size(400, 20)
        TextBox7.Location = New Point(250, 150)
        Me.Controls.Add(Label7)
        Me.Controls.Add(TextBox7)

        Label8.Text = "Type of Music"
        Label8.Size = New Size(200, 20)
        Label8.Location = New Point(25, 180)
        TextBox8.Size = New Size(400, 20)
        TextBox8.Location = New Point(250, 180)
        Me.Controls.Add(Label8)
        Me.Controls.Add(TextBox8)

        Label9.Text = "Date first heard"
        Label9.Size = New Size(200, 20)
        Label9.Location = New Point(25, 210)
        TextBox9.Size = New Size(400, 20)
        TextBox9.Location = New Point(250, 210)
        Me.Controls.Add(Label9)
        Me.Controls.Add(TextBox9)

        Label10.Text = "Recommended By"
        Label10.Size = New Size(200, 20)
        Label10.Location = New Point(25, 240)
        TextBox10.Size = New Size(400, 20)
        TextBox10.Location = New Point(250, 240)
        Me.Controls.Add(Label10)
        Me.Controls.Add(TextBox10)

        Label11.Text = "My rating"
        Label11.Size = New Size(200, 20)
        Label11.Location = New Point(25, 270)
        TextBox11.Size = New Size(400, 20)
        TextBox11.Location = New Point(250, 270)
        Me.Controls.Add(Label11)
        Me.Controls.Add(TextBox11)

        Label12.Text = "Select to play in event or party"
        Label12.Size = New Size(200, 20)
        Label12.Location = New Point(25, 300)
        TextBox12.Size = New Size(400, 20)
        TextBox12.Location = New Point(250, 300)
        Me.Controls.Add(Label12)
        Me.Controls.Add(TextBox12)

        Label13.Text = "Event name"
        Label13.Size = New Size(200, 20)
        Label13.Location = New Point(25, 330)
        TextBox13.Size = New Size(400, 20)
        TextBox13.Location = New Point(250, 330)
        Me.Controls.Add(Label13)
        Me.Controls.Add(TextBox13)

        Label14.Text = "Memorable lyrics"
        Label14.Size = New Size(200, 20)
        Label14.Location = New Point(25, 360)
        TextBox14.Size = New Size(400, 20)
        TextBox14.Location = New Point(250, 360)
        ' The later Size assignment replaces the 20-pixel height set above. The 60-pixel multiline
        ' box pushes the next row down to 430 instead of the usual 390.
        TextBox14.Multiline = True
        TextBox14.Size = New Size(400, 60)
        TextBox14.ScrollBars = ScrollBars.Vertical
        Me.Controls.Add(Label14)
        Me.Controls.Add(TextBox14)

        Label15.Text = "Comments"
        Label15.Size = New Size(200, 20)
        Label15.Location = New Point(25, 430)
        TextBox15.Size = New Size(400, 20)
        TextBox15.Location = New Point(250, 430)
        TextBox15.Multiline = True
        TextBox15.Size = New Size(400, 60)
        TextBox15.ScrollBars = ScrollBars.Vertical
        Me.Controls.Add(Label15)
        Me.Controls.Add(TextBox15)

        LabelErr.Size = New Size(600, 20)
        LabelErr.ForeColor = Color.Red
        LabelErr.Location = New Point(15, 500)
        Me.Controls.Add(LabelErr)

        ' The buttons are locals, so nothing else in the class can reach them; only the handlers
        ' attached below tie them to the class.
        Dim ButtonSubmit As New Button
        ButtonSubmit.Text = "Save"
        ButtonSubmit.Size = New Size(70, 30)
        ButtonSubmit.Location = New Point(25, 530)
        Me.Controls.Add(ButtonSubmit)
        AddHandler ButtonSubmit.Click, AddressOf Me.ButtonSubmit_Click
        Dim ButtonReset As New Button
        ButtonReset.Text = "Reset"
        ButtonReset.Size = New Size(70, 30)
        ButtonReset.Location = New Point(100, 530)
        Me.Controls.Add(ButtonReset)
        AddHandler ButtonReset.Click, AddressOf Me.ButtonReset_Click
        Dim ButtonDelete As New Button
        ButtonDelete.Text = "Delete Current Record"
        ButtonDelete.Size = New Size(150, 30)
        ButtonDelete.Location = New Point(175, 530)
        Me.Controls.Add(ButtonDelete)
        AddHandler ButtonDelete.Click, AddressOf Me.ButtonDelete_Click
        Dim ButtonAttach As New Button
        ButtonAttach.Text = "Attach a file to Current Record"
        ButtonAttach.Size = New Size(200, 30)
        ButtonAttach.Location = New Point(330, 530)
        Me.Controls.Add(ButtonAttach)
        AddHandler ButtonAttach.Click, AddressOf Me.ButtonAttach_Click
        Dim ButtonEmail As New Button
        ButtonEmail.Text = "Email Current Record"
        ButtonEmail.Size = New Size(150, 30)
        ButtonEmail.Location = New Point(25, 560)
        Me.Controls.Add(ButtonEmail)
        AddHandler ButtonEmail.Click, AddressOf Me.ButtonEmail_Click

        labelH.Text = "Saved Information List (Click below to load)"
        labelH.Size = New Size(400, 20)
        labelH.Location = New Point(650, 20)
        labelH.Font = New Font("Arial", 10, FontStyle.Bold)
        Me.Controls.Add(labelH)
        Dim labelHline As New Label
        labelHline.Text = "(attachments are shown in blue)"
        labelHline.Size = New Size(400, 20)
        labelHline.Location = New Point(650, 40)
        labelHline.Font = New Font("Arial", 8)
        Me.Controls.Add(labelHline)

        'Set up FlowLayoutPanel 
        panel1.Size = New Size(350, 600)
        ' AutoScroll with a top-down flow stacks the file buttons in a single column and shows a
        ' scroll bar once they pass the 600-pixel height.
        panel1.Location = New Point(650, 60)
        panel1.BorderStyle = BorderStyle.Fixed3D
        panel1.BackColor = Color.Khaki
        panel1.AutoScroll = True
        panel1.FlowDirection = FlowDirection.TopDown
        Me.Controls.Add(panel1)

        labelcopy.Text = "© 2008 EvraNo LLC, All Rights Reserved."
        labelcopy.Size = New Size(400, 20)
        labelcopy.Location = New Point(25, 620)
        labelcopy.Font = New Font("Arial", 8)
        Me.Controls.Add(labelcopy)

        linkl.Text = "www.EvraNo.example"
        linkl.Size = New Size(200, 20)
        linkl.Location = New Point(25, 640)
        linkl.Font = New Font("Arial", 8)
        Me.Controls.Add(linkl)
        ' The click goes through OpenTarget, the same route used to open files.
        AddHandler Me.linkl.Click, AddressOf Me.Linkl_Click

        ' check_key creates the storage folder if it is missing, and ListFiles lists nothing
        ' unless that folder exists.
        Call check_key()

        If valid_key = True Then
            Call ListFiles(sender, e)
        Else
            ' A rejected key ends the application here, before any files are listed.
            Application.Exit()
        End If

    End Sub

    ''' <summary>
    ''' Gates use on the age of the storage folder. For 30 days from the folder's creation nothing
    ''' is asked. After that, a key is read from key/key.txt under the folder, or asked for when
    ''' that file is absent, and valid_key records the outcome. A key accepted from the prompt is
    ''' saved, so later starts read it instead of asking, and a saved key is checked again on every
    ''' start.
    ''' </summary>
    Private Sub check_key()

        Dim sPath As String
        sPath = "C:/" + LabelApp.Text

        Dim DirectoryExists As Boolean = System.IO.Directory.Exists(sPath)
        ' Create directory if it doesnt exist
        If Not DirectoryExists Then
            System.IO.Directory.CreateDirectory(sPath)
        End If

        ' The trial is measured from the folder's creation time, which the step above sets on
        ' first run.
        Dim creation As DateTime = System.IO.Directory.GetCreationTime(sPath)
        ' DateDiff with "d" counts day boundaries between the two times. Within that window
        ' valid_key keeps its initial True.
        If DateDiff("d", creation, Now()) > 30 Then

            Dim key As String
            If System.IO.File.Exists(sPath + "/key/key.txt") Then
                Dim fs1 As New FileStream(sPath & "/key/key.txt", FileMode.Open, FileAccess.Read)
                Dim w As New StreamReader(fs1)
                w.BaseStream.Seek(0, SeekOrigin.Begin)
                ' Only the first line of the file is taken as the key.
                key = w.ReadLine()
                w.Close()
                fs1.Close()
            Else
                key = InputBox("Your trial period is over, Please Enter a valid key obtained from www.EvraNo.example", "", "", -1, -1)
            End If

            ' A key must be exactly 11 characters that IsNumeric accepts; its first five and last
            ' six characters are then converted to Integer by implicit conversion.
            If IsNumeric(key) And key.Length = 11 Then

                Dim number As Integer = key.Substring(0, 5)
                Dim chkNumber As Integer = key.Substring(5, 6)
                ' The / operator yields a Double, which is rounded to the nearest Integer on
                ' assignment. The largest five-digit part, 99999, gives 7699923 before the
                ' division and about 126228 after, which still fits in six digits.
                Dim fnumber As Integer = (number * 77) / 61
                ' The key is accepted only when that rounded value equals the six-digit part.
                If fnumber.Equals(chkNumber) = False Then
                    MsgBox("Invalid key. Application terminating")
                    valid_key = False
                Else

                    ' Only a key that came from the prompt is written out; a key read from key.txt
                    ' is already on disk.
                    If Not System.IO.File.Exists(sPath + "/key/key.txt") Then
                        Dim DirExists As Boolean = System.IO.Directory.Exists(sPath + "/key")
                        ' Create directory if it doesnt exist
                        If Not DirExists Then
                            System.IO.Directory.CreateDirectory(sPath + "/key")
                        End If
                        'save key
                        Dim fs As New FileStream(sPath & "/key/key.txt", FileMode.OpenOrCreate, FileAccess.Write)
                        Dim w As New StreamWriter(fs)
                        w.WriteLine(key)
                        w.Close()
                        fs.Close()
                    End If
                    valid_key = True
                End If
            Else
                MsgBox("Invalid key. Application terminating")
                valid_key = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Dispatches the File menu on the clicked item's caption, which is read late-bound from
    ''' sender.
    ''' </summary>
    Public Sub MenuClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Select Case sender.Text
            ' print.txt is read from the working directory, and Clickhandler rewrites it each time
            ' a record is loaded. It therefore shows the record as last loaded, not any later
            ' edits in the boxes.
            Case "&Print Current Record"
                ' print.txt exists only once a record has been loaded.
                If System.IO.File.Exists("print.txt") Then OpenTarget("print.txt")
            ' Both actions write a file to the working directory and then open it.
            Case "Print All &Data"
                'printing out all the data
                Call Printalldata(sender, e)
            Case "&Export All Data"
                'exporting all the data to .html
                Call Exportalldata(sender, e)
            Case "E&xit"
                'exit the application
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Opens a file or link with its associated program, through xdg-open where the system is not
    ''' Windows.
    ''' </summary>
    Private Sub OpenTarget(ByVal target As String)
        ' On Windows the target goes straight to Process.Start. Elsewhere it is passed to xdg-open
        ' wrapped in double quotes, so paths with spaces, as every record path here has, stay a
        ' single argument.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            System.Diagnostics.Process.Start(target)
        Else
            Dim info As New System.Diagnostics.ProcessStartInfo("xdg-open", """" & target & """")
            info.UseShellExecute = False
            System.Diagnostics.Process.Start(info)
        End If
    End Sub

    Private Sub Linkl_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        OpenTarget("http://www.evrano.example")
    End Sub

    ''' <summary>
    ''' Saves the form as one XML file named from artist, song and album, asks before overwriting,
    ''' and then refreshes the panel. Only the three starred fields are checked.
    ''' </summary>
    Private Sub ButtonSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Set to 0 only when the user cancels the overwrite prompt.
        Dim saveok As Integer = 1
        'validations
        If TextBox4.Text = "" Or TextBox5.Text = "" Or TextBox6.Text = "" Then
            LabelErr.Text = "Please fill the required fields marked with a red *"
        Else
        ' All three required fields are filled, so any earlier message is cleared.
        LabelErr.Text = ""

        Dim sPath As String
        sPath = "C:/" + LabelApp.Text

        Dim DirectoryExists As Boolean = System.IO.Directory.Exists(sPath)
        ' Create directory if it doesnt exist
        If Not DirectoryExists Then
            System.IO.Directory.CreateDirectory(sPath)
        End If

        ' Every character that is not an ASCII letter or digit becomes a space, so the name holds
        ' no path separators and its only dot is the one before xml. For artist AC/DC, song T.N.T.
        ' and album High Voltage, the name is "AC DC T N T  High Voltage.xml". Inputs that differ
        ' only in such characters map to the same file.
        Dim regex As New Regex("[^A-Za-z0-9]")
        Dim recordFile As String
        recordFile = sPath + "/" + regex.Replace(TextBox4.Text, " ") + " " + regex.Replace(TextBox5.Text, " ") + " " + regex.Replace(TextBox6.Text, " ") + ".xml"
        If System.IO.File.Exists(recordFile) Then
            ' The default button is Cancel, so pressing Enter keeps the existing file.
            If MessageBox.Show("File already exists, Overwrite?", "File Exists", MessageBoxButtons.OKCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Cancel Then saveok = 0
        End If
        If saveok = 1 Then
            ' Opening the writer on an existing path replaces that file's contents.
            Dim xtw As New XmlTextWriter(recordFile, Nothing)
            With xtw
                'let's write the child elements
                .Formatting = Xml.Formatting.Indented
                .WriteStartDocument()
                ' The root element is the title with underscores, Music_Listening_Tracker.
                .WriteStartElement(Replace(LabelApp.Text, " ", "_"))

                ' Each field becomes a child named from its label, so Artist Name becomes
                ' Artist_Name. WriteString escapes markup characters in the text. Clickhandler,
                ' Printalldata and Exportalldata find the values by these same derived names, so
                ' all twelve elements must keep this naming.
                .WriteStartElement(Replace(Label4.Text, " ", "_"))
                .WriteString(TextBox4.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label5.Text, " ", "_"))
                .WriteString(TextBox5.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label6.Text, " ", "_"))
                .WriteString(TextBox6.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label7.Text, " ", "_"))
                .WriteString(TextBox7.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label8.Text, " ", "_"))
                .WriteString(TextBox8.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label9.Text, " ", "_"))
                .WriteString(TextBox9.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label10.Text, " ", "_"))
                .WriteString(TextBox10.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label11.Text, " ", "_"))
                .WriteString(TextBox11.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label12.Text, " ", "_"))
                .WriteString(TextBox12.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label13.Text, " ", "_"))
                .WriteString(TextBox13.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label14.Text, " ", "_"))
                .WriteString(TextBox14.Text)
                .WriteEndElement()

                .WriteStartElement(Replace(Label15.Text, " ", "_"))
                .WriteString(TextBox15.Text)
                .WriteEndElement()

                ' Closes the root element. Close then flushes and releases the file before
                ' ListFiles reads the folder.
                .WriteEndElement()
                .WriteEndDocument()
                .Close()
            End With
            ' Refreshes the panel so a newly created file appears in it.
            Call ListFiles(sender, e)
        End If
        End If
    End Sub

    ''' <summary>
    ''' Clears only the form; files on disk and print.txt are left as they are.
    ''' </summary>
    Private Sub ButtonReset_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        'reset all
        LabelErr.Text = ""
        TextBox4.Text = ""
        TextBox5.Text = ""
        TextBox6.Text = ""
        TextBox7.Text = ""
        TextBox8.Text = ""
        TextBox9.Text = ""
        TextBox10.Text = ""
        TextBox11.Text = ""
        TextBox12.Text = ""
        TextBox13.Text = ""
        TextBox14.Text = ""
        TextBox15.Text = ""
    End Sub

    ''' <summary>
    ''' Deletes the record file named by the current artist, song and album without checking the
    ''' required fields. Attachments that share that name prefix are not removed.
    ''' </summary>
    Private Sub ButtonDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        LabelErr.Text = ""
        Dim deleteok As Integer = 1
        Dim sPath As String
        sPath = "C:/" + LabelApp.Text

        Dim regex As New Regex("[^A-Za-z0-9]")
        Dim recordFile As String = sPath + "/" + regex.Replace(TextBox4.Text, " ") + " " + regex.Replace(TextBox5.Text, " ") + " " + regex.Replace(TextBox6.Text, " ") + ".xml"

        ' Confirmation is asked only when the file exists. Otherwise deleteok stays 1, and
        ' File.Delete on a missing file in an existing folder raises no error, so the panel is
        ' simply refreshed.
        If System.IO.File.Exists(recordFile) Then
            If MessageBox.Show("Please Confirm Delete", "Confirm Delete", MessageBoxButtons.OKCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Cancel Then deleteok = 0
        End If
        If deleteok = 1 Then
            System.IO.File.Delete(recordFile)
            Call ListFiles(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Copies a chosen file into the storage folder under the record's name prefix, so it lists
    ''' next to the record and shows cyan in the panel. The record's XML file need not exist for
    ''' this.
    ''' </summary>
    Private Sub ButtonAttach_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        LabelErr.Text = ""
        If TextBox4.Text = "" Or TextBox5.Text = "" Or TextBox6.Text = "" Then
            LabelErr.Text = "Please fill the required fields marked with a red *"
        Else
            Dim attachok As Integer = 1
            Dim sPath As String
            sPath = "C:/" + LabelApp.Text


            Dim regex As New Regex("[^A-Za-z0-9]")
            ' Uses the same prefix as the record file, without .xml.
            Dim attachmentFile As String = sPath + "/" + regex.Replace(TextBox4.Text, " ") + " " + regex.Replace(TextBox5.Text, " ") + " " + regex.Replace(TextBox6.Text, " ")


            Dim fileDialog As OpenFileDialog = New OpenFileDialog()

            If fileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' Appends the chosen file's own name after a space. Picking C:\Music\cover.jpg for
                ' the record above gives "AC DC T N T  High Voltage cover.jpg".
                attachmentFile = attachmentFile + " " + fileDialog.FileName.Substring(fileDialog.FileName.LastIndexOf(Path.DirectorySeparatorChar) + 1)
                ' Attaching a file with the same name to the same record again replaces the copy.
                System.IO.File.Copy(fileDialog.FileName, attachmentFile, True)
                'Call on the method that will put the file into panel1
                Call ListFiles(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a mailto URI with no recipient, whose body lists each field as its label, an encoded
    ''' line feed, indenting spaces and the filtered value. It hands the URI to OpenTarget, so the
    ''' default mail program opens a draft.
    ''' </summary>
    Private Sub ButtonEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The three encoded line feeds put blank lines at the top of the body.
        Dim myBody As String = "mailto:?body=%0A%0A%0A"
        ' Characters outside this set become spaces. Line breaks in the multiline fields are among
        ' them, so each field goes out on one line. An & is also replaced, so it cannot end the
        ' body parameter early, and a # too, so it cannot start a fragment that cuts the body off.
        Dim regex As New Regex("[^A-Za-z0-9.,!$%@*();:'<>-_+={}]")
        ' Label texts are added unfiltered; they are the fixed captions set in Form1_Load.
        myBody = myBody + Label4.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox4.Text, " ") + "%0A"
        myBody = myBody + Label5.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox5.Text, " ") + "%0A"
        myBody = myBody + Label6.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox6.Text, " ") + "%0A"
        myBody = myBody + Label7.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox7.Text, " ") + "%0A"
        myBody = myBody + Label8.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox8.Text, " ") + "%0A"
        myBody = myBody + Label9.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox9.Text, " ") + "%0A"
        myBody = myBody + Label10.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox10.Text, " ") + "%0A"
        myBody = myBody + Label11.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox11.Text, " ") + "%0A"
        myBody = myBody + Label12.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox12.Text, " ") + "%0A"
        myBody = myBody + Label13.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox13.Text, " ") + "%0A"
        myBody = myBody + Label14.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox14.Text, " ") + "%0A"
        myBody = myBody + Label15.Text & ":%0A                                             "
        myBody = myBody + regex.Replace(TextBox15.Text, " ") + "%0A"

        OpenTarget(myBody)

    End Sub

    ''' <summary>  
    ''' This will put the Files into the panel on the form1.  
    ''' </summary>  
    Private Sub ListFiles(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Rebuilds the panel from the folder with one button per file, captioned with the file
        ' name, which Clickhandler later turns back into a path. If the folder is missing, the
        ' panel is left untouched.
        Dim sPath As String
        sPath = "C:/" + LabelApp.Text

        'This code will list all the files  
        If (Directory.Exists(sPath)) Then
            Dim dir As DirectoryInfo
            Dim file As FileInfo
            ' Disposing a button also removes it from the panel and frees its window handle.
            For i As Integer = panel1.Controls.Count - 1 To 0 Step -1
                panel1.Controls(i).Dispose()
            Next
            panel1.Controls.Clear()
            'List the directory and file names using DirectoryInfo class  
            dir = New DirectoryInfo(sPath)
            ' Records and attachments are listed alike.
            Dim fil() As FileInfo = dir.GetFiles("*.*")

            Array.Sort(fil, New clsCompareFileInfo)
            'the line above sorts the files newest first

            'This code will place a button for each file into the panel  
            For Each file In fil
                Dim myButton As Button = New Button()
                ' Set the button's size.
                myButton.Size = New Size(325, 20)
                ' AutoSize lets a long file name widen the button past 325 pixels.
                myButton.AutoSize = True
                myButton.TextAlign = ContentAlignment.MiddleLeft
                myButton.Text = file.Name
                AddHandler myButton.Click, AddressOf Clickhandler
                ' Takes the text after the first dot. A record name has no other dot, so it yields
                ' xml, while an attachment yields the rest of its own name, such as jpg. An
                ' attachment whose text after the first dot is exactly xml is treated as a record,
                ' both here and in Clickhandler.
                If file.Name.Substring(file.Name.IndexOf(".") + 1) <> "xml" Then
                    myButton.BackColor = Color.Cyan
                End If
                panel1.Controls.Add(myButton)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a click on a panel button. An attachment gets an open prompt and, if that is
    ''' declined, a delete prompt. A record is loaded into the form and copied as text into
    ''' print.txt for the Print Current Record menu item.
    ''' </summary>
    Private Sub Clickhandler(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sPath As String
        sPath = "C:/" + LabelApp.Text
        Dim myControl As Control = CType(sender, Control)
        ' The button caption is the bare file name, so the full path is rebuilt from the folder.
        Dim clickedFile As String = sPath + "/" + myControl.Text
        If myControl.Text.Substring(myControl.Text.IndexOf(".") + 1) <> "xml" Then
            ' Cancel here leads on to the delete question rather than just closing.
            If MessageBox.Show("Open file in associated application for the type of file", "Open file", MessageBoxButtons.OKCancel, MessageBoxIcon.None, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.OK Then
                OpenTarget(clickedFile)
            Else
                ' The default button is No, so pressing Enter keeps the file.
                If MessageBox.Show("Delete attached file", "Delete file", MessageBoxButtons.YesNo, MessageBoxIcon.None, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    System.IO.File.Delete(clickedFile)
                    Call ListFiles(sender, e)
                End If
            End If
        Else
            ' Every one of the twelve elements must be present: Item(0) is Nothing for a missing
            ' element, and reading its InnerText then throws.
            Dim doc As New XmlDocument
            ' With no resolver, external DTDs or entities referenced by the file are not fetched.
            doc.XmlResolver = Nothing
            doc.Load(Path.GetFullPath(clickedFile))
            ' print.txt is a relative path, so it lands in the working directory and is
            ' overwritten on every record load.
            Dim writer As New StreamWriter("print.txt")
            writer.Write(LabelApp.Text)
            writer.WriteLine()
            writer.WriteLine()
            ' Each field is copied into its box and also written as "Label: value", in form order,
            ' after the title and a blank line.
            TextBox4.Text = doc.GetElementsByTagName(Replace(Label4.Text, " ", "_")).Item(0).InnerText

            writer.Write(Label4.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label4.Text, " ", "_")).Item(0).InnerText)
            TextBox5.Text = doc.GetElementsByTagName(Replace(Label5.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label5.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label5.Text, " ", "_")).Item(0).InnerText)
            TextBox6.Text = doc.GetElementsByTagName(Replace(Label6.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label6.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label6.Text, " ", "_")).Item(0).InnerText)
            TextBox7.Text = doc.GetElementsByTagName(Replace(Label7.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label7.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label7.Text, " ", "_")).Item(0).InnerText)
            TextBox8.Text = doc.GetElementsByTagName(Replace(Label8.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label8.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label8.Text, " ", "_")).Item(0).InnerText)
            TextBox9.Text = doc.GetElementsByTagName(Replace(Label9.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label9.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label9.Text, " ", "_")).Item(0).InnerText)
            TextBox10.Text = doc.GetElementsByTagName(Replace(Label10.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label10.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label10.Text, " ", "_")).Item(0).InnerText)
            TextBox11.Text = doc.GetElementsByTagName(Replace(Label11.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label11.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label11.Text, " ", "_")).Item(0).InnerText)
            TextBox12.Text = doc.GetElementsByTagName(Replace(Label12.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label12.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label12.Text, " ", "_")).Item(0).InnerText)
            TextBox13.Text = doc.GetElementsByTagName(Replace(Label13.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label13.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label13.Text, " ", "_")).Item(0).InnerText)
            TextBox14.Text = doc.GetElementsByTagName(Replace(Label14.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label14.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label14.Text, " ", "_")).Item(0).InnerText)
            TextBox15.Text = doc.GetElementsByTagName(Replace(Label15.Text, " ", "_")).Item(0).InnerText
            writer.Write(Label15.Text)
            writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label15.Text, " ", "_")).Item(0).InnerText)

            writer.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes every record in the folder to printall.txt as "Label: value" lines, with three blank
    ''' lines between records, then opens it. The *.xml filter skips attachments.
    ''' </summary>
    Private Sub Printalldata(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sPath As String
        sPath = "C:/" + LabelApp.Text


        ' If the folder is missing, an empty printall.txt is still created and then opened.
        Dim writer As New StreamWriter("printall.txt")
        ' Closed in Finally, so a missing folder or a record that fails to load does not leave the
        ' file open.
        Try
        If (Directory.Exists(sPath)) Then
            Dim dir As DirectoryInfo
            Dim file As FileInfo
            'List the directory and file names using DirectoryInfo class  
            dir = New DirectoryInfo(sPath)
            ' Unlike ListFiles, this list is not sorted, so records appear in the order the file
            ' system returns them.
            Dim fil() As FileInfo = dir.GetFiles("*.xml")
            'write out the application title
            writer.Write(LabelApp.Text)
            writer.WriteLine()
            writer.WriteLine()
            'This code will get the data from the xml files  
            For Each file In fil
                Dim doc As New XmlDocument
                doc.XmlResolver = Nothing
                ' A record that fails to load or lacks an element throws out of the loop, and the
                ' exception also skips OpenTarget below.
                doc.Load(file.FullName)


                writer.Write(Label4.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label4.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label5.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label5.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label6.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label6.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label7.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label7.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label8.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label8.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label9.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label9.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label10.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label10.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label11.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label11.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label12.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label12.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label13.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label13.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label14.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label14.Text, " ", "_")).Item(0).InnerText)
                writer.Write(Label15.Text)
                writer.WriteLine(": " & doc.GetElementsByTagName(Replace(Label15.Text, " ", "_")).Item(0).InnerText)
                writer.WriteLine()
                writer.WriteLine()
                writer.WriteLine()

            Next

        End If
        Finally
            writer.Close()
        End Try
        ' Reached only when the Try block finishes without an exception.
        OpenTarget("printall.txt")
    End Sub

    ''' <summary>
    ''' Writes every record as one row of an HTML table in exportall.html, then opens it.
    ''' </summary>
    Private Sub Exportalldata(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Serves only as a first-record flag. The page head and header row are written inside the
        ' loop when count is 1, so with no records the file holds only the closing tags.
        Dim count As Integer = 1
        Dim sPath As String
        sPath = "C:/" + LabelApp.Text
        Dim writer As New StreamWriter("exportall.html")
        ' Closed in Finally, as in Printalldata.
        Try
        If (Directory.Exists(sPath)) Then
            Dim dir As DirectoryInfo
            Dim file As FileInfo
            'List the directory and file names using DirectoryInfo class  
            dir = New DirectoryInfo(sPath)
            Dim fil() As FileInfo = dir.GetFiles("*.xml")

            For Each file In fil
                Dim doc As New XmlDocument
                doc.XmlResolver = Nothing
                doc.Load(file.FullName)
                If count = 1 Then
                    ' Label texts go into the header unencoded; only record values are passed
                    ' through HtmlEncode below.
                    writer.Write("<html><head><title>" & LabelApp.Text & "</title></head><body><table border=1>")
                    writer.Write(LabelApp.Text)
                    writer.WriteLine()
                    writer.Write("<tr>")
                    writer.Write("<th>" & Label4.Text & "</th>")
                    writer.Write("<th>" & Label5.Text & "</th>")
                    writer.Write("<th>" & Label6.Text & "</th>")
                    writer.Write("<th>" & Label7.Text & "</th>")
                    writer.Write("<th>" & Label8.Text & "</th>")
                    writer.Write("<th>" & Label9.Text & "</th>")
                    writer.Write("<th>" & Label10.Text & "</th>")
                    writer.Write("<th>" & Label11.Text & "</th>")
                    writer.Write("<th>" & Label12.Text & "</th>")
                    writer.Write("<th>" & Label13.Text & "</th>")
                    writer.Write("<th>" & Label14.Text & "</th>")
                    writer.Write("<th>" & Label15.Text & "</th>")
                    writer.Write("</tr>")

                    ' From here the flag is 2, so the header is written once.
                    count = count + 1
                End If
                'write out the data
                writer.Write("<tr>")
                ' The trailing &nbsp; keeps empty cells from collapsing, so their borders still
                ' show.
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label4.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label5.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label6.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label7.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label8.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label9.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label10.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label11.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label12.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label13.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label14.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.WriteLine("<td>" & System.Net.WebUtility.HtmlEncode(doc.GetElementsByTagName(Replace(Label15.Text, " ", "_")).Item(0).InnerText) & "&nbsp;</td>")
                writer.Write("</tr>")
            Next
            writer.Write("</table></body></html>")
        End If
        Finally
            writer.Close()
        End Try
        ' Opened only when writing succeeded; the page lands in the working directory beside
        ' printall.txt.
        OpenTarget("exportall.html")
    End Sub

End Class
