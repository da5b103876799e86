' Tests check the NULL form's file decryption and key resizing. One test encrypts Shift-JIS text
' through the private EncryptFile by reflection, copies the result to the path Main reads, and
' expects Main to write those exact bytes back. Another expects Main to write nothing when that
' file is absent. xUnit calls Dispose after each test, which deletes both files.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Xunit

Public Class NULLTests
    Implements IDisposable

    Private ReadOnly CommonData As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Private ReadOnly EncPath As String = CommonData & NULL.PASS_ENC
    ''' <summary>
    ''' Drops the last four characters (".dll") of EncPath to get the path where the tests expect
    ''' Main's output.
    ''' </summary>
    Private ReadOnly DecPath As String = EncPath.Substring(0, EncPath.Length - ".dll".Length)

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(EncPath)
        File.Delete(DecPath)
    End Sub

    <Fact>
    Public Sub MainDecryptsTheInstalledFileIntoShiftJisText()
        Dim sjis As Encoding = Encoding.GetEncoding("sjis")
        Dim text As String = "一行目のテキスト" & vbCrLf & "二行目 ABC 123" & vbCrLf & "三行目：パスワード"
        Dim plain As String = Path.GetTempFileName()
        File.WriteAllText(plain, text, sjis)
        Dim encrypt As MethodInfo = GetType(NULL).GetMethod("EncryptFile", BindingFlags.NonPublic Or BindingFlags.Instance)
        Using form As New NULL
            encrypt.Invoke(form, New Object() {plain, NULL.PASS_KEY})
        End Using
        ' File.Copy doesn't create folders, so the folder must exist first.
        Directory.CreateDirectory(CommonData & NULL.PASS_FOLDER)
        File.Copy(plain & ".dat", EncPath, True)
        File.Delete(plain)
        File.Delete(plain & ".dat")

        NULL.Main()

        Assert.Equal(sjis.GetBytes(text), File.ReadAllBytes(DecPath))
    End Sub

    <Fact>
    Public Sub MainWithNoInstalledFileWritesNothing()
        File.Delete(EncPath)

        NULL.Main()

        Assert.False(File.Exists(DecPath))
    End Sub

    <Fact>
    Public Sub ResizeBytesArrayPadsAShortKeyAndFoldsALongOne()
        Using form As New NULL
            ' A short key is padded with zeros up to the requested length.
            Assert.Equal(New Byte() {1, 2, 3, 0}, form.ResizeBytesArray(New Byte() {1, 2, 3}, 4))
            ' Bytes past the length are XORed onto the front, so index 4 folds onto index 0 and
            ' index 5 onto index 1.
            Assert.Equal(New Byte() {1 Xor 5, 2 Xor 6, 3, 4}, form.ResizeBytesArray(New Byte() {1, 2, 3, 4, 5, 6}, 4))
        End Using
    End Sub

End Class
