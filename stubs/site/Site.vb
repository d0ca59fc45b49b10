' Stand-in for the mobile auction site, which can't be reached from here. It serves, on
' 127.0.0.1, the pages that both programs wait for, with the phrases, fields and buttons they
' look for, and keeps the account's items, shipping methods, images and the listing being made.
' Each listing it stores is printed field by field.
'   mono site.exe PORT ITEMS-FILE [PASSWORD]
' ITEMS-FILE holds the account's items, one a line: id<TAB>title<TAB>price<TAB>buyout<TAB>description
' (HTML, emoji as <img src=...NNN.gif>). With a password, the first listing page asks for it
' until the right one is posted.
Module Site
    Private ReadOnly items As New List(Of String())
    Private password As String
    Private shipping As New List(Of String)
    Private ReadOnly images As New List(Of String)
    Private draft As Dictionary(Of String, String)
    Private listing As String   ' the listing page that the current listing was made on
    Private back As String      ' where the image and shipping pages return to

    Sub Main(args As String())
        For Each line In IO.File.ReadAllLines(args(1))
            If line <> "" Then items.Add(line.Split(vbTab(0)))
        Next
        password = If(args.Length > 2, args(2), "")
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Do
            Dim context = listener.GetContext()
            Dim target = context.Request.Url.PathAndQuery
            Dim html = Serve(target, If(context.Request.HttpMethod = "POST", ReadForm(context.Request), New Dictionary(Of String, String)))
            Dim charset = If(target.StartsWith("/_i?"), "shift_jis", "utf-8")
            Dim bytes = Encoding.GetEncoding(charset).GetBytes(html)
            If html.Contains("<h1>404</h1>") Then context.Response.StatusCode = 404
            context.Response.ContentType = "text/html; charset=" & charset
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Serve(target As String, form As Dictionary(Of String, String)) As String
        Dim path = target.Split("?"c)(0)
        Dim argument = Regex.Match(target, "[?&][ic]=([^&]*)").Groups(1).Value
        Dim item = items.Find(Function(held) held(0) = argument)
        Dim button = If(form.ContainsKey("b"), form("b"), "")
        Select Case path
            Case "/_pw"
                If form("_pw") <> password Then Return PasswordPage(form("next"))
                password = ""
                Return Serve(form("next"), New Dictionary(Of String, String))
            Case "/_i"
                If item Is Nothing Then Exit Select
                Return "<html><head><meta charset=""shift_jis""></head><body><h1>" & item(1) & "</h1><h2>商品説明</h2><div class=""descript"">" &
                    item(4) & "</div></body></html>"
            Case "/_ia_r", "/_ex1"
                If path = "/_ia_r" AndAlso item Is Nothing Then Exit Select
                If password <> "" Then Return PasswordPage(target)
                If items.Count >= 1000 Then Return Layout("<p>アイテム数が1000品に達しているため、これ以上出品できません。</p>")
                Select Case button
                    Case "変更する"
                        back = target
                        Return ShippingPage()
                    Case "　　画像アップロード　　"
                        back = target
                        Return ImagePage()
                    Case "　　　　　再出品する　　　　　", "　　　　　次　へ　　　　　"
                        form.Remove("b")
                        draft = form
                        listing = target
                        Dim shown = String.Concat(form.Select(Function(field) "<tr><td>" & field.Key & "</td><td>" & WebUtility.HtmlEncode(field.Value) & "</td></tr>"))
                        Return Layout(If(path = "/_ia_r", "<p>再出品内容を確認してください。</p>", "<p>出品内容を確認してください</p>") & "<table>" & shown & "</table>" &
                            "<form method=""post"" action=""_done"">" & SubmitButton(If(path = "/_ia_r", "　　　　再出品する　　　　", "　　　　出品する　　　　")) & "</form>")
                End Select
                Return If(path = "/_ia_r", RelistPage(item), ListingPage(argument))
            Case "/_img"
                If button = "　　　　アップロードを完了　　　　" Then Return Serve(back, New Dictionary(Of String, String))
                If form.ContainsKey("file") AndAlso form("file") <> "" Then images.Add(form("file"))
                Return ImagePage()
            Case "/_ship"
                shipping = form.Keys.Where(Function(name) Regex.IsMatch(name, "^s\d+$")).ToList()
                Return Layout("<p>モバペイ取引での発送方法の変更が完了しました</p><form method=""post"" action=""" & back.TrimStart("/"c) & """>" &
                    SubmitButton("　　　　出品に戻る　　　　") & "</form>")
            Case "/_done"
                If draft Is Nothing Then Exit Select
                Dim relist = listing.StartsWith("/_ia_r")
                Console.WriteLine(If(relist, "listing: relist of item ", "listing: new in category ") &
                    Regex.Match(listing, "=(.*)").Groups(1).Value)
                For Each field In draft
                    Console.WriteLine("  " & field.Key & "=" & Regex.Replace(field.Value, "\r?\n", "\n"))
                Next
                Console.WriteLine("  shipping=" & String.Join(" ", shipping))
                Console.WriteLine("  images=" & String.Join(", ", images))
                If Not relist Then items.Add({(items.Count + 1).ToString(), draft("ttl"), draft("pri"), draft("upri"), draft("cmt")})
                draft = Nothing
                images.Clear()
                Return Layout(If(relist, "<p>再出品を受け付けました</p>", "<p>出品が完了しました</p>"))
        End Select
        Return "<html><body><h1>404</h1></body></html>"
    End Function

    ' A page of the site: its search form first, then the page's own content.
    Private Function Layout(body As String) As String
        Return "<html><head><meta charset=""utf-8""><title>mbok</title></head><body>" &
            "<form method=""post"" action=""_search""><input name=""q""><input type=""submit"" value=""検索""></form>" & body & "</body></html>"
    End Function

    Private Function PasswordPage(nextPage As String) As String
        Return Layout("<p>パスワードを再度入力してください</p><form method=""post"" action=""_pw""><input type=""hidden"" name=""next"" value=""" &
            WebUtility.HtmlEncode(nextPage) & """><input type=""password"" name=""_pw""><input type=""submit"" value=""送信""></form>")
    End Function

    Private Function RelistPage(item As String()) As String
        Dim comment = Regex.Replace(item(4), "<img[^>]*>", "").Replace("<br>", "&#10;")
        Return Layout("<p>下記の商品を再出品します。</p><form method=""post"" action=""_ia_r?i=" & item(0) & """>" &
            "タイトル" & TextBox("new_item_title", item(1)) & "説明<textarea name=""new_item_comment"">" & comment & "</textarea>" &
            "価格" & TextBox("pri", item(2)) & "即決価格" & TextBox("upri", item(3)) & CommonFields("　　　　　再出品する　　　　　") &
            "</form><a href=""https://www.mbok.jp/_i?i=" & item(0) & """>アイテムページへ戻る</a>")
    End Function

    Private Function ListingPage(category As String) As String
        Return Layout("<p>出品する商品の情報を入力してください</p><form method=""post"" action=""_ex1?c=" & category & """>" &
            SubmitButton("　　画像アップロード　　") & String.Join(" ", images) &
            "タイトル" & TextBox("ttl", "") & "説明<textarea name=""cmt""></textarea>" &
            "重さ" & List("wei", "", "-", "50", "100", "150", "250", "500", "1000", "2000", "4000", "6000", "8000", "11000", "12000", "14000", "16000", "18000", "21000", "25000", "30000") &
            "大きさ" & List("siz", "", "-", "60", "80", "100", "120", "140", "160", "170") &
            "価格" & TextBox("pri", "") & "上限価格" & TextBox("upri", "") & CommonFields("　　　　　次　へ　　　　　") & "</form>")
    End Function

    ' The fields that the relist and the new-listing forms share, with their buttons.
    Private Function CommonFields(finalButton As String) As String
        Return "期間" & List("period", "7", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14") &
            "終了時" & List("hour", "12", "0", "1", "2", "3", "4", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", "21", "22", "23") &
            "再出品" & List("retry_init", "", "0", "1", "2", "3") & "個数" & TextBox("item_num", "1") &
            "<input type=""checkbox"" name=""t2"" value=""1"">モバペイ" & "状態" & List("item_condition", "", "1", "2", "3", "4", "5", "6") &
            "送料" & List("ship_fee_free_flg", "", "0", "1") & "発送方法 " & String.Join(" ", shipping) & SubmitButton("変更する") &
            SubmitButton(finalButton)
    End Function

    Private Function ShippingPage() As String
        Dim boxes = String.Concat(Enumerable.Range(1, 20).Select(Function(n) "<input type=""checkbox"" name=""s" & n & """ value=""1""" &
            If(shipping.Contains("s" & n), " checked", "") & ">s" & n))
        Return Layout("<p>モバペイ取引における出品者の発送方法を変更します</p><form method=""post"" action=""_ship"">" & boxes &
            "<input type=""checkbox"" name=""reg"" value=""1"">登録" & SubmitButton("　　　　　確　定　　　　　") & "</form>")
    End Function

    Private Function ImagePage() As String
        Return Layout("<p>掲載したい画像をアップロードしてください</p><form method=""post"" action=""_img"" enctype=""multipart/form-data"">" &
            "<input type=""file"" name=""file"">" & SubmitButton("　　　アップロード　　　") & SubmitButton("　　　　アップロードを完了　　　　") &
            "</form>" & String.Join(" ", images))
    End Function

    Private Function TextBox(name As String, value As String) As String
        Return "<input name=""" & name & """ value=""" & WebUtility.HtmlEncode(value) & """>"
    End Function

    Private Function SubmitButton(value As String) As String
        Return "<input type=""submit"" name=""b"" value=""" & value & """>"
    End Function

    ' A select list, with the option that it shows at first.
    Private Function List(name As String, chosen As String, ParamArray values As String()) As String
        Return "<select name=""" & name & """>" & String.Concat(values.Select(Function(value) "<option value=""" & value & """" &
            If(value = chosen, " selected", "") & ">" & value & "</option>")) & "</select>"
    End Function

    ' The posted fields: URL-encoded, or multipart where a file stands as "name (size bytes)".
    Private Function ReadForm(request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        Dim buffer As New IO.MemoryStream
        request.InputStream.CopyTo(buffer)
        Dim latin1 = Encoding.GetEncoding(28591)
        Dim body = latin1.GetString(buffer.ToArray())
        Dim boundary = Regex.Match(If(request.ContentType, ""), "boundary=(.+)").Groups(1).Value
        If boundary = "" Then
            For Each pair In body.Split("&"c).Where(Function(text) text.Contains("="))
                Dim parts = pair.Split("="c)
                fields(Uri.UnescapeDataString(parts(0).Replace("+", " "))) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
            Next
            Return fields
        End If
        For Each part In body.Split({"--" & boundary}, StringSplitOptions.None)
            Dim field = Regex.Match(part, "name=""([^""]*)""(?:; filename=""([^""]*)"")?.*?\r\n\r\n(.*)\r\n$", RegexOptions.Singleline)
            If Not field.Success Then Continue For
            Dim value = Encoding.UTF8.GetString(latin1.GetBytes(field.Groups(3).Value))
            If field.Groups(2).Success Then value = If(field.Groups(2).Value = "", "", Encoding.UTF8.GetString(latin1.GetBytes(field.Groups(2).Value)) & " (" & field.Groups(3).Length & " bytes)")
            fields(field.Groups(1).Value) = value
        Next
        Return fields
    End Function
End Module
