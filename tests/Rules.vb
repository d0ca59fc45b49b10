' The rules that the jobs of both programs rest on and that need no page.
Public Class Rules

    <Fact>
    Public Sub DecryptString_ReadsAHandOffFileThatTheCallerWrote_LineForLine()
        Dim lines = {"タイトル", "1500", "", "説明<br>&amp;", "True"}
        Dim handOff = caller.Caller.EncryptString(String.Join(vbCrLf, lines), "YOUR_DECRYPTION_KEY")
        ' Split keeps empty entries so that the blank line survives the round trip.
        Assert.Equal(lines, mbokSIN.Form1.DecryptString(handOff, "YOUR_DECRYPTION_KEY").Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub DecryptString_FoldsAKeyLongerThanTheCiphersKeyByXor()
        ' A 40-byte key: its first 32 bytes form the AES key and its first 16 the IV, and the
        ' bytes past those are XORed back in.
        Dim key = "0123456789abcdefghijklmnopqrstuvwxyzABCD"
        Dim bytes = Encoding.UTF8.GetBytes(key)
        Dim aesKey = bytes.Take(32).ToArray()
        Dim iv = bytes.Take(16).ToArray()
        ' Bytes 32 to 39 fold into key bytes 0 to 7, so key byte 0 becomes '0' Xor 'w'.
        For i = 32 To 39
            aesKey(i - 32) = aesKey(i - 32) Xor bytes(i)
        Next
        ' Bytes 16 to 39 fold in modulo 16, so IV byte 0 becomes '0' Xor 'g' Xor 'w'.
        For i = 16 To 39
            iv(i Mod 16) = iv(i Mod 16) Xor bytes(i)
        Next
        Using aes As New RijndaelManaged With {.Key = aesKey, .IV = iv}
            Dim plain = Encoding.UTF8.GetBytes("再出品")
            Dim handOff = Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
            Assert.Equal("再出品", mbokSAI.Form1.DecryptString(handOff, key))
        End Using
    End Sub

    <Fact>
    Public Sub EmojiHenkan_TurnsKnownEmojiIntoTheirCharacters_DropsUnknownOnes_DecodesEntities()
        ' Unquoted src, absolute or relative paths, .gif or .png and extra attributes must all
        ' match, and the unknown 999 image is dropped.
        Assert.Equal("晴" & ChrW(&HE737) & "雨" & ChrW(&HE702) & "？ &<>",
                     mbokSAI.Form1.emoji_henkan("晴<img src=http://img.mbok.jp/e/001.gif>雨<img src=/e/002.png alt=x>？<img src=/e/999.gif> &amp;&lt;&gt;"))
    End Sub

    <Fact>
    Public Sub LenB_CountsShiftJisBytes()
        ' In Shift_JIS, a and b take one byte each, あ and い two each and half-width ｱ one:
        ' 1+1+2+2+1 = 7.
        Assert.Equal(7, mbokSAI.Form1.LenB("abあいｱ"))
    End Sub

    <Fact>
    Public Sub HasString_NeverMatchesAnEmptyWord()
        Assert.True(mbokSAI.Form1.HasString("再出品します", "出品"))
        ' String.Contains returns True for an empty word, but HasString must return False in both
        ' programs.
        Assert.False(mbokSAI.Form1.HasString("再出品します", ""))
        Assert.False(mbokSIN.Form1.HasString("出品します", ""))
    End Sub
End Class
