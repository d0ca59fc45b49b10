' Automates one item listing through a web form in the embedded browser. On load it reads a
' Shift-JIS text file beside the executable, AES-decrypts it and splits it into the line array
' mbok_sinki_data_ukewatasi, then opens the listing page. Each main-frame DocumentCompleted event
' looks for known phrases in the page HTML and, steered by the genzaino_dousa state string, either
' fills fields or clicks a button found by its exact caption. Image uploads pass through a chain
' of three timers that paste a clipboard path into the file dialog. On close, a one-character
' status code is written to a second file beside the executable.
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

''=== 基本
Public Class Form1

#Region "変数宣言"

#Region "ファイル入出検索用"
    ''' <summary>
    ''' Holds the decoded HTML of the latest main-frame page with every double quote removed, so the
    ''' phrase checks in DocumentCompleted do not depend on attribute quoting.
    ''' </summary>
    Private htmlnaiyou As String        'WebBrowserページ検索用
    ''' <summary>
    ''' State string that picks which step runs when a page shared by several steps loads. The
    ''' values set in this class are "gazou", "gazou_up", "gazou_up_2", "souryou",
    ''' "souryou_nyuuryoku" and "setumei_nyuuryoku".
    ''' </summary>
    Private genzaino_dousa As String    '・・・1
    ''' <summary>
    ''' Index of the next image path in mbok_sinki_data_ukewatasi. It starts at 10 and
    ''' gazou_up_tuduki stops at 15, so at most the five paths in entries 10 to 14 are uploaded.
    ''' </summary>
    Private gazou_suuti As Integer = 10 'デフォルト（このままスタート）
    ''' <summary>
    ''' Set by Button1, by the stop-at-confirm setting (entry 37) or by entry 34. Once it is true,
    ''' the next DocumentCompleted stops Timer1 and does nothing else, and FormClosed reports "1"
    ''' unless syuppin_ok is also set.
    ''' </summary>
    Private teisi As Boolean = False    'True=「停止」状態
    ''' <summary>
    ''' Set only when the completion page appears, which makes FormClosed report "2".
    ''' </summary>
    Private syuppin_ok As Boolean = False
    ''' <summary>
    ''' Both the input file mbok_sin.txt and the result file re_mbok_sin.txt are resolved against
    ''' this folder.
    ''' </summary>
    Public exe_iti As String = System.Windows.Forms.Application.StartupPath '現在のEXE実行ファイルの置いてある場所の取得
    ''' <summary>
    ''' Untyped array with indices 0 to 38, filled one line per entry by tenkai. Entries are
    ''' converted implicitly where they are used: to Boolean in If tests, to numbers in Select Case
    ''' and Integer assignments, and to String for clipboard text.
    ''' </summary>
    Public mbok_sinki_data_ukewatasi(38)
#End Region

#End Region

