Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports System.Xml
Imports Xunit

''' <summary>
''' Drives Form1 as a user does, each test in a fresh working directory and so a fresh data folder
''' inside the trial. Modal dialogs are answered from a timer. Targets handed to the desktop are
''' read from opened.log, which stubs/xdg-open writes (stubs/ is first on PATH).
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' Tests read and write this folder and Record only after New has moved into a new working
    ''' directory. Record's name is the artist, song and album that FillRecord enters, with the
    ''' slash in the artist turned into a space.
    ''' </summary>
    Private Const DataFolder As String = "C:/Music Listening Tracker"
    Private Const Record As String = DataFolder & "/AC DC Thunderstruck The Razors Edge.xml"
    ''' <summary>
    ''' Start creates this form for each test and Dispose releases it, so a test that never calls
    ''' Start leaves it Nothing.
    ''' </summary>
    Private form As Form1
    ''' <summary>
    ''' Every answering timer is kept here so Dispose can stop it. Otherwise a timer would go on
    ''' ticking after its test ends.
    ''' </summary>
    Private ReadOnly timers As New List(Of Timer)

    Public Sub New()
        ' A random temp folder makes relative paths such as opened.log, print.txt and DataFolder
        ' distinct for each test instance.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timers.ForEach(Sub(t) t.Dispose())
        If form IsNot Nothing Then form.Dispose()
    End Sub

    Private Sub Start()
        form = New Form1
        form.Show()
    End Sub

    ''' <summary>
    ''' Fields come in control-collection order, and tests index into it: 0 is the artist, 1 the
    ''' song and 11 the comments, as the load test asserts.
    ''' </summary>
    Private Function Fields() As List(Of TextBox)
        Return form.Controls.OfType(Of TextBox)().ToList()
    End Function

    ''' <summary>
    ''' Only the first values.Length fields are set and the rest keep their text. For example, Fill
    ''' with three values and an empty song leaves nine fields untouched.
    ''' </summary>
    Private Sub Fill(ParamArray values As String())
        For i As Integer = 0 To values.Length - 1
            Fields()(i).Text = values(i)
        Next
    End Sub

    ''' <summary>
    ''' A suffix changes the song and so the record file name. A second Save with " Live" therefore
    ''' makes a second record instead of overwriting the first.
    ''' </summary>
    Private Sub FillRecord(Optional suffix As String = "")
        Fill("AC/DC", "Thunderstruck" & suffix, "The Razors Edge", "yes", "Rock", "1990", "Ann", "5", "no",
             "Party", "Thunder", "Loud")
    End Sub

    Private Sub ClickButton(text As String)
        ' Single throws unless exactly one button has this text, so a renamed or duplicated button
        ' fails the test at once.
        form.Controls.OfType(Of Button)().Single(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Sub ClickMenu(text As String)
        ' Only the first top-level menu is searched, and its item texts include the & mnemonic
        ' marker, so callers pass "&Print Current Record" and similar.
        form.Menu.MenuItems(0).MenuItems.Cast(Of MenuItem)().Single(Function(m) m.Text = text).PerformClick()
    End Sub

    Private Function Listed() As List(Of Button)
        Return form.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().ToList()
    End Function

    Private Function ErrorText() As String
        ' The red "* " markers beside required fields share the error label's colour. Excluding
        ' that text leaves exactly one red label, the message.
        Return form.Controls.OfType(Of Label)().Single(Function(l) l.ForeColor = Color.Red AndAlso l.Text <> "* ").Text
    End Function

    ''' <summary>Answers the next modal dialogs in turn; a file dialog gets fileName and Open.</summary>
    Private Sub Answer(fileName As String, ParamArray answers As DialogResult())
        ' Answers are used in the order in which dialogs appear.
        Dim queue As New Queue(Of DialogResult)(answers)
        ' This holds the last dialog handled, so a tick that fires while that dialog is still
        ' closing does not answer it twice.
        Dim answered As Form = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick,
            Sub()
                ' A Windows Forms timer ticks on the UI thread, and the modal dialog's own message
                ' loop keeps pumping it. The newest open form other than the main one is taken to
                ' be the dialog.
                Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(o) o IsNot form)
                If dialog Is Nothing OrElse dialog Is answered OrElse queue.Count = 0 Then Return
                answered = dialog
                If fileName Is Nothing Then
                    ' Setting DialogResult on a modal form closes it and makes ShowDialog return
                    ' this value.
                    dialog.DialogResult = queue.Dequeue()
                Else
                    ' For a file dialog the queued value is only used up. The name goes into the
                    ' combo box level with the "File name:" label, and the dialog is confirmed by
                    ' clicking Open.
                    queue.Dequeue()
                    Dim label As Control = dialog.Controls.OfType(Of Label)().Single(Function(l) l.Text = "File name:")
                    dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.Top = label.Top).Text = fileName
                    dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Open").PerformClick()
                End If
            End Sub
        timers.Add(t)
        t.Start()
    End Sub

    Private Function Opened() As String
        ' The polling gives up after 100 tries of 100 ms, about ten seconds. It then returns an
        ' empty string so the assertion fails instead of hanging.
        For i As Integer = 1 To 100
            If File.Exists("opened.log") Then Return File.ReadAllText("opened.log")
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub StartListsDataFolderNewestFirstWithAttachmentsInCyan()
        Directory.CreateDirectory(DataFolder)
        ' The attachment is written after the record and the record is backdated an hour, so
        ' newest-first order puts the .txt button first.
        File.WriteAllText(DataFolder & "/a b c note.txt", "note")
        File.WriteAllText(DataFolder & "/a b c.xml", "<x/>")
        File.SetLastWriteTime(DataFolder & "/a b c.xml", DateTime.Now.AddHours(-1))
        Start()

        Assert.Equal("Music Listening Tracker", form.Text)
        Assert.Equal(12, Fields().Count)
        Dim buttons As List(Of Button) = Listed()
        Assert.Equal({"a b c note.txt", "a b c.xml"}, buttons.Select(Function(b) b.Text))
        Assert.Equal(Color.Cyan, buttons(0).BackColor)
        Assert.NotEqual(Color.Cyan, buttons(1).BackColor)
    End Sub

    <Fact>
    Public Sub SaveChecksRequiredFieldsWritesTwelveElementsAndAsksBeforeOverwriting()
        Start()
        ' With the song blank, Save must refuse. GetFiles also requires the data folder to exist
        ' by this point.
        Fill("AC/DC", "", "The Razors Edge")
        ClickButton("Save")
        Assert.Equal("Please fill the required fields marked with a red *", ErrorText())
        Assert.Empty(Directory.GetFiles(DataFolder))

        FillRecord()
        ClickButton("Save")
        Assert.Equal("", ErrorText())
        Dim doc As New XmlDocument
        doc.Load(Path.GetFullPath(Record))
        Assert.Equal("Music_Listening_Tracker", doc.DocumentElement.Name)
        ' Each of the twelve fields becomes one child element under the root.
        Assert.Equal(12, doc.DocumentElement.ChildNodes.Count)
        Assert.Equal("AC/DC", doc.DocumentElement("Artist_Name").InnerText)
        Assert.Equal("Loud", doc.DocumentElement("Comments").InnerText)
        Assert.Equal("AC DC Thunderstruck The Razors Edge.xml", Listed().Single().Text)

        ' Changing only the comments keeps the same file name, so Save hits the overwrite prompt.
        ' Cancel must keep "Loud", and OK must write "Changed".
        Fields()(11).Text = "Changed"
        Answer(Nothing, DialogResult.Cancel)
        ClickButton("Save")
        Assert.Contains("Loud", File.ReadAllText(Record))
        Answer(Nothing, DialogResult.OK)
        ClickButton("Save")
        Assert.Contains("Changed", File.ReadAllText(Record))
    End Sub

    <Fact>
    Public Sub ResetClearsFieldsAndMessageOnly()
        Start()
        FillRecord()
        ClickButton("Save")
        ' A failed Save puts an error message up, so Reset is checked to clear both the fields and
        ' that message while leaving the saved file in place.
        Fields()(1).Text = ""
        ClickButton("Save")
        ClickButton("Reset")
        Assert.All(Fields(), Sub(f) Assert.Equal("", f.Text))
        Assert.Equal("", ErrorText())
        Assert.True(File.Exists(Record))
    End Sub

    <Fact>
    Public Sub DeleteRemovesRecordOnlyWhenConfirmed()
        Start()
        FillRecord()
        ClickButton("Save")
        ' Cancel on the confirmation must keep the file, and OK must remove both the file and its
        ' list button.
        Answer(Nothing, DialogResult.Cancel)
        ClickButton("Delete Current Record")
        Assert.True(File.Exists(Record))
        Answer(Nothing, DialogResult.OK)
        ClickButton("Delete Current Record")
        Assert.False(File.Exists(Record))
        Assert.Empty(Listed())
    End Sub

    <Fact>
    Public Sub ClickingRecordLoadsItAndPrintCurrentRecordOpensPrintTxt()
        Start()
        ClickMenu("&Print Current Record")
        ' With no record loaded, printing must hand nothing to the opener. The one-second wait
        ' gives a wrongly launched stub time to write opened.log.
        Threading.Thread.Sleep(1000)
        Assert.False(File.Exists("opened.log"))
        FillRecord()
        ClickButton("Save")
        ClickButton("Reset")
        ' Clicking a record button loads its fields and already writes print.txt, which is read
        ' right after the click. The menu item then only opens that file.
        Listed().Single().PerformClick()
        Assert.Equal("AC/DC", Fields()(0).Text)
        Assert.Equal("Loud", Fields()(11).Text)
        Dim print As String = File.ReadAllText("print.txt")
        Assert.StartsWith("Music Listening Tracker", print)
        Assert.Contains("Artist Name: AC/DC", print)
        Assert.Contains("Comments: Loud", print)

        ClickMenu("&Print Current Record")
        Assert.Equal("print.txt", Opened().Trim())
    End Sub

    <Fact>
    Public Sub PrintAllDataWritesEveryRecordAndOpensIt()
        Start()
        FillRecord()
        ClickButton("Save")
        FillRecord(" Live")
        ClickButton("Save")
        ClickMenu("Print All &Data")
        Assert.Equal("printall.txt", Opened().Trim())
        Dim lines As String() = File.ReadAllLines("printall.txt")
        Assert.Equal("Music Listening Tracker", lines(0))
        ' Two records times twelve "label: value" lines gives 24.
        Assert.Equal(24, lines.Count(Function(l) l.Contains(": ")))
        Assert.Contains("Song Name: Thunderstruck Live", lines)
        Assert.Equal(2, lines.Count(Function(l) l = "Select to play in event or party: no"))
    End Sub

    <Fact>
    Public Sub ExportAllDataWritesHeaderOnceAndARowPerRecord()
        Start()
        FillRecord()
        ClickButton("Save")
        FillRecord(" Live")
        ClickButton("Save")
        ClickMenu("&Export All Data")
        Assert.Equal("exportall.html", Opened().Trim())
        Dim html As String = File.ReadAllText("exportall.html")
        Assert.Equal(1, html.Split({"<th>Artist Name</th>"}, StringSplitOptions.None).Length - 1)
        ' There is one header row plus one row per record, so two records give three <tr> tags.
        ' Each cell value ends in &nbsp;.
        Assert.Equal(3, html.Split({"<tr>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<td>Thunderstruck Live&nbsp;</td>", html)
        Assert.EndsWith("</table></body></html>", html)
    End Sub

    <Fact>
    Public Sub EmailHandsMailtoWithEveryLabelAndValue()
        Start()
        FillRecord()
        ClickButton("Email Current Record")
        ' Email needs no save. The body puts %0A after each label and each value, and the slash in
        ' the artist shows as a space.
        Dim mail As String = Opened()
        Assert.StartsWith("mailto:?body=", mail)
        Assert.Contains("Artist Name:%0A", mail)
        Assert.Contains("AC DC%0A", mail)
        Assert.Contains("Comments:%0A", mail)
        Assert.Contains("Loud%0A", mail)
    End Sub

    <Fact>
    Public Sub WebsiteLinkOpensTheSite()
        Start()
        Dim link As LinkLabel = form.Controls.OfType(Of LinkLabel)().Single()
        Assert.Equal("www.EvraNo.example", link.Text)
        ' LinkLabel has no PerformClick, so the protected OnClick is invoked through reflection.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(link, {EventArgs.Empty})
        Assert.Equal("http://www.evrano.example", Opened().Trim())
    End Sub

    <Fact>
    Public Sub AttachNeedsRequiredFieldsAndCopiesFileBesideRecord()
        ' The source file lies in the working directory, outside the data folder, so a copy has to
        ' be made.
        Dim note As String = Path.Combine(Environment.CurrentDirectory, "note.txt")
        File.WriteAllText(note, "lyrics")
        Start()
        ClickButton("Attach a file to Current Record")
        ' With no fields filled, Attach stops at the required-fields message before any file
        ' dialog appears.
        Assert.Equal("Please fill the required fields marked with a red *", ErrorText())

        FillRecord()
        Answer(note, DialogResult.OK)
        ClickButton("Attach a file to Current Record")
        ' The copy is named with the record's base name, a space and the source file's name.
        Assert.Equal("lyrics", File.ReadAllText(DataFolder & "/AC DC Thunderstruck The Razors Edge note.txt"))
        Dim attachment As Button = Listed().Single()
        Assert.Equal("AC DC Thunderstruck The Razors Edge note.txt", attachment.Text)
        Assert.Equal(Color.Cyan, attachment.BackColor)
    End Sub

    <Fact>
    Public Sub ClickingAttachmentOpensItOrDeletesIt()
        Directory.CreateDirectory(DataFolder)
        File.WriteAllText(DataFolder & "/a b c note.txt", "note")
        Start()
        Answer(Nothing, DialogResult.OK)
        Listed().Single().PerformClick()
        Assert.Equal(DataFolder & "/a b c note.txt", Opened().Trim())

        ' The second click meets two dialogs: Cancel declines the first, and Yes on the second
        ' leads to the file being deleted and its button removed.
        Answer(Nothing, DialogResult.Cancel, DialogResult.Yes)
        Listed().Single().PerformClick()
        Assert.False(File.Exists(DataFolder & "/a b c note.txt"))
        Assert.Empty(Listed())
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        Start()
        ClickMenu("E&xit")
        ' Exit closes the shown, non-modal form, and closing such a form disposes it.
        Assert.True(form.IsDisposed)
    End Sub
End Class
