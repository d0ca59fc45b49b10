' 001_mbokSAI's jobs, each run as its caller runs it, against the stand-in site.
Public Class RelistTests
    ''' <summary>
    ''' One tab-separated item record: id 1001, the old title, two numbers and an HTML description,
    ''' ended by a line feed.
    ''' </summary>
    Private Const Item As String = "1001" & vbTab & "古い題" & vbTab & "1000" & vbTab & "3000" & vbTab & "説明<br>二行目" & vbLf

    ' Hand-off values that keep what the item has, but for the changes (line, value, ...)
    Private Shared Function Values(ParamArray changes As String()) As String()
        Return Desktop.Values({"1001", "1500", "99999999", "0", "0", "0", "1", "False", "新しい題", "99", "99", "False", "2", "False",
                              "True", "False", "", "", "", "", "", "False", "False", "", "False", "", "", "False"}, changes)
    End Function

    <Fact>
    Public Sub Start_RefusesWithoutItsHandOffFile_ElseTitlesItselfAndOpensTheRelistPage()
        Using desktop As New Desktop("mbokSAI.exe", Item)
            desktop.Run()
            Assert.Equal("この実行ファイルは、単独では使用できません。", desktop.Message())
            Assert.Equal("3", desktop.Result())
            desktop.Run(Values("24", "True"))
            Assert.NotNull(desktop.Window(Function(title) title = "[再出品中]　新しい題"))
            Assert.Equal("「確認で停止」のため、最終画面で停止しました。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
            Assert.Null(desktop.Listing())
        End Using
    End Sub

    <Fact>
    Public Sub RelistForm_FillsEveryFieldByTheNewMethod_NarrowsALongDescription_AndCompletes()
        ' The description is 500 full-width Ａ followed by an escaped ampersand, and it must arrive
        ' narrowed to half-width with &amp; decoded.
        Dim longItem = "1001" & vbTab & "古い題" & vbTab & "1000" & vbTab & "3000" & vbTab & New String("Ａ"c, 500) & " &amp; 説明" & vbLf
        Using desktop As New Desktop("mbokSAI.exe", longItem)
            desktop.Run(Values("1", "1800", "13", "True", "3", "5", "4", "8", "5", "2", "6", "3", "7", "True", "12", "0",
                               "9", "やや傷や汚れあり", "10", "落札者負担", "17", "【前】", "18", "【後】"))
            Assert.Equal("2", desktop.Result())
            ' The hand-off file is gone after a completed run.
            Assert.False(IO.File.Exists(desktop.HandOffFile))
            Assert.Equal({"relist of item 1001", "新しい題", "1800", "", "5", "8", "2", "3", "1", "4", "0", "【前】" & New String("A"c, 500) & " & 説明【後】"},
                         desktop.Stored("listing", "new_item_title", "pri", "upri", "period", "hour", "retry_init", "item_num", "t2", "item_condition", "ship_fee_free_flg", "new_item_comment"))
        End Using
    End Sub

    <Fact>
    Public Sub RelistForm_FillsPeriodAndHourByTheOldMethod_AndRewritesTheDescription()
        Using desktop As New Desktop("mbokSAI.exe", Item.Replace("説明", "ＡＢＣ説明"))
            desktop.Run(Values("2", "2000", "3", "5", "4", "8", "6", "3", "14", "False", "10", "出品者負担", "12", "1",
                               "16", "on", "19", "明<br>二", "20", "明／二", "21", "True", "22", "True"))
            Assert.Equal({"2000", "5", "8", "1", "1", "1", "ABC説明／二行目"},
                         desktop.Stored("upri", "period", "hour", "item_num", "t2", "ship_fee_free_flg", "new_item_comment"))
        End Using
    End Sub

    <Fact>
    Public Sub RelistForm_DeletesTheDescriptionWhenAsked_BeforeAppending()
        Using desktop As New Desktop("mbokSAI.exe", Item)
            desktop.Run(Values("15", "True", "18", "【後】"))
            Assert.Equal({"【後】"}, desktop.Stored("new_item_comment"))
        End Using
    End Sub

    <Fact>
    Public Sub ItemPage_GivesTheDescriptionWithItsEmoji_CutAtTheAddedLine()
        ' The description holds a known emoji image at an absolute URL, an unknown one at a
        ' relative path, an escaped ampersand and a line starting 以下追記), from which point
        ' everything must be cut.
        Dim emojiItem = "1001" & vbTab & "古い題" & vbTab & "1000" & vbTab & "" & vbTab &
            "晴れ<img src=""https://img.mbok.jp/e/001.gif"">です<br>&amp;記号<img src=""/e/999.gif""><br>以下追記)<br>消える行" & vbLf
        Using desktop As New Desktop("mbokSAI.exe", emojiItem)
            desktop.Run(Values("11", "True"))
            Assert.Equal({"晴れ" & ChrW(&HE737) & "です\n&記号"}, desktop.Stored("new_item_comment"))
        End Using
    End Sub

    <Fact>
    Public Sub ItemPage_WithNoDescriptionToTake_LeavesTheFormsOwnToAppendTo()
        Using desktop As New Desktop("mbokSAI.exe", Item.Replace("説明<br>二行目", ""))
            desktop.Run(Values("11", "True", "18", "【後】"))
            Assert.Equal("説明文の取得・変換に失敗しました。", desktop.Message())
            Assert.Equal({"【後】"}, desktop.Stored("new_item_comment"))
        End Using
    End Sub

    <Fact>
    Public Sub ShippingChange_StoresTheMethodsOfTheLetters_ThenRelists()
        Using desktop As New Desktop("mbokSAI.exe", Item)
            desktop.Run(Values("27", "True", "25", "AB", "26", "ａｃi", "10", "出品者負担"))
            Assert.Equal("2", desktop.Result())
            Assert.Equal({"s7 s10 s19", "1"}, desktop.Stored("shipping", "ship_fee_free_flg"))
        End Using
    End Sub

    <Fact>
    Public Sub Password_IsPastedWhenTheSiteAsksForIt_AndLeftOffTheClipboard()
        Using desktop As New Desktop("mbokSAI.exe", Item, "pw-123")
            desktop.Run(Values("23", "pw-123", "24", "True"))
            ' The password must be off the clipboard before the message shows.
            Assert.DoesNotContain("pw-123", desktop.ClipboardOnMessage())
            Assert.Equal("「確認で停止」のため、最終画面で停止しました。", desktop.MessageThenClose())
            desktop.Run(Values("23", "pw-123"))
            Assert.Equal("2", desktop.Result())
            Assert.Equal({"relist of item 1001"}, desktop.Stored("listing"))
        End Using
    End Sub

    <Fact>
    Public Sub ThousandItems_StopsTheRelist()
        ' A thousand items, ids 1001 to 2000, hit the limit, and unlike the listing program this
        ' one ends with result 1, not 3.
        Dim items = String.Concat(Enumerable.Range(1001, 1000).Select(Function(id) id & vbTab & "題" & vbTab & "100" & vbTab & vbTab & "説明" & vbLf))
        Using desktop As New Desktop("mbokSAI.exe", items)
            desktop.Run(Values())
            Assert.Equal("出品数上限のため停止しました。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
        End Using
    End Sub

    <Fact>
    Public Sub StopButton_StopsAtTheNextPage()
        Using desktop As New Desktop("mbokSAI.exe", Item, "pw-123")
            desktop.Run(Values("23", "pw-123"))
            ' Stop pressed mid-run must take effect at the next page, with result 1 and no
            ' listing.
            desktop.PressStop()
            Assert.Equal("停止しました。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
            Assert.Null(desktop.Listing())
        End Using
    End Sub
End Class
