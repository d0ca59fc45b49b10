' Stand-in for the larger program that starts these two. From a plain text file of values, one
' a line, it writes the encrypted hand-off file beside the chosen exe with the key that exe
' reads, starts the exe, waits for it and prints the result code it wrote on close.
'   mono caller.exe PATH/mbokSAI.exe|PATH/mbokSIN.exe VALUES-FILE
Public Module Caller
    Sub Main(args As String())
        Dim exe = IO.Path.GetFullPath(args(0))
        Dim relist = IO.Path.GetFileName(exe).ToLowerInvariant() = "mboksai.exe"
        Dim folder = IO.Path.GetDirectoryName(exe)
        Dim handOff = If(relist, "mbok_sai.txt", "mbok_sin.txt")
        IO.File.WriteAllText(IO.Path.Combine(folder, handOff), EncryptString(IO.File.ReadAllText(args(1)), If(relist, "Dje4OUsr", "YOUR_DECRYPTION_KEY")))
        Using program = Process.Start(New ProcessStartInfo(exe) With {.UseShellExecute = False})
            program.WaitForExit()
        End Using
        Console.WriteLine(IO.File.ReadAllText(IO.Path.Combine(folder, "re_" & handOff)))
    End Sub

    ' AES with the key and the IV both made from the key text, as the programs' DecryptString
    ' reads it; Base64 text.
    Public Function EncryptString(text As String, key As String) As String
        Using aes As New RijndaelManaged
            Dim keyBytes = Encoding.UTF8.GetBytes(key)
            aes.Key = Fold(keyBytes, aes.Key.Length)
            aes.IV = Fold(keyBytes, aes.IV.Length)
            Dim plain = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length))
        End Using
    End Function

    ' The key's bytes, padded with zeros or folded by XOR to the size that the cipher takes.
    Private Function Fold(bytes As Byte(), size As Integer) As Byte()
        Dim folded(size - 1) As Byte
        For i = 0 To bytes.Length - 1
            folded(i Mod size) = folded(i Mod size) Xor bytes(i)
        Next
        Return folded
    End Function
End Module
