' 002_mbokSIN's jobs, each run as its caller runs it, against the stand-in site.
Public Class ListingTests
    Private Const Items As String = ""

    ' Hand-off values for a plain listing, but for the changes (line, value, ...)
    Private Shared Function Values(ParamArray changes As String()) As String()
        Return Desktop.Values({"新品", "0", "説明", "0", "0", "2084", "", "1000", "12", "0", "", "", "", "", "", "", "", "", "0", "1",
                              "False", "False", "False", "False", "False", "False", "False", "False", "False", "False", "False", "False",
                              "False", "False", "False", "1", "0", "False", ""}, changes)
    End Function

    <Fact>
    Public Sub Start_RefusesWithoutItsHandOffFile_ElseTitlesItselfAndOpensTheCategorysListingPage()
        Using desktop As New Desktop("mbokSIN.exe", Items)
            ' A run with no hand-off values must refuse with the cannot-be-used-alone message and
            ' result 3.
            desktop.Run()
            Assert.Equal("この実行ファイルは、単独では使用できません。", desktop.Message())
            Assert.Equal("3", desktop.Result())
            desktop.Run(Values("37", "True"))
            Assert.NotNull(desktop.Window(Function(title) title = "[出品中]　新品"))
            Assert.Equal("「確認で停止」のため、最終画面で停止しました。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
            Assert.Null(desktop.Listing())
        End Using
    End Sub

    <Fact>
    Public Sub Images_ReachTheSiteThroughTheFileChooser()
        ' New Byte(99) has upper bound 99, so a.jpg holds 100 bytes and b.jpg 200, and the sizes
        ' the site records show each whole file went through.
        Dim folder = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        IO.File.WriteAllBytes(IO.Path.Combine(folder, "a.jpg"), New Byte(99) {})
        IO.File.WriteAllBytes(IO.Path.Combine(folder, "b.jpg"), New Byte(199) {})
        Using desktop As New Desktop("mbokSIN.exe", Items)
            desktop.Run(Values("10", IO.Path.Combine(folder, "a.jpg"), "11", IO.Path.Combine(folder, "b.jpg")))
            Assert.Equal({"new in category 2084", "a.jpg (100 bytes), b.jpg (200 bytes)"}, desktop.Stored("listing", "images"))
        End Using
    End Sub

    <Fact>
    Public Sub ShippingChange_StoresExactlyTheTickedMethods_ThenFillsTheForm()
        Using desktop As New Desktop("mbokSIN.exe", Items)
            desktop.Run(Values("20", "True", "22", "True", "30", "True", "31", "True"))
            Assert.Equal({"s1 s6 s12 s14", "新品"}, desktop.Stored("shipping", "ttl"))
        End Using
    End Sub

    <Fact>
    Public Sub ListingForm_FillsEveryField_AndCompletesWithNoImageToUpload()
        Using desktop As New Desktop("mbokSIN.exe", Items)
            desktop.Run(Values("1", "5000", "2", "一<BR>二<Br>三<bR>四<br>五", "3", "4", "4", "100", "7", "1200", "8", "0", "9", "5",
                               "18", "2", "19", "3", "35", "3", "36", "1"))
            Assert.Equal("2", desktop.Result())
            Assert.Equal({"新品", "一\n二\n三\n四\n五", "2", "3", "4000", "100", "1", "1200", "3", "1", "5000", "5", "0", ""},
                         desktop.Stored("ttl", "cmt", "retry_init", "item_num", "wei", "siz", "t2", "pri", "item_condition", "ship_fee_free_flg", "upri", "period", "hour", "images"))
            desktop.Run(Values("8", "0", "33", "True"))
            Assert.Equal({"", "12", "(not sent)"}, desktop.Stored("upri", "hour", "t2"))
        End Using
    End Sub

    <Fact>
    Public Sub ListingForm_StopsBeforeNextForASoldRelist()
        Using desktop As New Desktop("mbokSIN.exe", Items)
            desktop.Run(Values("34", "True"))
            Assert.Equal("販売済み再出品のため、停止しました。" & vbCrLf & vbCrLf & "項目を確認し、以降は手動で出品を完了させてください。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
            Assert.Null(desktop.Listing())
        End Using
    End Sub

    <Fact>
    Public Sub Password_IsPastedWhenTheSiteAsksForIt_AndLeftOffTheClipboard()
        Using desktop As New Desktop("mbokSIN.exe", Items, "pw-456")
            desktop.Run(Values("38", "pw-456", "34", "True"))
            ' The password travels by clipboard, so by the time the stop message shows, the
            ' clipboard must no longer hold it.
            Assert.DoesNotContain("pw-456", desktop.ClipboardOnMessage())
            desktop.MessageThenClose()
            ' Without the stop, the same password carries the run through to a completed listing.
            desktop.Run(Values("38", "pw-456"))
            Assert.Equal("2", desktop.Result())
            Assert.Equal({"new in category 2084"}, desktop.Stored("listing"))
        End Using
    End Sub

    <Fact>
    Public Sub ThousandItems_StopsTheListing()
        ' A thousand tab-separated items reach the listing limit, so the run stops with result 3
        ' before listing anything.
        Using desktop As New Desktop("mbokSIN.exe", String.Concat(Enumerable.Range(1, 1000).Select(Function(id) id & vbTab & "題" & vbTab & "100" & vbTab & vbTab & "説明" & vbLf)))
            desktop.Run(Values())
            Assert.Equal("出品数上限のため停止しました。", desktop.MessageThenClose())
            Assert.Equal("3", desktop.Result())
        End Using
    End Sub

    <Fact>
    Public Sub StopButton_StopsAtTheNextPage()
        Using desktop As New Desktop("mbokSIN.exe", Items, "pw-456")
            desktop.Run(Values("38", "pw-456"))
            ' Stop is pressed mid-run, and the job must act on it at the next page, ending with
            ' result 1 and no listing.
            desktop.PressStop()
            Assert.Equal("停止しました。", desktop.MessageThenClose())
            Assert.Equal("1", desktop.Result())
            Assert.Null(desktop.Listing())
        End Using
    End Sub
End Class