#Region "暗号解除"
    ''=== AES暗号化・復号化を行うクラス

    ''' <summary>
    ''' AESで復号する
    ''' </summary>
    ''' <param name="str">復号する文字列</param>
    ''' <param name="key">復号キー</param>
    ''' <returns>復号された文字列</returns>
    Public Shared Function DecryptString(
            ByVal str As String, ByVal key As String) As String

        ' The key and the IV are both derived from the UTF-8 bytes of key through
        ' ResizeBytesArray. With RijndaelManaged defaults that gives a 32-byte key, a 16-byte IV,
        ' CBC mode and PKCS7 padding.
        Dim rijndael As New RijndaelManaged()
        Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
        rijndael.Key = ResizeBytesArray(keyBytes, rijndael.Key.Length)
        rijndael.IV = ResizeBytesArray(keyBytes, rijndael.IV.Length)

        ' The input must be Base64 text, or FormatException propagates to tenkai and then to
        ' Form1_Load.
        Dim strBytes As Byte() = Convert.FromBase64String(str)
        Dim ms As New MemoryStream(strBytes)

        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        Dim cs As New CryptoStream(ms, decryptor, CryptoStreamMode.Read)

        ' The plaintext is read back as UTF-8 text.
        Dim sr As New StreamReader(cs, Encoding.UTF8)
        Dim result As String = sr.ReadToEnd()

        '閉じる
        sr.Close()
        cs.Close()
        ms.Close()

        Return result
    End Function

    ''' <summary>
    ''' byte配列をサイズ変更する
    ''' </summary>
    ''' <param name="bytes">変更するbyte配列</param>
    ''' <param name="newSize">変更するサイズ</param>
    ''' <returns>サイズ変更されたbyte配列</returns>
    Private Shared Function ResizeBytesArray(
            ByVal bytes As Byte(), ByVal newSize As Integer) As Byte()
        ' Fits bytes into exactly newSize bytes, starting from a zero-filled array. A 10-byte key
        ' resized to 16 keeps its 10 bytes followed by six zeros. A 40-byte key resized to 32
        ' copies bytes 0 to 31, then XORs bytes 32 to 39 into positions 0 to 7.
        Dim newBytes(newSize - 1) As Byte
        ' Equal lengths fall into this branch, giving a straight copy.
        If bytes.Length <= newSize Then
            '拡張する時は0を入れる
            Dim i As Integer
            For i = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next i
        Else
            '短くする時は排他的論理和を計算する
            Dim j As Integer = 0
            Dim i As Integer
            For i = 0 To bytes.Length - 1
                ' XOR onto the zero start means the first pass simply copies; only bytes beyond
                ' newSize change earlier values.
                newBytes(j) = newBytes(j) Xor bytes(i)
                j += 1
                ' Wraps j back to 0 so the overflow bytes fold onto the start of the array.
                If newBytes.Length <= j Then
                    j = 0
                End If
            Next i
        End If
        Return newBytes
    End Function
