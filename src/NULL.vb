' Runs a Windows Forms program whose form, on load, decrypts a DES-encrypted file under the common
' application data folder and then closes itself. The key string is UTF-8 encoded and folded by
' ResizeBytesArray into both the DES key and the IV, so EncryptFile and DecryptFile derive
' identical parameters from the same string. EncryptFile writes ciphertext beside the source with
' ".dat" appended. DecryptFile writes Shift-JIS text to a name made by dropping ".dll" or
' appending ".dec".
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

Public Class NULL


    <STAThread()> _
    Public Shared Sub Main()
        Windows.Forms.Application.Run(New NULL)
    End Sub

    Public Shared ReadOnly PASS_FOLDER As String = "\SOLMEVIA\販売図面デラックス"
    Public Shared ReadOnly PASS_TXT As String = PASS_FOLDER & "\mspcc.txt"
    Public Shared ReadOnly PASS_KEY As String = "YOUR_FILE_KEY"
    ''' <summary>
    ''' Load joins this to the common application data path, and DecryptFile drops ".dll" from it,
    ''' so the output is mspcc in the same folder.
    ''' </summary>
    Public Shared ReadOnly PASS_ENC As String = PASS_FOLDER & "\mspcc.dll"

    Private Sub NULL_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        '存在するSpecialFolderを指定する
        Try
            ' Any exception is swallowed here, so the form closes whether or not decryption
            ' succeeded.
            DecryptFile(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & PASS_ENC, PASS_KEY)
        Catch ex As Exception
        End Try
        Me.Close()
    End Sub

    'ファイルを暗号化します。
    Private Function EncryptFile(ByVal fileName As String, ByVal key As String) As Boolean
        Dim ret As Boolean = False
        Try
            Dim fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
            ' The upper bound is the file length minus one, so an empty file gives an empty array.
            Dim rawBytes(CInt(fs.Length - 1)) As Byte
            fs.Read(rawBytes, 0, rawBytes.Length)
            fs.Close()

            Dim des As New DESCryptoServiceProvider()
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
            ' DES uses 8-byte keys and IVs, so both get the same 8 bytes from the key string and
            ' the IV equals the key.
            des.Key = ResizeBytesArray(keyBytes, des.Key.Length)
            des.IV = ResizeBytesArray(keyBytes, des.IV.Length)
            '書き込むファイルを開く
            Dim enFile As String = fileName & ".dat"
            Dim outFs As New FileStream(enFile, FileMode.Create, FileAccess.Write)
            '書き込むファイルをフォーマットする（どんな書き込む形にするか）
            Dim ct As ICryptoTransform = des.CreateEncryptor()
            Dim encStream As New CryptoStream(outFs, ct, CryptoStreamMode.Write)
            '変形して書き込む
            encStream.Write(rawBytes, 0, rawBytes.Length)
            encStream.Close()
            outFs.Close()
            ret = True
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    'ファイルを復号化します。
    Private Function DecryptFile(ByVal fileName As String, ByVal key As String) As Boolean
        Dim ret As Boolean = False
        Try
            'Create DES Transformations
            Dim des As New DESCryptoServiceProvider()
            '適当なキーを設定する
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(key)
            des.Key = ResizeBytesArray(keyBytes, des.Key.Length)
            des.IV = ResizeBytesArray(keyBytes, des.IV.Length)
            Using fs As New FileStream(fileName, FileMode.Open, _
                    FileAccess.Read)
                '読込み用の変換を作成
                Dim ct As ICryptoTransform = des.CreateDecryptor()
                Using cs As New CryptoStream(fs, ct, _
                        CryptoStreamMode.Read)
                    '元に戻したものの保存先のファイル名
                    Dim decFileName As String
                    ' The check is case-insensitive, so "X.DLL" also becomes "X".
                    If fileName.ToLower.EndsWith(".dll") Then
                        decFileName = fileName.Substring(0, fileName.Length - 4)
                    Else
                        decFileName = fileName & ".dec"
                    End If
                    Using sw As New StreamWriter(decFileName, False, _
                            System.Text.Encoding.GetEncoding("sjis"))
                        ' The plaintext is decoded and re-encoded as Shift-JIS, so the output is
                        ' rebuilt text rather than a raw byte copy.
                        Dim tr As New StreamReader(cs, Encoding.GetEncoding("sjis"))
                        sw.Write(tr.ReadToEnd)
                        'そつなく閉じる処理
                        sw.Flush()
                        tr.Close()
                        sw.Close()
                    End Using
                    cs.Close()
                End Using
                fs.Close()
            End Using
            ret = True
        Catch ex As Exception
            Throw ex
        End Try
        Return ret
    End Function

    Public Function ResizeBytesArray(ByVal bytes As Byte(), ByVal newSize As Integer) As Byte()
        ' newSize must be at least 1 for the fold below to have a slot to write into.
        Dim newBytes(newSize - 1) As Byte
        Try
            ' Shorter input is zero-padded: 5 bytes at size 8 fill slots 0 to 4 and leave 5 to 7
            ' as zero.
            If bytes.Length <= newSize Then
                '新しい配列のほうが大きいか同じ時
                For i As Integer = 0 To bytes.Length - 1
                    newBytes(i) = bytes(i)
                Next
            Else
                Dim j As Integer = 0
                For i As Integer = 0 To bytes.Length - 1
                    ' Longer input is XOR-folded cyclically: 10 bytes at size 8 put bytes 8 and 9
                    ' into slots 0 and 1 by XOR.
                    newBytes(j) = newBytes(j) Xor bytes(i)
                    j += 1
                    If j >= newBytes.Length Then
                        j = 0
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return newBytes
    End Function

End Class
