''' <summary>
''' Scans a chosen PNG file byte by byte for embedded character records, cuts each record out, and
''' writes it as its own PNG file in a female or male output folder. Button2 puts the input path
''' into TextBox1, Form1_Load creates the output folders, and Button1 runs the extraction. The
''' extraction is a single pass whose state carries across iterations: a flag saying whether a
''' record is open, the record's start offset, the last sex marker seen, and the offsets of three
''' name markers. All of this state is reset after each record is handled. Each output file is a
''' thumbnail image followed by the raw record bytes; the thumbnail is drawn from the names when
''' they are found, otherwise it is a resource image.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' The controls are disabled while the scan runs and are turned back on both on the early exit
    ''' and after the completion message, so both ways out of this method restore them.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        'ボタン無効
        Button1.Enabled = False
        Button2.Enabled = False
        TextBox1.Enabled = False

        '抽出開始----------------------------------------------------------------------------

        If System.IO.File.Exists(TextBox1.Text) = False Then
            Button1.Enabled = True
            Button2.Enabled = True
            TextBox1.Enabled = True
            Exit Sub
        End If

        'キャラデータパターン
        '"KoikatuCharaSP"のヘッダ17バイト + (たぶん)バージョン番号
        Dim _startPattern As Byte() = New Byte(19) {100, 0, 0, 0, 18, &HE3, &H80, &H90, &H4B, &H6F, &H69, &H4B, &H61, &H74, &H75, &H43, &H68, &H61, &H72, &H61}

        'データ長取得用
        '00 3F 01 00 00 00 
        Dim _sizePattern As Byte() = New Byte(4) {&H3F, 1, 0, 0, 0}

        '性別
        Dim _sexFemalePattern As Byte() = New Byte(3) {&H73, &H65, &H78, 1}
        Dim _sexMalePattern As Byte() = New Byte(3) {&H73, &H65, &H78, 0}

        'フルネーム
        'A8 6C 61 73 74 6E 61 6D 65 'str データ長 ラストネーム
        Dim _lastNamePattern As Byte() = New Byte() {&HA8, &H6C, &H61, &H73, &H74, &H6E, &H61, &H6D, &H65}
        'A9 66 69 72 73 74 6E 61 6D 65 'str データ長 ファーストネーム
        Dim _firstNamePattern As Byte() = New Byte() {&HA9, &H66, &H69, &H72, &H73, &H74, &H6E, &H61, &H6D, &H65}
        'A8 6E 69 63 6B 6E 61 6D 65 'str データ長 ニックネーム
        Dim _nickNamePattern As Byte() = New Byte() {&HA8, &H6E, &H69, &H63, &H6B, &H6E, &H61, &H6D, &H65}

        ' Holds the offset where the start pattern matched. The check loop sets it back to 0 on a
        ' mismatch, so 0 is read as "no header here".
        Dim charaDataHead As Integer = 0
        ' This is scratch space that is reused for every pattern check. Only charaDataHead holds the
        ' start of the current character.
        Dim dataHead As Integer = 0

        ' Offsets of the last, first and nick name markers in the open record, with 0 meaning not
        ' seen yet. All three must be nonzero before a name image is drawn.
        Dim indexLastNameHead As Integer = 0
        Dim indexFirstNameHead As Integer = 0
        Dim indexNickNameHead As Integer = 0


        ' Per-folder sequence numbers used in output names. For example, a counter of 7 gives
        ' name_0007.png. They restart at 0 on every click, and FileMode.Create overwrites any
        ' existing file with the same name.
        Dim counterFemale As Short = 0
        Dim counterMale As Short = 0

        ' False while searching for a record header. True from the header until the size pattern
        ' closes the record.
        Dim startFlag As Boolean = False

        Dim fileName As String = System.IO.Path.GetFileNameWithoutExtension(TextBox1.Text)

        'Galleryファイルりオープン
        Dim galleryfile As Byte() = System.IO.File.ReadAllBytes(TextBox1.Text)

        ' Stays empty until a sex marker is matched. A record that closes with an empty value is
        ' not written, and no counter advances.
        Dim sex As String = ""

        'キャラデータのヘッダを探す
        For i As Integer = 0 To galleryfile.Length - 1

            ' The header search runs only while no record is open. On the iteration that finds the
            ' header, startFlag turns True and the marker checks below also run at the same i.
            If startFlag = False Then
                If galleryfile(i) = _startPattern(0) Then
                    'キャラデータのパターンと一致しているかどうか
                    charaDataHead = i
                    For c As Integer = 0 To _startPattern.Length - 1
                        ' The bounds test comes first, so a partial pattern at the end of the file
                        ' counts as a mismatch instead of indexing past the array.
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _startPattern(c) Then
                            charaDataHead = 0
                            Exit For
                        End If
                    Next
                    'キャラデータのスタートポイントを記録
                    If charaDataHead <> 0 Then
                        startFlag = True
                    End If
                End If
            End If

            '開始位置が見つかった時
            If startFlag = True Then

                ' The two sex patterns differ only in their last byte, so the male pattern is
                ' tried only when the female one fails. A later sex marker in the same record
                ' overwrites an earlier one.
                If galleryfile(i) = _sexFemalePattern(0) Then
                    dataHead = i
                    For c As Integer = 0 To _sexFemalePattern.Length - 1
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _sexFemalePattern(c) Then
                            dataHead = 0
                            Exit For
                        End If
                    Next
                    If dataHead <> 0 Then
                        'メスキャラ
                        sex = "female"
                    Else
                        dataHead = i
                        For c As Integer = 0 To _sexMalePattern.Length - 1
                            If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _sexMalePattern(c) Then
                                dataHead = 0
                                Exit For
                            End If
                        Next
                        If dataHead <> 0 Then
                            'オスキャラ
                            sex = "male"
                        End If
                    End If

                End If

                'データ長位置
                If galleryfile(i) = _lastNamePattern(0) Then
                    ' A repeated marker within one record overwrites the stored offset, so the
                    ' last occurrence wins.
                    dataHead = i
                    For c As Integer = 0 To _lastNamePattern.Length - 1
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _lastNamePattern(c) Then
                            dataHead = 0
                            Exit For
                        End If
                    Next
                    If dataHead <> 0 Then
                        indexLastNameHead = dataHead
                    End If
                End If
                If galleryfile(i) = _firstNamePattern(0) Then
                    dataHead = i
                    For c As Integer = 0 To _firstNamePattern.Length - 1
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _firstNamePattern(c) Then
                            dataHead = 0
                            Exit For
                        End If
                    Next
                    If dataHead <> 0 Then
                        indexFirstNameHead = dataHead
                    End If
                End If
                If galleryfile(i) = _nickNamePattern(0) Then
                    dataHead = i
                    For c As Integer = 0 To _nickNamePattern.Length - 1
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _nickNamePattern(c) Then
                            dataHead = 0
                            Exit For
                        End If
                    Next
                    If dataHead <> 0 Then
                        indexNickNameHead = dataHead
                    End If
                End If

                'データの終端
                If galleryfile(i) = _sizePattern(0) Then
                    dataHead = i
                    For c As Integer = 0 To _sizePattern.Length - 1
                        If i + c >= galleryfile.Length OrElse galleryfile(i + c) <> _sizePattern(c) Then
                            dataHead = 0
                            Exit For
                        End If
                    Next
                    If dataHead <> 0 Then

                        ' Moves dataHead to the last byte of the size pattern so the slice below
                        ' includes the whole pattern. For example, header at 1000 and pattern at
                        ' 5000 give dataHead 5004, so Take(4005) copies bytes 1000 through 5004.
                        dataHead = dataHead + (_sizePattern.Length - 1) '+4はデータ長の分

                        '終端位置が見つかった時
                        '抽出
                        Dim charaData = galleryfile.Skip(charaDataHead).Take(dataHead - charaDataHead + 1).ToArray

                        Dim imageData As Byte()

                        If (indexLastNameHead <> 0) And (indexFirstNameHead <> 0) And (indexNickNameHead <> 0) Then
                            '名前取得
                            Dim lastNameBytes As Byte() = galleryfile.Skip(indexLastNameHead + _lastNamePattern.Length + 1).Take(indexFirstNameHead - (indexLastNameHead + _lastNamePattern.Length + 1)).ToArray
                            Dim lastname As String = System.Text.Encoding.UTF8.GetString(lastNameBytes)
                            Dim firstNameBytes As Byte() = galleryfile.Skip(indexFirstNameHead + _firstNamePattern.Length + 1).Take(indexNickNameHead - (indexFirstNameHead + _firstNamePattern.Length + 1)).ToArray
                            Dim firstname As String = System.Text.Encoding.UTF8.GetString(firstNameBytes)

                            ' A 252 by 352 white canvas with the last name drawn at y 5 and the
                            ' first name at y 45, in a bold 30-point font.
                            Dim bmp As Bitmap = New Bitmap(252, 352)
                            Dim fnt As Font = New Font("メイリオ", 30, FontStyle.Bold)
                            Dim g As Graphics = Graphics.FromImage(bmp)
                            g.FillRectangle(Brushes.White, 0, 0, 252, 352)
                            g.DrawString(lastname, fnt, Brushes.Black, 5, 5)
                            g.DrawString(firstname, fnt, Brushes.Black, 5, 45)

                            Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream
                            ' The image is encoded as PNG so that each output file begins with a
                            ' complete PNG image, with the record bytes appended after it.
                            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                            imageData = ms.ToArray
                            ms.Dispose()
                            g.Dispose()
                            fnt.Dispose()
                            bmp.Dispose()

                        Else
                            ' Used when any of the three name offsets is still 0.
                            imageData = My.Resources.Resource1.base
                        End If

                        If sex = "female" Then
                            ' The path is relative, so it depends on the folders that Form1_Load
                            ' created under the same working directory; this method does not
                            ' create them.
                            Using stream As New System.IO.FileStream("out\female\" & fileName & "_" & Format(counterFemale, "0000") & ".png", System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                stream.Write(imageData, 0, imageData.Length)
                                stream.Write(charaData, 0, charaData.Length)
                            End Using
                            counterFemale += 1
                        ElseIf sex = "male" Then
                            Using stream As New System.IO.FileStream("out\male\" & fileName & "_" & Format(counterMale, "0000") & ".png", System.IO.FileMode.Create, System.IO.FileAccess.Write)
                                stream.Write(imageData, 0, imageData.Length)
                                stream.Write(charaData, 0, charaData.Length)
                            End Using
                            counterMale += 1
                        End If

                        ' Clears the record state so the next header search starts fresh. Scanning
                        ' continues from the byte after i, and the header search resumes there.
                        indexLastNameHead = 0
                        indexFirstNameHead = 0
                        indexNickNameHead = 0
                        sex = ""
                        startFlag = False


                    End If
                End If

            End If


        Next

        ' Shown once, after the whole file has been scanned.
        MessageBox.Show("完了")

        Button1.Enabled = True
        Button2.Enabled = True
        TextBox1.Enabled = True

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        Dim ofd As OpenFileDialog = New OpenFileDialog()
        ' Only .png files are offered, which matches the input that Button1 reads.
        ofd.Filter = "PNG File|*.png"
        ofd.RestoreDirectory = True

        If ofd.ShowDialog() = DialogResult.OK Then
            TextBox1.Text = ofd.FileName
        End If

    End Sub


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The folders are created relative to the current working directory at startup, because
        ' the writes in Button1_Click assume they already exist.
        If System.IO.Directory.Exists("out") = False Then
            System.IO.Directory.CreateDirectory("out")
        End If

        If System.IO.Directory.Exists("out\female") = False Then
            System.IO.Directory.CreateDirectory("out\female")
        End If

        If System.IO.Directory.Exists("out\male") = False Then
            System.IO.Directory.CreateDirectory("out\male")
        End If

    End Sub

End Class