#End Region
#Region "データ展開"

    ''' <summary>
    ''' Must run before anything reads mbok_sinki_data_ukewatasi. Line n of the decrypted text
    ''' becomes entry n-1. A file with more than 39 lines throws IndexOutOfRangeException, and
    ''' missing lines leave their entries Nothing.
    ''' </summary>
    Private Sub tenkai()
        Dim SR As New StreamReader(exe_iti & "\mbok_sin.txt", System.Text.Encoding.GetEncoding("shift_jis"))
        Dim nyuuryoku As String = SR.ReadToEnd
        SR.Close()
        nyuuryoku = DecryptString(nyuuryoku, "YOUR_DECRYPTION_KEY")
        Dim SR2 As New StringReader(nyuuryoku)
        Dim i As Integer = 0
        ' Peek returns -1 only at the end of the text, so a final line break does not add an extra
        ' empty entry.
        Do While SR2.Peek() > -1
            mbok_sinki_data_ukewatasi(i) = SR2.ReadLine()
            i = i + 1
        Loop

        ' Entry 0 is also typed into the title field by setumei_nyuuryoku.
        Me.Text = "[出品中]　" & mbok_sinki_data_ukewatasi(0) '商品名

        SR2.Close()
    End Sub

#End Region

#Region "読み込み or 閉じる"

    ''' <summary>
    ''' Writes the outcome for the calling program: "2" when the listing completed, "1" after a
    ''' stop, otherwise "3". This includes the Timer1 timeout close and the close from Form1_Load
    ''' when the input file is missing. syuppin_ok takes precedence over teisi.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Dim str As String

        If syuppin_ok Then  '完了して終了なら「２」
            str = "2"
        Else
            If teisi Then    '「停止」終了なら「１」・・・価格見直しなどでの終了
                str = "1"
            Else
                str = "3" '×でエラー終了の場合は「３」
            End If
        End If

        ' False means overwrite, so the file holds only this run's single character.
        Dim SW As New StreamWriter(exe_iti & "\re_mbok_sin.txt", False, System.Text.Encoding.GetEncoding("shift_jis"))
        SW.Write(str)
        SW.Close()

    End Sub

#End Region

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Activate()

        ' Without the input file the form shows an error and closes, and FormClosed then writes
        ' "3".
        If Not System.IO.File.Exists(exe_iti & "\mbok_sin.txt") Then
            MessageBox.Show("この実行ファイルは、単独では使用できません。", "エラー")
            Me.Close()
        Else
            tenkai()

            ' Set before navigating so the first form page starts the image step through
            ' gazou_kakunin.
            genzaino_dousa = "gazou" '・・・1
            ' Entry 5 is appended as the value of the c query parameter.
            WebBrowser1.Navigate("https://www.mbok.jp/_ex1?c=" & mbok_sinki_data_ukewatasi(5))
        End If
    End Sub

#Region "ページ遷移"

#Region "HasStringドキュメント内検索関数"
    ''' <summary>
    ''' Returns False for an empty word, whereas IndexOf("") would return 0 and report a match.
    ''' Otherwise it is a culture-sensitive substring test.
    ''' </summary>
    Public Shared Function HasString(ByVal target As String, _
        ByVal word As String) As Boolean

        If word = "" Then
            Return False
        End If

        If target.IndexOf(word) >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Drives the whole flow, one step per page load. The phrase checks run in a fixed order and
    ''' each matching branch exits, so only the first matching phrase on a page is acted on.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        ' Frames raise their own DocumentCompleted events with their own URL. Comparing that URL
        ' with the browser's URL keeps only the main page.
        If CType(sender, System.Windows.Forms.WebBrowser).Url.ToString <> e.Url.ToString Then Exit Sub 'メインフレーム以外は無視する

        ' A stop request takes effect here, at the next page load, not at the moment the button is
        ' pressed.
        If teisi Then '停止ボタンを押した後は以降動作させない
            Timer1.Stop()
            MessageBox.Show("停止しました。")
            Exit Sub
        End If

        '以降、HTML内容の検索
        Dim bytes() As Byte
        ' The raw page bytes are read so they can be decoded with the encoding the page itself
        ' declares.
        ReDim bytes(WebBrowser1.DocumentStream.Length - 1)
        WebBrowser1.DocumentStream.Read(bytes, 0, WebBrowser1.DocumentStream.Length)

        'ページのエンコードを指定して、文字列に変換する
        htmlnaiyou = System.Text.Encoding.GetEncoding(WebBrowser1.Document.Encoding).GetString(bytes)   'htmlの分解
        htmlnaiyou = htmlnaiyou.Replace("""", "")
        ' On the password prompt, entry 38 is pasted into the _pw field through the clipboard, the
        ' clipboard is cleared and Enter submits the form. The one-second SleepDoEvents pauses let
        ' focus and the paste take effect while messages keep flowing.
        If HasString(htmlnaiyou, "パスワードを再度入力してください") Then
            SleepDoEvents(1000)
            WebBrowser1.Document.All.Item("_pw").Focus()
            Clipboard.SetText(mbok_sinki_data_ukewatasi(38))
            SendKeys.Send("^v")
            SleepDoEvents(1000)
            Clipboard.Clear()
            SendKeys.Send("{ENTER}")
            Exit Sub
        End If

        ' The listing form page is reached at several stages, so genzaino_dousa picks the step.
        ' Any state value without a case here does nothing.
        If HasString(htmlnaiyou, "出品する商品の情報を入力してください") Then
            Select Case genzaino_dousa
                Case "gazou"
                    gazou_kakunin()
                Case "souryou"
                    souryou_kakunin()
                Case "setumei_nyuuryoku"
                    setumei_nyuuryoku()
            End Select
            Exit Sub
        End If

        ' The upload page returns after each image. "gazou_up" uploads the first image and
        ' "gazou_up_2" decides whether another follows.
        If HasString(htmlnaiyou, "掲載したい画像をアップロードしてください") Then
            Select Case genzaino_dousa
                Case "gazou_up"
                    gazou_up()
                Case "gazou_up_2"
                    gazou_up_tuduki()
            End Select
            Exit Sub
        End If
        'モバペイ取引関連
        If HasString(htmlnaiyou, "モバペイ取引における出品者の発送方法を変更します") Then
            Try
                WebBrowser1.Document.Forms(1).DomElement("s14").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(31))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s1").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(20))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s3").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(21))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s6").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(22))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s7").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(23))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s18").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(25))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s10").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(26))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s11").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(27))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s2").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(29))
            Catch
            End Try
            Try
                WebBrowser1.Document.Forms(1).DomElement("s12").Checked = Boolean.Parse(mbok_sinki_data_ukewatasi(30))
            Catch
            End Try
            ''======================================================================================
            botan_osu("　　　　　確　定　　　　　")
            Exit Sub
        End If

        ' The state is changed first so that the redisplayed listing form goes straight to
        ' setumei_nyuuryoku rather than repeating the image and shipping steps.
        If HasString(htmlnaiyou, "モバペイ取引での発送方法の変更が完了しました") Then
            genzaino_dousa = "setumei_nyuuryoku" '再表示後説明入力へ
            botan_osu("　　　　出品に戻る　　　　")
            Exit Sub
        End If


        '/=== 出品内容を確認してください ===
        If HasString(htmlnaiyou, "出品内容を確認してください") Then
            ' Entry 37 is converted to Boolean. When it is true the flow halts before the final
            ' submit, and teisi makes a later close report "1".
            If mbok_sinki_data_ukewatasi(37) Then   '「確認で停止」の場合
                Timer1.Stop()
                teisi = True
                MsgBox("「確認で停止」のため、最終画面で停止しました。", vbOKOnly + vbInformation, "停止 - 「確認で停止」設定")
                Exit Sub
            End If
            botan_osu("　　　　出品する　　　　")
            Exit Sub
        End If

        ' /=== 出品が完了しました ===
        If HasString(htmlnaiyou, "出品が完了しました") Then
            ' The completion page is the only place syuppin_ok is set, so FormClosed writes "2".
            syuppin_ok = True
            Me.Close()
            Exit Sub
        End If

        '/=== アイテム数が1000品に達 ===
        If HasString(htmlnaiyou, "アイテム数が1000品に達しているため、") Then
            ' Stops Timer1 but leaves the form open. teisi stays False, so closing afterwards
            ' reports "3".
            Timer1.Stop()
            MsgBox("出品数上限のため停止しました。")
            Exit Sub
        End If

    End Sub

#End Region

#Region "Sleep関数（DoEvents付き）"
    ''' <summary>
    ''' Sleeps in 100 ms slices and pumps messages after each one, so the browser and timers keep
    ''' running. The wait rounds up to whole slices: 1000 gives 10 slices, 250 gives 3 (300 ms), and
    ''' 0 or less gives none.
    ''' </summary>
    Public Sub SleepDoEvents(ByVal mSec As Long)
        Dim i As Long
        For i = 0 To mSec - 1 Step 100
            System.Threading.Thread.Sleep(100) '100mSecスリープ
            Application.DoEvents()
        Next
    End Sub
#End Region

#Region "画像アップロード"

    ''' <summary>
    ''' When entry 10 holds a path, the upload page is opened. Otherwise the flow continues on the
    ''' same page with the shipping check.
    ''' </summary>
    Private Sub gazou_kakunin()   'gazou・・・１
        If Not mbok_sinki_data_ukewatasi(gazou_suuti) = Nothing Then 'アップする画像がある
            genzaino_dousa = "gazou_up"
            botan_osu("　　画像アップロード　　")
            Exit Sub
        End If
        '以降アップする画像が無い場合
        genzaino_dousa = "souryou" '・・・2
        souryou_kakunin()
        Exit Sub

    End Sub

    ''' <summary>
    ''' Clicks the first INPUT whose value attribute equals name exactly, including the full-width
    ''' spaces in the captions. When nothing matches nothing is clicked, so no further page load
    ''' follows from this call.
    ''' </summary>
    Private Sub botan_osu(ByVal name As String)
        Dim i As Integer
        For i = 0 To WebBrowser1.Document.GetElementsByTagName("INPUT").Count - 1
            If WebBrowser1.Document.GetElementsByTagName("INPUT").Item(i).GetAttribute("value") = name Then
                WebBrowser1.Document.GetElementsByTagName("INPUT").Item(i).InvokeMember("click")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs after each upload page reload, by which point Timer_gazou_3 has already advanced
    ''' gazou_suuti. Reaching 15 means entries 10 to 14 were all sent, so the upload is finished.
    ''' </summary>
    Private Sub gazou_up_tuduki()      'gazou_up・・・3
        '写真アップロードの終わり（５ページ目）を超えていた場合
        If gazou_suuti = 15 Then   '( 10 +1 +2 +2）
            genzaino_dousa = "souryou"
            botan_osu("　　　　アップロードを完了　　　　")
            Exit Sub
        End If

        ' An empty next entry ends the upload early, and the finish button returns to the listing
        ' form in the "souryou" state.
        If Not mbok_sinki_data_ukewatasi(gazou_suuti) = Nothing Then
            gazou_up()
        Else
            genzaino_dousa = "souryou" '・・・2
            botan_osu("　　　　アップロードを完了　　　　")
        End If
    End Sub

    ''' <summary>
    ''' The path goes on the clipboard and Timer_gazou is started before the file input is clicked,
    ''' so the timer's tick can type into the file dialog that the click opens.
    ''' </summary>
    Private Sub gazou_up() 'gazou_up・・・3
        Clipboard.SetText(mbok_sinki_data_ukewatasi(gazou_suuti))
        'ファイルを開くダイアログ表示

        Timer_gazou.Start()
        WebBrowser1.Document.All.GetElementsByName("file").Item(0).InvokeMember("click")

    End Sub

    ''' <summary>
    ''' Sends Escape to dismiss any open dialog, then closes the form with a Cancel result.
    ''' FormClosed reports "3" unless teisi or syuppin_ok was set earlier.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        SendKeys.Send("{ESC}")
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' First link of the dialog chain: it pastes the path from the clipboard into the file dialog,
    ''' then hands over to the next timer.
    ''' </summary>
    Private Sub Timer_gazou_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_gazou.Tick
        Timer_gazou.Stop()
        SendKeys.Send("^V")
        Timer_gazou_2.Start()
    End Sub

    ''' <summary>
    ''' Enter confirms the file dialog with the pasted path.
    ''' </summary>
    Private Sub Timer_gazou_2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_gazou_2.Tick
        Timer_gazou_2.Stop()
        SendKeys.Send("{ENTER}")

        Timer_gazou_3.Start()
    End Sub

    ''' <summary>
    ''' Last link: it presses the page's upload button and advances gazou_suuti. The state is set so
    ''' the reloaded upload page goes to gazou_up_tuduki.
    ''' </summary>
    Private Sub Timer_gazou_3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_gazou_3.Tick

        Timer_gazou_3.Stop()
        genzaino_dousa = "gazou_up_2"
        botan_osu("　　　アップロード　　　")

        '写真が５つ超えた場合用
        gazou_suuti = gazou_suuti + 1

    End Sub

#End Region

#Region "送料確認"
    ''' <summary>
    ''' Any true entry among 20 to 31 means the shipping methods must change, so the change page is
    ''' opened. Otherwise the description step runs on the current page. The entries must convert to
    ''' Boolean; Nothing counts as False.
    ''' </summary>
    Private Sub souryou_kakunin()
        Dim i As Integer
        For i = 20 To 31
            If mbok_sinki_data_ukewatasi(i) Then     '20～31の何かがTrueの場合
                genzaino_dousa = "souryou_nyuuryoku"
                botan_osu("変更する")
                Exit Sub
            End If
        Next
        setumei_nyuuryoku()
    End Sub
#End Region

#Region "説明入力"

    ''' <summary>
    ''' Fills the main listing form from the entries and then clicks the next-step button. Any
    ''' exception shows a message box and leaves the page without clicking, so the flow waits there.
    ''' </summary>
    Private Sub setumei_nyuuryoku()

        Try

            With WebBrowser1.Document
                WebBrowser1.Document.All.Item("ttl").InnerText = mbok_sinki_data_ukewatasi(0)   'タイトル入力

                ' Four casings of the br tag are normalised and then turned into CRLF, so a
                ' single-line description can carry line breaks. Other spellings such as "<br />"
                ' are left as they are.
                Dim setumei As String = mbok_sinki_data_ukewatasi(2)
                setumei = setumei.Replace("<bR>", "<br>")
                setumei = setumei.Replace("<Br>", "<br>")
                setumei = setumei.Replace("<BR>", "<br>")
                setumei = setumei.Replace("<br>", vbCrLf)

                .All.Item("cmt").InnerText = setumei    '説明入力

                '免責事項設定
                With WebBrowser1.Document.Forms(1).DomElement("retry_init")
                    ' Entry 18 is used directly as the option index. fireEvent("onchange") runs
                    ' the page's own change handlers, which assigning the index does not trigger.
                    .selectedindex = mbok_sinki_data_ukewatasi(18)    '意図しない再出品の見送り
                    .fireEvent("onchange")
                End With
                '--------------------------------------------------------'

                .All.Item("item_num").InnerText = mbok_sinki_data_ukewatasi(19)
                ' Maps entry 3 to an option index of the wei select. 50, 100, 150, 250 and 500
                ' give indexes 1 to 5, and 1 to 30 give indexes 6 to 18; for example 250 gives 4
                ' and 2 gives 7. Any other value leaves the select untouched.
                Select Case mbok_sinki_data_ukewatasi(3)
                    Case 50
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 1
                            .fireEvent("onchange")
                        End With
                    Case 100
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 2
                            .fireEvent("onchange")
                        End With
                    Case 150
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 3
                            .fireEvent("onchange")
                        End With
                    Case 250
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 4
                            .fireEvent("onchange")
                        End With
                    Case 500
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 5
                            .fireEvent("onchange")
                        End With

                    Case 1
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 6
                            .fireEvent("onchange")
                        End With
                    Case 2
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 7
                            .fireEvent("onchange")
                        End With
                    Case 4
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 8
                            .fireEvent("onchange")
                        End With
                    Case 6
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 9
                            .fireEvent("onchange")
                        End With
                    Case 8
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 10
                            .fireEvent("onchange")
                        End With
                    Case 11
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 11
                            .fireEvent("onchange")
                        End With
                    Case 12
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 12
                            .fireEvent("onchange")
                        End With

                    Case 14
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 13
                            .fireEvent("onchange")
                        End With
                    Case 16
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 14
                            .fireEvent("onchange")
                        End With
                    Case 18
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 15
                            .fireEvent("onchange")
                        End With
                    Case 21
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 16
                            .fireEvent("onchange")
                        End With
                    Case 25
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 17
                            .fireEvent("onchange")
                        End With
                    Case 30
                        With WebBrowser1.Document.Forms(1).DomElement("wei")
                            .selectedindex = 18
                            .fireEvent("onchange")
                        End With

                End Select

                ' Maps entry 4 to the siz select: 60 gives 1 up to 170 giving 7, for example 120
                ' gives 4. Unlisted values change nothing.
                Select Case mbok_sinki_data_ukewatasi(4)
                    Case 60
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 1
                            .fireEvent("onchange")
                        End With
                    Case 80
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 2
                            .fireEvent("onchange")
                        End With
                    Case 100
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 3
                            .fireEvent("onchange")
                        End With
                    Case 120
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 4
                            .fireEvent("onchange")
                        End With
                    Case 140
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 5
                            .fireEvent("onchange")
                        End With

                    Case 160
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 6
                            .fireEvent("onchange")
                        End With
                    Case 170
                        With WebBrowser1.Document.Forms(1).DomElement("siz")
                            .selectedindex = 7
                            .fireEvent("onchange")
                        End With

                End Select

                '追記消し----------------------------------------------------------
                If mbok_sinki_data_ukewatasi(32) Then
                    ' t2 follows entry 32 here, but an entry 36 of "1" later forces it to be
                    ' checked.
                    WebBrowser1.Document.Forms(1).DomElement("t2").Checked = True
                Else
                    WebBrowser1.Document.Forms(1).DomElement("t2").Checked = False
                End If
                '開始価格-------------------------------------------------------------

                .All.Item("pri").InnerText = mbok_sinki_data_ukewatasi(7)   '現在の価格中で一番低い設定の入力
                '選択された場合のみ
                WebBrowser1.Document.All("item_condition").SetAttribute("value", mbok_sinki_data_ukewatasi(35))
                ' Entries 35 and 36 are written as field values.
                WebBrowser1.Document.All("ship_fee_free_flg").SetAttribute("value", mbok_sinki_data_ukewatasi(36))
                If mbok_sinki_data_ukewatasi(36) = "1" Then
                    WebBrowser1.Document.Forms(1).DomElement("t2").Checked = True
                End If

            ' "0" in entry 1 leaves upri empty instead of typing a zero.
            If mbok_sinki_data_ukewatasi(1) = "0" Then
            Else
                .All.Item("upri").InnerText = mbok_sinki_data_ukewatasi(1)   '上−円単位の入力
            End If
                '出品期間------------------------------------------------------
                Dim SC As Integer = mbok_sinki_data_ukewatasi(9)
                If SC = 0 Then  '0の場合そのまま
                Else
                    Try
                        Dim y As Integer
                        For y = 0 To WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                            If WebBrowser1.Document.GetElementsByTagName("SELECT").Item(y).GetAttribute("name") = "period" Then
                                WebBrowser1.Document.GetElementsByTagName("SELECT").Item(y).SetAttribute("VALUE", SC)
                            End If
                        Next y
                    Catch ex As Exception
                    End Try
                End If

                ' A nonzero entry 8 is written into the hour select. When it is 0, the hour is set
                ' to 0 unless entry 33 is true, in which case the select is left as the page had
                ' it.
                Dim SJ As Integer = mbok_sinki_data_ukewatasi(8)
                If SJ = 0 Then
                    If mbok_sinki_data_ukewatasi(33) Then   '翌日配送の場合。効かないので、取りあえず設定された値を入れて次進む
                    Else
                        '時は必ず0  下段に
                        Try
                            Dim x3 As Integer
                            For x3 = 0 To WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                                If WebBrowser1.Document.GetElementsByTagName("SELECT").Item(x3).GetAttribute("name") = "hour" Then
                                    WebBrowser1.Document.GetElementsByTagName("SELECT").Item(x3).SetAttribute("VALUE", 0)
                                End If
                            Next x3
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    Try
                        Dim x3 As Integer
                        For x3 = 0 To WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                            If WebBrowser1.Document.GetElementsByTagName("SELECT").Item(x3).GetAttribute("name") = "hour" Then
                                WebBrowser1.Document.GetElementsByTagName("SELECT").Item(x3).SetAttribute("VALUE", SJ)
                            End If
                        Next x3
                    Catch ex As Exception
                    End Try
                End If


                ' When entry 34 is true, the filled form is left on screen for manual completion
                ' and teisi is set, so closing reports "1".
                If mbok_sinki_data_ukewatasi(34) Then
                    Timer1.Stop()
                    teisi = True
                    MsgBox("販売済み再出品のため、停止しました。" & vbCrLf & vbCrLf & "項目を確認し、以降は手動で出品を完了させてください。", vbOKOnly, "停止")
                Else
                    botan_osu("　　　　　次　へ　　　　　")
                End If
            End With

        Catch ex As Exception
            MsgBox("説明入力エラー")
        End Try

    End Sub

#End Region

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Only sets the flag. DocumentCompleted reacts at the next page load, and any timer step
        ' already running still completes.
        teisi = True
    End Sub
End Class
