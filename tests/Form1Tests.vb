' Drives Form1 as the program builds it, in a working folder of each test's own. The tests change
' the working folder, so they stay in this one class and run one at a time.
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _previousFolder As String = Directory.GetCurrentDirectory()
    Private ReadOnly _form As New Form1()

    Public Sub New()
        Directory.CreateDirectory(_folder)
        Directory.SetCurrentDirectory(_folder)
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Dispose()
        Directory.SetCurrentDirectory(_previousFolder)
        Directory.Delete(_folder, True)
    End Sub

    Private Function Control(name As String) As Control
        Return _form.Controls(name)
    End Function

    ' Presses the button and, while a dialog or message box is open, hands it to answer every half
    ' second until answer closes it. Returns how many such forms were opened.
    Private Function Press(buttonName As String, answer As Action(Of Form)) As Integer
        Dim opened As New HashSet(Of Form)
        Using timer As New Timer With {.Interval = 500}
            AddHandler timer.Tick,
                Sub()
                    timer.Stop()
                    ' Lets the dialog's own pending work run first: Mono's file dialog deadlocks when
                    ' it changes folder while its thumbnail thread waits for this thread.
                    Application.DoEvents()
                    For Each other In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot _form).ToArray()
                        opened.Add(other)
                        answer(other)
                    Next
                    timer.Start()
                End Sub
            timer.Start()
            DirectCast(Control(buttonName), Button).PerformClick()
        End Using
        Return opened.Count
    End Function

    Private Function ControlsEnabled() As Boolean
        Return Control("Button1").Enabled AndAlso Control("Button2").Enabled AndAlso Control("TextBox1").Enabled
    End Function

    <Fact>
    Public Sub ShowingTheFormCreatesTheOutputFolders()
        Assert.True(Directory.Exists("out"))
        Assert.True(Directory.Exists("out\female"))
        Assert.True(Directory.Exists("out\male"))
    End Sub

    <Fact>
    Public Sub FileButtonPutsTheChosenPngIntoTheTextBox()
        File.WriteAllBytes("a.png", {})
        File.WriteAllBytes("b.txt", {})
        Dim chosen = Path.GetFullPath("a.png")
        Dim listed As String() = Nothing
        Dim navigated = False
        Press("Button2",
              Sub(dialog)
                  ' Mono's dialog opens in the folder it last showed, so it is first sent to the
                  ' working folder, and the file is chosen once that folder's listing has settled.
                  Dim all = dialog.Controls.Cast(Of Control)()
                  Dim items = all.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(item) item.Text).ToArray()
                  Dim fileName = all.OfType(Of ComboBox)().Single(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown)
                  If Not navigated Then
                      navigated = True
                      fileName.Text = _folder
                  ElseIf items.Any() AndAlso listed IsNot Nothing AndAlso items.SequenceEqual(listed) Then
                      fileName.Text = chosen
                  Else
                      listed = items
                      Return
                  End If
                  DirectCast(all.Single(Function(c) c.Text = "Open"), Button).PerformClick()
              End Sub)
        Assert.Contains("a.png", listed)
        Assert.DoesNotContain("b.txt", listed)
        Assert.Equal(chosen, Control("TextBox1").Text)

        Press("Button2", Sub(dialog) DirectCast(dialog.Controls.Cast(Of Control)().Single(Function(c) c.Text = "Cancel"), Button).PerformClick())
        Assert.Equal(chosen, Control("TextBox1").Text)
    End Sub

    Private Shared ReadOnly Header As Byte() = {100, 0, 0, 0, 18, &HE3, &H80, &H90, &H4B, &H6F, &H69, &H4B, &H61, &H74, &H75, &H43, &H68, &H61, &H72, &H61}

    Private Shared Function Tag(key As String, value As Byte()) As Byte()
        Return New Byte() {&HA0 + key.Length}.Concat(Text.Encoding.ASCII.GetBytes(key)).Concat(value).ToArray()
    End Function

    Private Shared Function Name(key As String, value As String) As Byte()
        Dim text = System.Text.Encoding.UTF8.GetBytes(value)
        Return Tag(key, New Byte() {&HA0 + text.Length}.Concat(text).ToArray())
    End Function

    ' A character's data as the scene file holds it: the header, the name tags that are given, the
    ' sex tag when sex is 0 or 1, and the size pattern.
    Private Shared Function Character(names As String(), sex As Integer) As Byte()
        Dim data As New List(Of Byte)(Header)
        data.AddRange(New Byte() {7, 7})
        For Each pair In {"lastname", "firstname", "nickname"}.Zip(names, Function(key, value) (key, value))
            If pair.value IsNot Nothing Then data.AddRange(Name(pair.key, pair.value))
        Next
        If sex >= 0 Then data.AddRange(Tag("sex", {sex}))
        data.AddRange(New Byte() {&H3F, 1, 0, 0, 0})
        Return data.ToArray()
    End Function

    Private Shared Function Picture(card As Byte(), data As Byte()) As Byte()
        Assert.Equal(data, card.Skip(card.Length - data.Length))
        Return card.Take(card.Length - data.Length).ToArray()
    End Function

    <Fact>
    Public Sub ExtractWritesOneCardPerCharacterWithASex()
        Dim namedFemale = Character({"山田", "花子", "はな"}, 1)
        Dim noSex = Character({"佐藤", "次郎", "じろ"}, -1)
        Dim unnamedMale = Character({"鈴木", "一郎", Nothing}, 0)
        Dim secondFemale = Character({"田中", "恵", "めぐ"}, 1)
        Using scene As New MemoryStream(), image As New Bitmap(8, 8)
            image.Save(scene, Imaging.ImageFormat.Png)
            For Each chara In {namedFemale, noSex, unnamedMale, secondFemale}
                scene.Write(chara, 0, chara.Length)
                scene.Write({2, 0, 0, 0, 9, 9}, 0, 6)
            Next
            ' A header's first byte too near the end to hold the whole header.
            scene.WriteByte(100)
            File.WriteAllBytes("scene.png", scene.ToArray())
        End Using
        Control("TextBox1").Text = "scene.png"

        Assert.Equal(1, Press("Button1", Sub(box) box.Close()))

        Assert.Equal({"out\female\scene_0000.png", "out\female\scene_0001.png", "out\male\scene_0000.png"},
                     Directory.GetFiles(".", "out*.png").Select(AddressOf Path.GetFileName).OrderBy(Function(f) f, StringComparer.Ordinal))
        For Each drawn In {Picture(File.ReadAllBytes("out\female\scene_0000.png"), namedFemale),
                           Picture(File.ReadAllBytes("out\female\scene_0001.png"), secondFemale)}
            Using bmp As New Bitmap(New MemoryStream(drawn))
                Assert.Equal(New Size(252, 352), bmp.Size)
                Assert.Contains(Enumerable.Range(0, 252 * 40), Function(p) bmp.GetPixel(p Mod 252, p \ 252).R < 128)
            End Using
        Next
        Dim basePicture = New Resources.ResourceManager("KoikatuCharaReader.Resource1", GetType(Form1).Assembly).GetObject("base")
        Assert.Equal(basePicture, Picture(File.ReadAllBytes("out\male\scene_0000.png"), unnamedMale))
        Assert.True(ControlsEnabled())
    End Sub

    <Fact>
    Public Sub ExtractFromAMissingSceneWritesNothing()
        Control("TextBox1").Text = "missing.png"

        Assert.Equal(0, Press("Button1", Sub(box) box.Close()))

        Assert.Empty(Directory.GetFiles(".", "out*.png"))
        Assert.True(ControlsEnabled())
    End Sub

End Class
