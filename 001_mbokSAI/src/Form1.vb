Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Security.Cryptography
Imports System.ComponentModel

''' <summary>
''' The form carries out one relisting run for a single item. Load reads and decrypts the data file
''' and opens the item's relist page. Each finished page load then goes to DocumentCompleted, which
''' recognises the page by a fixed phrase in its text and fills in or clicks the matching form. The
''' result code is written out when the form closes.
''' </summary>
Public Class Form1
    Dim kantan_navi As Byte = 1
    Private nokori As Integer
    Private peji As Integer
    ''' <summary>
    ''' Stop flag. Button1 sets it, and so do the item-limit page and the stop-at-confirmation
    ''' setting. DocumentCompleted checks it before any page handling, and FormClosed reports it as
    ''' result "1" unless the relist already succeeded.
    ''' </summary>
    Private teisi As Boolean = False
    Private dousa_furagu As Byte
    ''' <summary>
    ''' Raw HTML of the last loaded page with every double-quote character removed. The marker
    ''' searches and the InStr/Substring offsets in syuppin_2 rely on attributes appearing without
    ''' quotes, for example href=address&gt; rather than href="address"&gt;.
    ''' </summary>
    Dim htmlnaiyou As String
    Private saisyuppin_kaisuu As Integer
    Private furagu_sentaku As Boolean = False
    Private dg_check As Integer
    Private syutokuji_jidounyuuryoku As Boolean = False
    Private doc As HtmlDocument
    Private gosadou_bousi As Boolean = False
    Private byousuu As Integer
    ''' <summary>
    ''' Set only when the "accepted" page is seen. FormClosed then writes "2", which takes priority
    ''' over the stop flag.
    ''' </summary>
    Dim syuppin_ok As Boolean
    Dim sai_id As String
    Dim sai_taitoru As String
    ''' <summary>
    ''' The sai_ fields come from slots 1 to 10 of the decrypted data file in tenkai. Each is
    ''' converted late-bound from its text line, so a non-numeric line in a numeric slot throws
    ''' during tenkai.
    ''' </summary>
    Dim sai_kakaku As Integer
    Dim sai_sokketu As Integer
    Dim sai_hi As Integer
    Dim sai_ji As Integer
    Dim sai_kaisuu As Byte
    Dim sai_kosuu As Byte
    Dim sai_kosuuhenkou As Boolean = False
    ''' <summary>
    ''' Holds the condition label text until syuppin_2 rewrites it to the site's code 1 to 6. "99"
    ''' means leave the page's condition unchanged.
    ''' </summary>
    Dim sai_jyoutai_suuti As String
    ''' <summary>
    ''' Holds the shipping-fee label until syuppin_2 rewrites it to 0 or 1. "99" means leave the
    ''' page's setting unchanged.
    ''' </summary>
    Dim sai_souryou_suuti As String
    Dim taima_era_5 As Byte
    Dim taima_era_6 As Byte
    Dim saisyuppin_erra_kaisuu As Byte
    Dim taima_kaisuu As Byte
    Dim kakaku As Integer
    Dim check_iti = New List(Of Boolean)
    Dim settei_jikan As Integer
    Dim settei_hiniti As Integer
    Dim run As New Random(1000)
    Dim sin_jikan As Byte
    Dim sin_hiniti As Byte
    Dim kensaku_retu As Integer = 0
    Dim kensaku_1kai As Integer = 0
    Dim login As Byte = 0
    Dim zensakujyo_furagu As Byte = 1
    Dim kidoutyuu As Boolean = False
    Dim stop_bousi As Integer
    Dim hassou_syutoku_genzai As Integer
    Dim hassou_syutoku_yotei As Integer
    ''' <summary>
    ''' When True and the previous shipping letters differ from the current ones, syuppin_2 detours
    ''' through the shipping-method change page before filling the form. hassou_houhou_henkou clears
    ''' it afterwards, so the detour happens at most once.
    ''' </summary>
    Dim hassou_narabikae As Boolean = False
    ''' <summary>
    ''' Shipping letters wanted for this run (A to I). hassou_houhou_henkou normalises them to
    ''' half-width upper case and maps each letter to one checkbox.
    ''' </summary>
    Dim hassou_konkai As String
    Dim hassou_zenkai As String
    Dim hassou_zenbu_syutoku As Boolean = False
    Dim syutoku_jyun As Integer
    ''' <summary>
    ''' True means the description is rebuilt from the public item page, with image emoji converted.
    ''' False means it is taken from the relist form's own textarea.
    ''' </summary>
    Dim mbok_i_emoji As Boolean
    ''' <summary>
    ''' 0 checks the t2 payment checkbox and 1 unchecks it. Any other value leaves the box as the
    ''' page set it.
    ''' </summary>
    Dim mobapei_sentaku As Integer
    ''' <summary>
    ''' Only consulted when the buy-now price is the 99999999 sentinel. It decides whether the
    ''' buy-now field is emptied or left alone.
    ''' </summary>
    Dim sokketu_kesu As Boolean
    ''' <summary>
    ''' Selects how the period and hour dropdowns are set. True writes the option value directly.
    ''' False picks an index and fires onchange.
    ''' </summary>
    Dim nitiji_sin_housiki As Boolean
    Dim setumei_zensakujyo As Boolean
    ''' <summary>
    ''' A non-empty value enables the search-and-replace pass over the description. VB compares
    ''' Nothing and "" as equal, so an empty line in the data file disables it.
    ''' </summary>
    Dim mbok_kakikae As String
    Dim setumei_sentou As String
    Dim setumei_matubi As String
    Dim mbok_kakikae_moto As String
    Dim mbok_kakikae_henkou_go As String
    Dim mbok_kakikae_hankaku As Boolean
    Dim mbok_kakikae_br As Boolean
    ''' <summary>
    ''' When True, the run halts on the final confirmation page instead of clicking the relist
    ''' button. It is read from slot 24, which may be absent from the data file.
    ''' </summary>
    Dim saisyuu_teisi As Boolean
    Dim gyousuu As Integer
    Dim suuti_eiji As Boolean
    Dim hyouji_kirikae As Byte
    ''' <summary>
    ''' Folder holding the exchange files. mbok_sai.txt is the encrypted input, and it is deleted
    ''' when the form closes. re_mbok_sai.txt receives the one-character result code.
    ''' </summary>
    Public exe_iti As String = System.Windows.Forms.Application.StartupPath
    ''' <summary>
    ''' One slot per decrypted line, indexes 0 to 40. Slot 0 is the item id used in the start
    ''' address, and slot 23 is the text pasted into the password page. A data file with more than
    ''' 41 lines throws IndexOutOfRangeException in tenkai.
    ''' </summary>
    Public mbok_sai_data_ukewatasi(40) As Object

    ''' <summary>
    ''' Decrypts Base64 text with RijndaelManaged at its default settings. The same key bytes are
    ''' stretched or folded to fill both the key and the IV. For example, an 8-byte UTF-8 key
    ''' becomes a 32-byte key (the 8 bytes then 24 zeros) and a 16-byte IV (the 8 bytes then 8
    ''' zeros). Invalid Base64 throws FormatException, and nothing here catches it.
    ''' </summary>
    Public Shared Function DecryptString(str As String, _
                                          key As String) As String
        'RijndaelManagedオブジェクトを作成
        Dim rijndael As New RijndaelManaged()
        '共有キーと初期化ベクタを作成
        Dim bytesKey As Byte() = Encoding.UTF8.GetBytes(key)
        'keyを共有キーとして使用できるように、サイズを調整する
        rijndael.Key = ResizeBytesArray(bytesKey, rijndael.Key.Length)
        '初期化ベクタもkeyからサイズを調整して作成
        rijndael.IV = ResizeBytesArray(bytesKey, rijndael.IV.Length)
        'Base64で文字列をbyte配列に戻す
        Dim bytesStr As Byte() = Convert.FromBase64String(str)
        '複合化する
        Dim msDecrypt As New MemoryStream(bytesStr)
        ' The decryptor captures the Key and IV at creation, so both must be assigned before this
        ' call.
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        Dim csDecrypt As New CryptoStream(msDecrypt, _
            decryptor, CryptoStreamMode.Read)
        ' ReadToEnd pulls every block through the CryptoStream, and padding is removed at the end
        ' of the stream. The plaintext is read as UTF-8, which must match how the data file was
        ' encrypted.
        Dim srDecrypt As New StreamReader(csDecrypt, Encoding.UTF8)
        Dim result As String = srDecrypt.ReadToEnd()
        '閉じる
        srDecrypt.Close()
        csDecrypt.Close()
        msDecrypt.Close()
        Return result
    End Function

    ''' <summary>
    ''' Fits a byte array to newSize. Shorter or equal input is copied to the front and padded with
    ''' zeros. Longer input is folded by XOR, wrapping back to index 0. For example, 5 bytes into 2
    ''' gives (b0 Xor b2 Xor b4, b1 Xor b3).
    ''' </summary>
    Private Shared Function ResizeBytesArray( _
            bytes As Byte(), newSize As Integer) As Byte()
        Dim newBytes As Byte() = New Byte(newSize - 1) {}
        ' The equal-length case takes this branch, so the result is a plain copy.
        If bytes.Length <= newSize Then
            'もともとの配列の方が小さい時
            'newBytesの後ろの方に、0を追加する
            For i As Integer = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next
        Else
            'newBytesの要素が埋まると、最初に戻る
            Dim j As Integer = 0
            For i As Integer = 0 To bytes.Length - 1
                ' newBytes starts all zero, so the first pass is a copy and later passes XOR onto
                ' it.
                newBytes(j) = newBytes(j) Xor bytes(i)
                j += 1
                If j >= newBytes.Length Then
                    j = 0
                End If
            Next
        End If
        Return newBytes
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Without the data file there is nothing to relist. Exit Sub keeps tenkai from trying to
        ' open it.
        If Not File.Exists(exe_iti & "\mbok_sai.txt") Then
            MessageBox.Show("この実行ファイルは、単独では使用できません。", "エラー")
            Me.Close()
            Exit Sub
        End If

        Activate()
        ' tenkai must run before Navigate, because the start address is built from slot 0, which
        ' tenkai fills.
        tenkai()
        ' Opens the relist entry page for the item. Every later page load in the run comes back
        ' through DocumentCompleted.
        WebBrowser1.Navigate("https://www.mbok.jp/_ia_r?i=" & mbok_sai_data_ukewatasi(0))

    End Sub
    ''' <summary>
    ''' Reads the data file as Shift-JIS (its Base64 text is plain ASCII), decrypts it, and stores
    ''' each line in the next slot. It then converts the slots into typed fields. Slots 23, 25 and
    ''' 26 stay as text. Slot 0 is used directly by Load.
    ''' </summary>
    Private Sub tenkai()

        Dim Reader = New StreamReader(exe_iti & "\mbok_sai.txt", System.Text.Encoding.GetEncoding("shift_jis"))
        Dim cripted_src As String = Reader.ReadToEnd()
        Reader.Close()
        Dim key As String = "Dje4OUsr"
        cripted_src = DecryptString(cripted_src, key)
        Dim br As System.IO.StringReader = New System.IO.StringReader(cripted_src)
        Dim zz As Integer = 0
        ' Peek returns -1 only at the end of the text, so every line, including empty ones, takes
        ' a slot in order.
        Do While br.Peek() > -1

            mbok_sai_data_ukewatasi(zz) = br.ReadLine()
            zz += 1
        Loop

        sai_kakaku = mbok_sai_data_ukewatasi(1)
        sai_sokketu = mbok_sai_data_ukewatasi(2)
        sai_hi = mbok_sai_data_ukewatasi(3)
        sai_ji = mbok_sai_data_ukewatasi(4)
        ' sai_kaisuu and sai_kosuu are Byte, so a line above 255 makes this conversion throw
        ' OverflowException.
        sai_kaisuu = mbok_sai_data_ukewatasi(5)
        sai_kosuu = mbok_sai_data_ukewatasi(6)
        ' Boolean slots expect text that converts to Boolean, such as "True" or "False". Any other
        ' text throws InvalidCastException here.
        sai_kosuuhenkou = mbok_sai_data_ukewatasi(7)
        sai_taitoru = mbok_sai_data_ukewatasi(8)
        sai_jyoutai_suuti = mbok_sai_data_ukewatasi(9)
        sai_souryou_suuti = mbok_sai_data_ukewatasi(10)
        mbok_i_emoji = mbok_sai_data_ukewatasi(11)
        mobapei_sentaku = mbok_sai_data_ukewatasi(12)
        sokketu_kesu = mbok_sai_data_ukewatasi(13)
        nitiji_sin_housiki = mbok_sai_data_ukewatasi(14)
        setumei_zensakujyo = mbok_sai_data_ukewatasi(15)
        mbok_kakikae = mbok_sai_data_ukewatasi(16)
        setumei_sentou = mbok_sai_data_ukewatasi(17)
        setumei_matubi = mbok_sai_data_ukewatasi(18)
        mbok_kakikae_moto = mbok_sai_data_ukewatasi(19)
        mbok_kakikae_henkou_go = mbok_sai_data_ukewatasi(20)
        mbok_kakikae_hankaku = mbok_sai_data_ukewatasi(21)
        mbok_kakikae_br = mbok_sai_data_ukewatasi(22)
        ' Slot 24 alone is guarded. A missing line (Nothing) converts to False, and text that
        ' cannot convert is caught and also gives False.
        Try
            saisyuu_teisi = mbok_sai_data_ukewatasi(24)
        Catch
            saisyuu_teisi = False
        End Try
        hassou_zenkai = mbok_sai_data_ukewatasi(25)
        hassou_konkai = mbok_sai_data_ukewatasi(26)
        hassou_narabikae = mbok_sai_data_ukewatasi(27)

        ' Puts the item title in the window caption so the user can see which listing is being
        ' relisted.
        Me.Text = "[再出品中]　" & sai_taitoru
        br.Close()

    End Sub
    ''' <summary>
    ''' Routes each completed page by searching its text for a fixed phrase. The first matching
    ''' branch wins, and most branches end with one click that triggers the next load. The stop flag
    ''' is checked before any of this, so a stop takes effect at the next page, not mid-page.
    ''' </summary>
    Private Sub WebBrowser1_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        ' Frames raise their own DocumentCompleted. Only the event whose address equals the
        ' browser's top-level address is handled, so each page is processed once.
        If CType(sender, WebBrowser).Url.ToString = e.Url.ToString Then

            If teisi = True Then
                ' With stop-at-confirmation active, teisi is already True after the confirmation
                ' page. Later loads are then ignored silently rather than showing this message
                ' again.
                If saisyuu_teisi = False Then
                    MessageBox.Show("停止しました。")
                    Exit Sub
                End If
            Else
                ' Reads the whole response from DocumentStream and decodes it with the page's
                ' declared encoding. This gives the HTML as received, rather than the browser's
                ' rebuilt DOM.
                Dim buf() As Byte
                ReDim buf(CInt(WebBrowser1.DocumentStream.Length - 1))
                WebBrowser1.DocumentStream.Read(buf, 0, CInt(WebBrowser1.DocumentStream.Length))
                htmlnaiyou = Encoding.GetEncoding(WebBrowser1.Document.Encoding).GetString(buf)
                htmlnaiyou = htmlnaiyou.Replace("""", "")
                ' Password re-entry page. The text in slot 23 is placed on the clipboard and
                ' pasted with Ctrl+V into the focused _pw field, then Enter submits it. This
                ' replaces whatever was on the user's clipboard, and the form must have focus for
                ' SendKeys to reach the page.
                If HasString(htmlnaiyou, "パスワードを再度入力してください") Then
                    ' The one-second pause keeps the UI pumping while the page settles before the
                    ' field is focused. Other events, including DocumentCompleted, can run during
                    ' the wait.
                    SleepDoEvents(1000)
                    WebBrowser1.Document.All("_pw").Focus()
                    'PasteStringをクリップボードに
                    Clipboard.SetText(mbok_sai_data_ukewatasi(23))
                    'クリップボードから貼り付け
                    SendKeys.Send("^v")
                    SleepDoEvents(1000)
                    Clipboard.Clear()
                    SendKeys.Send("{ENTER}")
                    Exit Sub

                ElseIf HasString(htmlnaiyou, "下記の商品を再出品します。") Then

                    ' Relist input page: syuppin_2 fills every field and clicks either the
                    ' shipping-change button or the relist button.
                    syuppin_2()
                    Exit Sub

                ElseIf HasString(htmlnaiyou, "モバペイ取引における出品者の発送方法を変更します") Then

                    ' Shipping-method change page, reached only through the detour at the start of
                    ' syuppin_2.
                    hassou_houhou_henkou()
                    Exit Sub

                ElseIf HasString(htmlnaiyou, "モバペイ取引での発送方法の変更が完了しました") Then

                    ' After the shipping change, this returns to the relist form, which arrives
                    ' again at the syuppin_2 branch with the detour flag now cleared. Button
                    ' labels are matched exactly, including the full-width spaces.
                    botan_osu("　　　　出品に戻る　　　　")
                    Exit Sub

                ElseIf HasString(htmlnaiyou, "再出品内容を確認してください。") Then
                    ' Final confirmation page. With stop-at-confirmation set, teisi is raised so
                    ' no later page is handled, and the run waits for the user. Otherwise the
                    ' confirm button is clicked.
                    If saisyuu_teisi Then
                        teisi = True
                        MsgBox("「確認で停止」のため、最終画面で停止しました。", MsgBoxStyle.Information, "停止 - 「確認で停止」設定")
                    Else
                        botan_osu("　　　　再出品する　　　　")

                    End If

                ElseIf HasString(htmlnaiyou, "再出品を受け付けました") Then
                    ' Relist accepted. Closing the form runs Closing (which deletes the input
                    ' file) and then FormClosed (which writes "2").
                    syuppin_ok = True
                    Me.Close()
                    Exit Sub
                ElseIf HasString(htmlnaiyou, "アイテム数が1000品に達しているため、") Then
                    ' Listing limit reached. The form stays open, and FormClosed later writes "1"
                    ' because teisi is set.
                    teisi = True
                    MsgBox("出品数上限のため停止しました。")

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Plain substring test. An empty word returns False, unlike IndexOf(""), which would report a
    ''' match at 0. A Nothing target throws NullReferenceException. IndexOf with one string argument
    ''' compares using the current culture.
    ''' </summary>
    Public Shared Function HasString(ByVal target As String, ByVal word As String) As Boolean

        'strtargetの中にstrwordが存在するときTrue
        If word = "" Then
            Return False
        Else
            If target.IndexOf(word) >= 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Waits about mSec milliseconds in 100 ms slices, calling DoEvents after each slice so the
    ''' window and browser stay responsive. Partial slices round up: 1000 gives 10 slices, 250 gives
    ''' 3 (300 ms), and 0 or less gives none.
    ''' </summary>
    Public Sub SleepDoEvents(ByVal mSec As Long)
        Dim i As Long
        For i = 0 To mSec - 1 Step 100
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Clicks the first INPUT whose value attribute equals name exactly. If none matches, nothing
    ''' is clicked, no new page loads, and the run stays on the current page.
    ''' </summary>
    Private Sub botan_osu(name As String)
        Dim n As Integer
        Dim m As Integer
        n = WebBrowser1.Document.GetElementsByTagName("INPUT").Count - 1
        For m = 0 To n
            If WebBrowser1.Document.GetElementsByTagName("INPUT")(m).GetAttribute("value") = name Then
                WebBrowser1.Document.GetElementsByTagName("INPUT")(m).InvokeMember("click")
                Exit Sub
            End If

        Next


    End Sub
    ''' <summary>
    ''' Fills the relist form. First comes the optional shipping-method detour. Then the description
    ''' is built: it is fetched or read, shortened if its Shift-JIS size exceeds 1000 bytes, and
    ''' passed through replace, clear, prefix and suffix. Next it writes price, title, buy-now
    ''' price, period, hour, retries, quantity, payment, condition and shipping fee, and finally
    ''' clicks the relist button.
    ''' </summary>
    Private Sub syuppin_2()

        If hassou_narabikae = True Then
            ' The detour is needed only when the shipping letters changed since the last run.
            ' hassou_houhou_henkou copies konkai into zenkai and clears the flag, so the return
            ' visit falls through to the normal fill.
            If hassou_zenkai <> hassou_konkai Then
                If sai_souryou_suuti = "出品者負担" Then
                    ' The seller-pays flag is set before leaving the form, so the choice survives
                    ' the trip through the shipping page.
                    WebBrowser1.Document.All("ship_fee_free_flg").SetAttribute("value", 1)
                End If
                dousa_furagu = 5
                Dim n As Integer
                Dim m As Integer

                n = WebBrowser1.Document.GetElementsByTagName("INPUT").Count - 1

                For m = 0 To n

                    If WebBrowser1.Document.GetElementsByTagName("INPUT")(m).GetAttribute("value") = "変更する" Then

                        WebBrowser1.Document.GetElementsByTagName("INPUT")(m).InvokeMember("click")

                        Exit Sub
                    End If

                Next

                ' Returns even when no "変更する" button exists. The form is then left unfilled and
                ' nothing is submitted.
                Exit Sub
            End If
        End If
        Dim setumeibun As String
        Dim buf() As Byte
        ' Cached for the many field writes below. It refers to the same page as
        ' WebBrowser1.Document.
        doc = WebBrowser1.Document
        ReDim buf(CInt(WebBrowser1.DocumentStream.Length - 1))
        WebBrowser1.DocumentStream.Read(buf, 0, CInt(WebBrowser1.DocumentStream.Length))
        htmlnaiyou = Encoding.GetEncoding(WebBrowser1.Document.Encoding).GetString(buf)
        htmlnaiyou = htmlnaiyou.Replace("""", "")
        Try

            Dim kaisi As Integer
            Dim itemdesuu As Integer

            If mbok_i_emoji Then

                ' InStr is 1-based and returns 0 when the text is absent. InStr with a start of 0
                ' then throws, and the outer Catch falls back to the textarea's value.
                kaisi = InStr(htmlnaiyou, "https://www.mbok.jp/_i?i=")

                itemdesuu = InStr(kaisi, htmlnaiyou, "アイテムページへ戻る") - kaisi

                ' Substring is 0-based, so the start is kaisi - 1. The length itemdesuu - 1 stops
                ' before the '>' that ends the unquoted href. For example, with the address at 10
                ' and the link text at 40, itemdesuu is 30 and Substring(9, 29) covers positions
                ' 10 to 38.
                Dim ItemURL As String = htmlnaiyou.Substring(kaisi - 1, itemdesuu - 1)
                Dim wclient As New WebClient
                'ページ読み込み

                Dim stream As Stream = wclient.OpenRead(ItemURL)
                'ここで文字コード指定
                Dim sr As New StreamReader(stream, Encoding.GetEncoding("Shift_JIS"))
                Dim st As String = sr.ReadToEnd()

                sr.Close()
                stream.Close()

                st = st.Replace("""", "")
                kaisi = InStr(st, "商品説明</")
                ' The description sits after the heading, inside an element whose attribute ends
                ' in "descript>" once quotes are stripped. Searching from the heading skips any
                ' earlier match.
                kaisi = InStr(kaisi, st, "descript>")


                itemdesuu = InStr(kaisi, st, "</div>") - kaisi
                ' "descript>" is 9 characters. The 0-based start kaisi + 8 is the first character
                ' after it, and itemdesuu - 9 stops just before "</div>". For example, with the
                ' marker at 100 and "</div>" at 150, the text runs from position 109 to 149.
                setumeibun = st.Substring(kaisi + 8, itemdesuu - 9)
                setumeibun = setumeibun.Replace("<br>", vbCrLf)
                setumeibun = setumeibun.Trim

                ' emoji_henkan turns emoji image tags into single characters and decodes &amp;,
                ' &lt; and &gt;, so the text is ready to place in the textarea.
                setumeibun = emoji_henkan(setumeibun)
                Dim setumei As String
                ' LenB counts Shift-JIS bytes. Above 1000, full-width letters, digits and symbols
                ' are narrowed to half-width using the Japanese locale (1041), which halves their
                ' size, so "ＡＢＣ" (6 bytes) becomes "ABC" (3). Narrowing turns the full-width wave
                ' into "~", so it is restored to "～".
                If LenB(setumeibun) > 1000 Then
                    setumeibun = StrConv(setumeibun, VbStrConv.Narrow, 1041)
                    setumeibun = setumeibun.Replace("~", "～")
                End If
                Dim buf2 As String = Nothing

                ' Keeps lines until the first one ending in "追記)". That line and every line after
                ' it are dropped. Lines shorter than three characters make Substring throw, which
                ' is caught as Nothing, so those lines are kept.
                Dim br As System.IO.StringReader = New System.IO.StringReader(setumeibun)
                Do While br.Peek() > -1
                    buf2 = br.ReadLine
                    Dim at_mark_buf As String
                    Try
                        at_mark_buf = buf2.Substring(buf2.Length - 3, 3)
                    Catch ex As Exception
                        at_mark_buf = Nothing
                    End Try
                    If at_mark_buf = "追記)" Then
                        Exit Do
                    Else
                        ' VB treats Nothing and "" as equal here, so leading empty lines leave
                        ' setumei as "" and are effectively dropped. If the first line itself ends
                        ' in "追記)", setumei stays Nothing and the Replace below throws, sending
                        ' control to the outer Catch.
                        If setumei = Nothing Then
                            setumei = buf2
                        Else
                            setumei = setumei & vbCrLf & buf2

                        End If
                    End If
                Loop
                setumeibun = setumei
                br.Close()
                setumeibun = setumeibun.Replace("~", "～")
                ' InnerText writes the text literally into the textarea, so the characters
                ' restored above are not re-parsed as markup.
                doc.All("new_item_comment").InnerText = setumeibun

            Else


                ' Textarea branch. It finds the field name, then the '>' that closes its opening
                ' tag, then "</textarea>". kaisi, being 1-based, is already the 0-based index of
                ' the first character after '>'. For example, '>' at 50 and "</textarea>" at 80
                ' gives Substring(50, 29), which is positions 51 to 79.
                kaisi = InStr(htmlnaiyou, "new_item_comment")
                kaisi = InStr(kaisi, htmlnaiyou, ">")
                itemdesuu = InStr(kaisi, htmlnaiyou, "</textarea>") - kaisi
                setumeibun = htmlnaiyou.Substring(kaisi, itemdesuu - 1)
                ' Encoded newlines become CRLF before HtmlDecode turns the remaining entities into
                ' characters. Literal double quotes in the text were already removed along with
                ' the others at 321, while &quot; entities survive and are decoded here.
                setumeibun = WebUtility.HtmlDecode(setumeibun.Replace("&#10;", vbCrLf))

                ' In this branch the textarea is only rewritten when the text had to be narrowed.
                ' Otherwise the page keeps its own content.
                If LenB(setumeibun) > 1000 Then
                    setumeibun = StrConv(setumeibun, VbStrConv.Narrow, 1041)
                    setumeibun = setumeibun.Replace("~", "～")
                    doc.All("new_item_comment").InnerText = setumeibun
                End If
            End If

        Catch ex As Exception
            MsgBox("説明文の取得・変換に失敗しました。")
            ' Fallback when extraction or conversion throws: the description becomes the
            ' textarea's current value, and the steps below work on that.
            setumeibun = doc.All("new_item_comment").GetAttribute("value")
        End Try

        ' Search-and-replace pass. Line breaks are first turned into "<br>" so a search pattern
        ' written with "<br>" can span lines. After the replace, "<br>" goes back to CRLF and
        ' three entities are decoded. For example, moto "A<br>B" matches text "A", CRLF, "B". Any
        ' "<br>" in the replacement also becomes a line break.
        If mbok_kakikae <> Nothing Then
            If mbok_kakikae_hankaku = True Then
                setumeibun = StrConv(setumeibun, VbStrConv.Narrow, 1041)
            End If
            If mbok_kakikae_br = True Then
                ' CRLF must be replaced first. Otherwise a CR-LF pair would turn into two "<br>"
                ' and then two line breaks.
                setumeibun = setumeibun.Replace(vbCrLf, "<br>")
                setumeibun = setumeibun.Replace(vbCr, "<br>")
                setumeibun = setumeibun.Replace(vbLf, "<br>")
            End If
            setumeibun = setumeibun.Replace(mbok_kakikae_moto, mbok_kakikae_henkou_go)
            setumeibun = setumeibun.Replace("<br>", vbCrLf)
            setumeibun = setumeibun.Replace("&amp;", "&")
            setumeibun = setumeibun.Replace("&lt;", "<")
            setumeibun = setumeibun.Replace("&gt;", ">")
            setumeibun = setumeibun.Replace("~", "～")
            doc.All("new_item_comment").InnerText = setumeibun
        End If
        '商品説明文「説明文をすべて削除する」チェック
        setumeibun = setumeibun.Replace("~", "～")

        ' Clearing happens before the prefix and suffix, so with all three set the description
        ' becomes exactly prefix followed by suffix.
        If setumei_zensakujyo Then
            setumeibun = ""
            doc.All("new_item_comment").InnerText = setumeibun
        End If
        '新説明文追加
        If setumei_sentou <> Nothing Then
            setumeibun = setumei_sentou & setumeibun
            doc.All("new_item_comment").InnerText = setumeibun
        End If
        '新説明文追記（末尾）
        If setumei_matubi <> Nothing Then
            setumeibun = setumeibun & setumei_matubi
            doc.All("new_item_comment").InnerText = setumeibun
        End If


        ' Integer values are converted to text by the InnerText assignment.
        doc.All("pri").InnerText = sai_kakaku
        doc.All("new_item_title").InnerText = sai_taitoru

        ' 99999999 is the sentinel for "no buy-now price given". The field is emptied only when
        ' sokketu_kesu is set, and any other value is written as the new buy-now price.
        If sai_sokketu = 99999999 Then
            If sokketu_kesu Then
                doc.All("upri").InnerText = ""
            End If

        Else

            doc.All("upri").InnerText = sai_sokketu

        End If


        ' A period of 0 leaves the page's choice. With direct values, the option value is sai_hi
        ' itself. Otherwise the index is sai_hi - 3, so 5 selects index 2. Failures, such as a
        ' missing second form, are ignored.
        If sai_hi <> 0 Then


            Try

                Dim n As Integer
                Dim m As Integer
                n = WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                For m = 0 To n
                    If WebBrowser1.Document.GetElementsByTagName("SELECT")(m).GetAttribute("name") = "period" Then
                        If nitiji_sin_housiki Then

                            WebBrowser1.Document.GetElementsByTagName("SELECT")(m).SetAttribute("VALUE", sai_hi)

                        Else

                            ' This changes the field itself, so the adjusted value is what remains
                            ' in sai_hi after this method.
                            sai_hi = sai_hi - 3
                            Dim element = WebBrowser1.Document.Forms(1).DomElement("period")
                            element.selectedindex = sai_hi
                            element.fireEvent("onchange")

                        End If

                    End If
                Next
            Catch ex As Exception

            End Try

        End If

        ' 25 is handled apart from the other hours and always selects value "0" or index 0. Any
        ' other nonzero hour is set below, and 0 leaves the page's hour alone.
        If sai_ji = 25 Then

            Try

                Dim n As Integer
                Dim m As Integer
                n = WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                For m = 0 To n
                    If WebBrowser1.Document.GetElementsByTagName("SELECT")(m).GetAttribute("name") = "hour" Then

                        If nitiji_sin_housiki Then

                            WebBrowser1.Document.GetElementsByTagName("SELECT")(m).SetAttribute("VALUE", "0")


                        Else

                            Dim element = WebBrowser1.Document.Forms(1).DomElement("hour")
                            element.selectedindex = 0
                            element.fireEvent("onchange")

                        End If
                    End If
                Next
            Catch ex As Exception
            End Try

        ElseIf sai_ji <> 0 Then

            Try

                Dim n As Integer
                Dim m As Integer
                n = WebBrowser1.Document.GetElementsByTagName("SELECT").Count - 1
                For m = 0 To n
                    If WebBrowser1.Document.GetElementsByTagName("SELECT")(m).GetAttribute("name") = "hour" Then

                        If nitiji_sin_housiki Then

                            WebBrowser1.Document.GetElementsByTagName("SELECT")(m).SetAttribute("VALUE", sai_ji)

                        Else
                            ' In index mode, hours 6 and up are reduced by one before being used
                            ' as the index. For example, 10 selects index 9 and 4 selects index 4.
                            If sai_ji >= 6 Then
                                sai_ji = sai_ji - 1
                            End If
                            Dim element = WebBrowser1.Document.Forms(1).DomElement("hour")
                            element.selectedindex = sai_ji
                            element.fireEvent("onchange")

                        End If
                    End If
                Next

            Catch ex As Exception
            End Try

        End If
        ' The retry count is written on every pass, unlike most fields, which are skipped when
        ' their value means "unchanged".
        WebBrowser1.Document.All("retry_init").SetAttribute("value", sai_kaisuu.ToString())
        If sai_kosuuhenkou Then
            Try
                ' The quantity field may be absent from the page, so a failure to write it is
                ' ignored.
                doc.All("item_num").InnerText = sai_kosuu
            Catch ex As Exception
            End Try
        End If

        Try
            If mobapei_sentaku = 0 Then
                Dim element = WebBrowser1.Document.Forms(1).DomElement("t2")
                element.Checked = True
            End If
            If mobapei_sentaku = 1 Then
                Dim element = WebBrowser1.Document.Forms(1).DomElement("t2")
                element.Checked = False
            End If

        Catch ex As Exception

        End Try
        ' Each known label becomes its code 1 to 6. A label not listed passes through unchanged
        ' and is written as the value as it is.
        If sai_jyoutai_suuti <> "99" Then
            Select Case sai_jyoutai_suuti
                Case "新品、未使用"
                    sai_jyoutai_suuti = 1
                Case "未使用に近い"
                    sai_jyoutai_suuti = 2
                Case "目立った傷や汚れなし"
                    sai_jyoutai_suuti = 3
                Case "やや傷や汚れあり"
                    sai_jyoutai_suuti = 4
                Case "傷や汚れあり"
                    sai_jyoutai_suuti = 5
                Case "全体的に状態が悪い"
                    sai_jyoutai_suuti = 6
            End Select
            WebBrowser1.Document.All("item_condition").SetAttribute("value", sai_jyoutai_suuti)
        End If

        ' The label becomes 0 or 1. Seller-pays also forces the t2 checkbox on, which overrides
        ' mobapei_sentaku = 1. A value that is neither a listed label nor numeric makes the
        ' comparison with 1 throw, and nothing here catches it.
        If sai_souryou_suuti <> "99" Then

            Select Case sai_souryou_suuti
                Case "落札者負担"
                    sai_souryou_suuti = 0
                Case "出品者負担"
                    sai_souryou_suuti = 1
            End Select
            If sai_souryou_suuti = 1 Then
                Dim element = WebBrowser1.Document.Forms(1).DomElement("t2")
                element.Checked = True
            End If
            WebBrowser1.Document.All("ship_fee_free_flg").SetAttribute("value", sai_souryou_suuti)

        End If

        ' Final step: click the relist button. Its label is matched exactly, full-width spaces
        ' included. With no match, the filled form stays on screen unsubmitted.
        dousa_furagu = 3
        Dim ng As Integer
        Dim mg As Integer

        ng = WebBrowser1.Document.GetElementsByTagName("INPUT").Count - 1

        For mg = 0 To ng

            If WebBrowser1.Document.GetElementsByTagName("INPUT")(mg).GetAttribute("value") = "　　　　　再出品する　　　　　" Then

                WebBrowser1.Document.GetElementsByTagName("INPUT")(mg).InvokeMember("click")

                Exit Sub
            End If

        Next
    End Sub
    ''' <summary>
    ''' Replaces each image tag with one character chosen by the three characters just before its
    ''' ".gif" or ".png" extension. Codes not in the table, and "u02", are removed. For example, in
    ''' "&lt;img src=/e/123.gif&gt;" the extension starts at position 16, so Substring(12, 3) gives
    ''' "123". A tag with no '&gt;' or no such extension makes Substring throw, which the caller in
    ''' syuppin_2 catches.
    ''' </summary>
    Public Shared Function emoji_henkan(str As String) As String
        Dim A, InstrINT As Integer
        Dim TargetString As String
        Dim Gifonly As String
        ' Each pass replaces every copy of the exact matched tag, and no replacement contains
        ' "<img src=", so the tag count falls each pass and the loop ends.
        While HasString(str, "<img src=")
            InstrINT = InStr(str, "<img src=")
            A = InStr(InstrINT, str, ">")
            A = A - InstrINT
            TargetString = str.Substring(InstrINT - 1, A + 1)
            InstrINT = InStr(TargetString, ".gif")

            If InstrINT = 0 Then
                InstrINT = InStr(TargetString, ".png")
            End If

            Gifonly = TargetString.Substring(InstrINT - 4, 3)

            Select Case Gifonly
                Case "001"
                    str = str.Replace(TargetString, ChrW(&HE737))
                Case "002"
                    str = str.Replace(TargetString, ChrW(&HE702))
                Case "012"
                    str = str.Replace(TargetString, ChrW(&HE756))
                Case "015"
                    str = str.Replace(TargetString, ChrW(&HE69F))
                Case "016"
                    str = str.Replace(TargetString, ChrW(&HE642))
                Case "019"
                    str = str.Replace(TargetString, ChrW(&HE6F8))
                Case "025"
                    str = str.Replace(TargetString, ChrW(&HE71F))
                Case "042"
                    str = str.Replace(TargetString, ChrW(&HE697))
                Case "043"
                    str = str.Replace(TargetString, ChrW(&HE696))
                Case "044"
                    str = str.Replace(TargetString, ChrW(&HE63E))
                Case "045"
                    str = str.Replace(TargetString, ChrW(&HE653))
                Case "046"
                    str = str.Replace(TargetString, ChrW(&HE6BA))
                Case "047"
                    str = str.Replace(TargetString, ChrW(&HE6A0))
                Case "048"
                    str = str.Replace(TargetString, ChrW(&HE713))
                Case "051"
                    str = str.Replace(TargetString, ChrW(&HE6EC))
                Case "052"
                    str = str.Replace(TargetString, ChrW(&HE671))
                Case "053"
                    str = str.Replace(TargetString, ChrW(&HE741))
                Case "054"
                    str = str.Replace(TargetString, ChrW(&HE732))
                Case "056"
                    str = str.Replace(TargetString, ChrW(&HE689))
                Case "058"
                    str = str.Replace(TargetString, ChrW(&HE71C))
                Case "063"
                    str = str.Replace(TargetString, ChrW(&HE6B7))
                Case "064"
                    str = str.Replace(TargetString, ChrW(&HE6B9))
                Case "065"
                    str = str.Replace(TargetString, ChrW(&HE672))
                Case "070"
                    str = str.Replace(TargetString, ChrW(&HE678))
                Case "071"
                    str = str.Replace(TargetString, ChrW(&HE6A5))
                Case "072"
                    str = str.Replace(TargetString, ChrW(&HE71B))
                Case "077"
                    str = str.Replace(TargetString, ChrW(&HE6FB))
                Case "078"
                    str = str.Replace(TargetString, ChrW(&HE74F))
                Case "080"
                    str = str.Replace(TargetString, ChrW(&HE6B1))
                Case "081"
                    str = str.Replace(TargetString, ChrW(&HE731))
                Case "082"
                    str = str.Replace(TargetString, ChrW(&HE736))
                Case "083"
                    str = str.Replace(TargetString, ChrW(&HE682))
                Case "085"
                    str = str.Replace(TargetString, ChrW(&HE687))
                Case "093"
                    str = str.Replace(TargetString, ChrW(&HE670))
                Case "094"
                    str = str.Replace(TargetString, ChrW(&HE681))
                Case "095"
                    str = str.Replace(TargetString, ChrW(&HE640))
                Case "099"
                    str = str.Replace(TargetString, ChrW(&HE66D))
                Case "104"
                    str = str.Replace(TargetString, ChrW(&HE675))
                Case "106"
                    str = str.Replace(TargetString, ChrW(&HE67E))
                Case "107"
                    str = str.Replace(TargetString, ChrW(&HE63F))
                Case "108"
                    str = str.Replace(TargetString, ChrW(&HE6D3))
                Case "109"
                    str = str.Replace(TargetString, ChrW(&HE6D6))
                Case "110"
                    str = str.Replace(TargetString, ChrW(&HE677))
                Case "112"
                    str = str.Replace(TargetString, ChrW(&HE663))
                Case "113"
                    str = str.Replace(TargetString, ChrW(&HE743))
                Case "116"
                    str = str.Replace(TargetString, ChrW(&HE69A))
                Case "118"
                    str = str.Replace(TargetString, ChrW(&HE6DA))
                Case "119"
                    str = str.Replace(TargetString, ChrW(&HE6DC))
                Case "120"
                    str = str.Replace(TargetString, ChrW(&HE6D9))
                Case "122"
                    str = str.Replace(TargetString, ChrW(&HE683))
                Case "124"
                    str = str.Replace(TargetString, ChrW(&HE674))
                Case "125"
                    str = str.Replace(TargetString, ChrW(&HE65E))
                Case "133"
                    str = str.Replace(TargetString, ChrW(&HE747))
                Case "134"
                    str = str.Replace(TargetString, ChrW(&HE6A1))
                Case "143"
                    str = str.Replace(TargetString, ChrW(&HE730))
                Case "144"
                    str = str.Replace(TargetString, ChrW(&HE685))
                Case "146"
                    str = str.Replace(TargetString, ChrW(&HE66F))
                Case "149"
                    str = str.Replace(TargetString, ChrW(&HE719))
                Case "152"
                    str = str.Replace(TargetString, ChrW(&HE718))
                Case "156"
                    str = str.Replace(TargetString, ChrW(&HE664))
                Case "161"
                    str = str.Replace(TargetString, ChrW(&HE688))
                Case "166"
                    str = str.Replace(TargetString, ChrW(&HE6D0))
                Case "168"
                    str = str.Replace(TargetString, ChrW(&HE662))
                Case "169"
                    str = str.Replace(TargetString, ChrW(&HE6A3))
                Case "172"
                    str = str.Replace(TargetString, ChrW(&HE65B))
                Case "176"
                    str = str.Replace(TargetString, ChrW(&HE67F))
                Case "177"
                    str = str.Replace(TargetString, ChrW(&HE680))
                Case "178"
                    str = str.Replace(TargetString, ChrW(&HE69B))
                Case "180"
                    str = str.Replace(TargetString, ChrW(&HE6E2))
                Case "181"
                    str = str.Replace(TargetString, ChrW(&HE6E3))
                Case "182"
                    str = str.Replace(TargetString, ChrW(&HE6E4))
                Case "183"
                    str = str.Replace(TargetString, ChrW(&HE6E5))
                Case "184"
                    str = str.Replace(TargetString, ChrW(&HE6E6))
                Case "185"
                    str = str.Replace(TargetString, ChrW(&HE6E7))
                Case "186"
                    str = str.Replace(TargetString, ChrW(&HE6E8))
                Case "187"
                    str = str.Replace(TargetString, ChrW(&HE6E9))
                Case "188"
                    str = str.Replace(TargetString, ChrW(&HE6EA))
                Case "190"
                    str = str.Replace(TargetString, ChrW(&HE643))
                Case "191"
                    str = str.Replace(TargetString, ChrW(&HE641))
                Case "192"
                    str = str.Replace(TargetString, ChrW(&HE646))
                Case "193"
                    str = str.Replace(TargetString, ChrW(&HE647))
                Case "194"
                    str = str.Replace(TargetString, ChrW(&HE648))
                Case "195"
                    str = str.Replace(TargetString, ChrW(&HE649))
                Case "196"
                    str = str.Replace(TargetString, ChrW(&HE64A))
                Case "197"
                    str = str.Replace(TargetString, ChrW(&HE64B))
                Case "198"
                    str = str.Replace(TargetString, ChrW(&HE64C))
                Case "199"
                    str = str.Replace(TargetString, ChrW(&HE64D))
                Case "200"
                    str = str.Replace(TargetString, ChrW(&HE64E))
                Case "201"
                    str = str.Replace(TargetString, ChrW(&HE64F))
                Case "202"
                    str = str.Replace(TargetString, ChrW(&HE650))
                Case "203"
                    str = str.Replace(TargetString, ChrW(&HE651))
                Case "205"
                    str = str.Replace(TargetString, ChrW(&HE668))
                Case "206"
                    str = str.Replace(TargetString, ChrW(&HE66A))
                Case "207"
                    str = str.Replace(TargetString, ChrW(&HE66E))
                Case "208"
                    str = str.Replace(TargetString, ChrW(&HE66C))
                Case "212"
                    str = str.Replace(TargetString, ChrW(&HE667))
                Case "213"
                    str = str.Replace(TargetString, ChrW(&HE66B))
                Case "215"
                    str = str.Replace(TargetString, ChrW(&HE71D))
                Case "216"
                    str = str.Replace(TargetString, ChrW(&HE660))
                Case "217"
                    str = str.Replace(TargetString, ChrW(&HE65D))
                Case "218"
                    str = str.Replace(TargetString, ChrW(&HE733))
                Case "219"
                    str = str.Replace(TargetString, ChrW(&HE656))
                Case "220"
                    str = str.Replace(TargetString, ChrW(&HE655))
                Case "221"
                    str = str.Replace(TargetString, ChrW(&HE712))
                Case "222"
                    str = str.Replace(TargetString, ChrW(&HE659))
                Case "223"
                    str = str.Replace(TargetString, ChrW(&HE679))
                Case "224"
                    str = str.Replace(TargetString, ChrW(&HE6F7))
                Case "226"
                    str = str.Replace(TargetString, ChrW(&HE6AC))
                Case "227"
                    str = str.Replace(TargetString, ChrW(&HE6B3))
                Case "232"
                    str = str.Replace(TargetString, ChrW(&HE68B))
                Case "233"
                    str = str.Replace(TargetString, ChrW(&HE6AD))
                Case "234"
                    str = str.Replace(TargetString, ChrW(&HE6A4))
                Case "235"
                    str = str.Replace(TargetString, ChrW(&HE748))
                Case "239"
                    str = str.Replace(TargetString, ChrW(&HE74A))
                Case "241"
                    str = str.Replace(TargetString, ChrW(&HE742))
                Case "244"
                    str = str.Replace(TargetString, ChrW(&HE749))
                Case "245"
                    str = str.Replace(TargetString, ChrW(&HE673))
                Case "248"
                    str = str.Replace(TargetString, ChrW(&HE754))
                Case "251"
                    str = str.Replace(TargetString, ChrW(&HE6A2))
                Case "252"
                    str = str.Replace(TargetString, ChrW(&HE750))
                Case "257"
                    str = str.Replace(TargetString, ChrW(&HE72A))
                Case "258"
                    str = str.Replace(TargetString, ChrW(&HE6F1))
                Case "259"
                    str = str.Replace(TargetString, ChrW(&HE72D))
                Case "260"
                    str = str.Replace(TargetString, ChrW(&HE72B))
                Case "261"
                    str = str.Replace(TargetString, ChrW(&HE701))
                Case "262"
                    str = str.Replace(TargetString, ChrW(&HE6FC))
                Case "263"
                    str = str.Replace(TargetString, ChrW(&HE707))
                Case "264"
                    str = str.Replace(TargetString, ChrW(&HE728))
                Case "265"
                    str = str.Replace(TargetString, ChrW(&HE6EE))
                Case "266"
                    str = str.Replace(TargetString, ChrW(&HE6EF))
                Case "268"
                    str = str.Replace(TargetString, ChrW(&HE6FE))
                Case "273"
                    str = str.Replace(TargetString, ChrW(&HE6F9))
                Case "279"
                    str = str.Replace(TargetString, ChrW(&HE734))
                Case "281"
                    str = str.Replace(TargetString, ChrW(&HE6FD))
                Case "282"
                    str = str.Replace(TargetString, ChrW(&HE708))
                Case "287"
                    str = str.Replace(TargetString, ChrW(&HE727))
                Case "288"
                    str = str.Replace(TargetString, ChrW(&HE68A))
                Case "289"
                    str = str.Replace(TargetString, ChrW(&HE676))
                Case "290"
                    str = str.Replace(TargetString, ChrW(&HE70F))
                Case "291"
                    str = str.Replace(TargetString, ChrW(&HE6FF))
                Case "294"
                    str = str.Replace(TargetString, ChrW(&HE67A))
                Case "295"
                    str = str.Replace(TargetString, ChrW(&HE710))
                Case "299"
                    str = str.Replace(TargetString, ChrW(&HE6D7))
                Case "300"
                    str = str.Replace(TargetString, ChrW(&HE68C))
                Case "305"
                    str = str.Replace(TargetString, ChrW(&HE644))
                Case "306"
                    str = str.Replace(TargetString, ChrW(&HE654))
                Case "307"
                    str = str.Replace(TargetString, ChrW(&HE658))
                Case "308"
                    str = str.Replace(TargetString, ChrW(&HE65A))
                Case "309"
                    str = str.Replace(TargetString, ChrW(&HE67B))
                Case "310"
                    str = str.Replace(TargetString, ChrW(&HE67C))
                Case "311"
                    str = str.Replace(TargetString, ChrW(&HE67D))
                Case "312"
                    str = str.Replace(TargetString, ChrW(&HE684))
                Case "313"
                    str = str.Replace(TargetString, ChrW(&HE686))
                Case "314"
                    str = str.Replace(TargetString, ChrW(&HE68E))
                Case "315"
                    str = str.Replace(TargetString, ChrW(&HE68F))
                Case "316"
                    str = str.Replace(TargetString, ChrW(&HE690))
                Case "317"
                    str = str.Replace(TargetString, ChrW(&HE691))
                Case "318"
                    str = str.Replace(TargetString, ChrW(&HE692))
                Case "319"
                    str = str.Replace(TargetString, ChrW(&HE694))
                Case "320"
                    str = str.Replace(TargetString, ChrW(&HE695))
                Case "321"
                    str = str.Replace(TargetString, ChrW(&HE69C))
                Case "322"
                    str = str.Replace(TargetString, ChrW(&HE69D))
                Case "323"
                    str = str.Replace(TargetString, ChrW(&HE69E))
                Case "324"
                    str = str.Replace(TargetString, ChrW(&HE6DB))
                Case "325"
                    str = str.Replace(TargetString, ChrW(&HE6EB))
                Case "326"
                    str = str.Replace(TargetString, ChrW(&HE70B))
                Case "327"
                    str = str.Replace(TargetString, ChrW(&HE6F4))
                Case "328"
                    str = str.Replace(TargetString, ChrW(&HE6ED))
                Case "329"
                    str = str.Replace(TargetString, ChrW(&HE705))
                Case "330"
                    str = str.Replace(TargetString, ChrW(&HE706))
                Case "334"
                    str = str.Replace(TargetString, ChrW(&HE6DD))
                Case "335"
                    str = str.Replace(TargetString, ChrW(&HE70E))
                Case "337"
                    str = str.Replace(TargetString, ChrW(&HE716))
                Case "341"
                    str = str.Replace(TargetString, ChrW(&HE65C))
                Case "342"
                    str = str.Replace(TargetString, ChrW(&HE740))
                Case "343"
                    str = str.Replace(TargetString, ChrW(&HE6F6))
                Case "348"
                    str = str.Replace(TargetString, ChrW(&HE729))
                Case "349"
                    str = str.Replace(TargetString, ChrW(&HE726))
                Case "350"
                    str = str.Replace(TargetString, ChrW(&HE757))
                Case "351"
                    str = str.Replace(TargetString, ChrW(&HE723))
                Case "354"
                    str = str.Replace(TargetString, ChrW(&HE71A))
                Case "375"
                    str = str.Replace(TargetString, ChrW(&HE665))
                Case "376"
                    str = str.Replace(TargetString, ChrW(&HE666))
                Case "377"
                    str = str.Replace(TargetString, ChrW(&HE73E))
                Case "378"
                    str = str.Replace(TargetString, ChrW(&HE669))
                Case "379"
                    str = str.Replace(TargetString, ChrW(&HE661))
                Case "385"
                    str = str.Replace(TargetString, ChrW(&HE6D8))
                Case "386"
                    str = str.Replace(TargetString, ChrW(&HE73B))
                Case "387"
                    str = str.Replace(TargetString, ChrW(&HE739))
                Case "400"
                    str = str.Replace(TargetString, ChrW(&HE74B))
                Case "414"
                    str = str.Replace(TargetString, ChrW(&HE68D))
                Case "420"
                    str = str.Replace(TargetString, ChrW(&HE6FA))
                Case "421"
                    str = str.Replace(TargetString, ChrW(&HE657))
                Case "423"
                    str = str.Replace(TargetString, ChrW(&HE71E))
                Case "424"
                    str = str.Replace(TargetString, ChrW(&HE74D))
                Case "429"
                    str = str.Replace(TargetString, ChrW(&HE74C))
                Case "434"
                    str = str.Replace(TargetString, ChrW(&HE745))
                Case "443"
                    str = str.Replace(TargetString, ChrW(&HE720))
                Case "454"
                    str = str.Replace(TargetString, ChrW(&HE752))
                Case "481"
                    str = str.Replace(TargetString, ChrW(&HE645))
                Case "508"
                    str = str.Replace(TargetString, ChrW(&HE6AE))
                Case "513"
                    str = str.Replace(TargetString, ChrW(&HE6CE))
                Case "728"
                    str = str.Replace(TargetString, ChrW(&HE698))
                Case "729"
                    str = str.Replace(TargetString, ChrW(&HE699))
                Case "730"
                    str = str.Replace(TargetString, ChrW(&HE6DE))
                Case "731"
                    str = str.Replace(TargetString, ChrW(&HE6F5))
                Case "732"
                    str = str.Replace(TargetString, ChrW(&HE700))
                Case "733"
                    str = str.Replace(TargetString, ChrW(&HE703))
                Case "734"
                    str = str.Replace(TargetString, ChrW(&HE704))
                Case "735"
                    str = str.Replace(TargetString, ChrW(&HE70A))
                Case "739"
                    str = str.Replace(TargetString, ChrW(&HE744))
                Case "758"
                    str = str.Replace(TargetString, ChrW(&HE755))
                Case "779"
                    str = str.Replace(TargetString, ChrW(&HE724))
                Case "783"
                    str = str.Replace(TargetString, ChrW(&HE72C))
                Case "784"
                    str = str.Replace(TargetString, ChrW(&HE6CF))
                Case "789"
                    str = str.Replace(TargetString, ChrW(&HE725))
                Case "791"
                    str = str.Replace(TargetString, ChrW(&HE72E))
                Case "805"
                    str = str.Replace(TargetString, ChrW(&HE711))
                Case "806"
                    str = str.Replace(TargetString, ChrW(&HE717))
                Case "807"
                    str = str.Replace(TargetString, ChrW(&HE735))
                Case "808"
                    str = str.Replace(TargetString, ChrW(&HE73C))
                Case "809"
                    str = str.Replace(TargetString, ChrW(&HE73D))
                Case "810"
                    str = str.Replace(TargetString, ChrW(&HE73F))
                Case "811"
                    str = str.Replace(TargetString, ChrW(&HE746))
                Case "812"
                    str = str.Replace(TargetString, ChrW(&HE74E))
                Case "814"
                    str = str.Replace(TargetString, ChrW(&HE753))
                Case "817"
                    str = str.Replace(TargetString, ChrW(&HE693))
                Case "u02"
                    str = str.Replace(TargetString, "")
                Case Else
                    str = str.Replace(TargetString, "")
            End Select

            TargetString = Nothing
            Gifonly = Nothing
        End While

        ' &amp; is decoded first, so "&amp;lt;" becomes "&lt;" and then "<".
        str = str.Replace("&amp;", "&")
        str = str.Replace("&lt;", "<")
        Return str.Replace("&gt;", ">")
    End Function
    ''' <summary>
    ''' Byte length in code page 932 (Shift-JIS): half-width characters count 1 and full-width count
    ''' 2, so "aあ" gives 3. syuppin_2 compares this against 1000.
    ''' </summary>
    Public Shared Function LenB(ByVal str As String) As Integer
        Return System.Text.Encoding.GetEncoding(932).GetByteCount(str)
    End Function

    ''' <summary>
    ''' Sets the shipping checkboxes from the letters A to I. Each letter controls one box: present
    ''' checks it, absent unchecks it. For example, "ac" becomes "AC" and checks s19 and s10 only.
    ''' Each box has its own Try, so a missing one does not stop the rest. The method then records
    ''' the letters as applied and clicks confirm.
    ''' </summary>
    Private Sub hassou_houhou_henkou()

        '入力規制
        hassou_konkai = StrConv(hassou_konkai, VbStrConv.Narrow)

        '英数字の大文字
        hassou_konkai = StrConv(hassou_konkai, VbStrConv.Uppercase)

        Try
            If HasString(hassou_konkai, "A") Then
                WebBrowser1.Document.Forms(1).DomElement("s19").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s19").Checked = False
            End If
        Catch


        End Try

        Try
            If HasString(hassou_konkai, "B") Then
                WebBrowser1.Document.Forms(1).DomElement("s20").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s20").Checked = False
            End If

        Catch

        End Try

        Try
            If HasString(hassou_konkai, "C") Then
                WebBrowser1.Document.Forms(1).DomElement("s10").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s10").Checked = False
            End If
        Catch
        End Try

        Try
            If HasString(hassou_konkai, "D") Then
                WebBrowser1.Document.Forms(1).DomElement("s11").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s11").Checked = False
            End If
        Catch

        End Try

        Try
            If HasString(hassou_konkai, "E") Then
                WebBrowser1.Document.Forms(1).DomElement("s6").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s6").Checked = False
            End If
        Catch

        End Try

        Try
            If HasString(hassou_konkai, "F") Then
                WebBrowser1.Document.Forms(1).DomElement("s2").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s2").Checked = False
            End If
        Catch

        End Try

        Try
            If HasString(hassou_konkai, "G") Then
                WebBrowser1.Document.Forms(1).DomElement("s1").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s1").Checked = False
            End If
        Catch

        End Try

        Try
            If HasString(hassou_konkai, "H") Then
                WebBrowser1.Document.Forms(1).DomElement("s3").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s3").Checked = False
            End If
        Catch

        End Try

        Try
            If HasString(hassou_konkai, "I") Then
                WebBrowser1.Document.Forms(1).DomElement("s7").Checked = True
            Else
                WebBrowser1.Document.Forms(1).DomElement("s7").Checked = False
            End If
        Catch

        End Try

        ' Recording the letters and clearing the flag keeps syuppin_2 from detouring again when
        ' the relist form comes back.
        hassou_zenkai = hassou_konkai
        hassou_narabikae = False
        dousa_furagu = 6
        Try
            ' The reg box is ticked before confirming. If it is absent, the error is ignored.
            WebBrowser1.Document.Forms(1).DomElement("reg").Checked = True
        Catch ex As Exception
        End Try

        Dim ng As Integer
        Dim mg As Integer

        ng = WebBrowser1.Document.GetElementsByTagName("INPUT").Count - 1

        For mg = 0 To ng

            If WebBrowser1.Document.GetElementsByTagName("INPUT")(mg).GetAttribute("value") = "　　　　　確　定　　　　　" Then

                WebBrowser1.Document.GetElementsByTagName("INPUT")(mg).InvokeMember("click")

                Exit Sub
            End If

        Next


    End Sub
    ''' <summary>
    ''' Writes the one-character result for whatever reads re_mbok_sai.txt: "2" for accepted, "1"
    ''' for stopped, "3" for anything else, such as the user closing the window mid-run. The file is
    ''' overwritten in Shift-JIS.
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        Dim str As String
        If syuppin_ok = True Then
            str = "2"
        ElseIf teisi Then
            str = "1"
        Else
            str = "3"
        End If
        Dim sw As StreamWriter = New StreamWriter(exe_iti & "\re_mbok_sai.txt", False, System.Text.Encoding.GetEncoding("shift_jis"))
        sw.Write(str)
        sw.Close()


    End Sub

    ''' <summary>
    ''' Only raises the flag. Work already under way on the current page finishes, and the stop is
    ''' honoured at the next DocumentCompleted.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        teisi = True
    End Sub

    ''' <summary>
    ''' Runs on every close, before FormClosed. The encrypted input is removed whether or not the
    ''' relist succeeded, so a new run needs a freshly written data file. File.Delete does not throw
    ''' when the file is already gone.
    ''' </summary>
    Private Sub Form1_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        System.IO.File.Delete(exe_iti & "\mbok_sai.txt")
    End Sub
End Class
