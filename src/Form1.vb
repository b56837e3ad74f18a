' Builds a patched copy of a user-chosen disc image next to the original, using data embedded in
' the program's resources. Form load makes the hidden c:\TmpBK folder, and the Button1 handler
' writes the sdata resource there as msdres.bin. The handler then builds the output in three
' passes: it writes the index resource at offset 0, copies ranges of 2048-byte sectors from their
' listold positions to their listnew positions, and overwrites byte spans with records from sdata1
' read out of msdres.bin. Form-level fields carry values between these steps, and the two
' RichTextBoxes hold the resource lists so that their Lines can be indexed.
Imports System.IO

Public Class Form1

    Dim isosize As Long
    Dim temp() As Byte
    Dim temp1() As Byte
    Dim sline As String
    Dim sline1 As String
    Dim sline2 As String
    Dim sline3 As String
    Dim poffset As String
    Dim pfilesize As String
    Dim isooffset As String
    Dim SpiltStr As String
    Dim sFilename As String
    Dim m As Integer
    Dim newisooffset As String
    Dim newisooffset2 As String
    Dim oldisooffset As String
    Dim bl1 As Long
    Dim bl2 As Long
    Dim oldo As Long
    Dim newo As Long

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PictureBox1.Image = My.Resources.mainpic
        Label1.Text = ""
        ProgressBar1.Visible = False
        ' The folder must exist before Button1 writes msdres.bin into it, so it is created only
        ' when Dir finds nothing there.
        If Dir("c:\TmpBK", vbDirectory) = "" Then
            MkDir("c:\TmpBK")
            SetAttr("c:\TmpBK", vbHidden)
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        End
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim dopen As New OpenFileDialog
        dopen.Filter = "ISO(*.iso)|*.iso|ALL File (*.*)|*.*"
        dopen.Title = "打开PSP深红房间逆转原版ISO文件"
        dopen.FilterIndex = 1
        If dopen.ShowDialog = DialogResult.OK Then
            ' The byte length is the only check on the input; any other size goes to the message
            ' at the end.
            isosize = My.Computer.FileSystem.GetFileInfo(dopen.FileName).Length
            If isosize = 901513216 Then
                temp = My.Resources.sdata
                ' msdres.bin is the source of every span copied by the patch pass below, read by
                ' offset.
                Using fs As New System.IO.FileStream("c:\TmpBK\msdres.bin", System.IO.FileMode.OpenOrCreate)
                    fs.Write(temp, 0, temp.Length)
                    fs.Close()
                End Using

                SpiltStr = "."
                For i As Integer = 1 To Len(dopen.FileName)
                    ' m ends as the position of the last "."; the output name keeps everything
                    ' before it and adds the suffix. A file name with no "." of its own is
                    ' kept whole.
                    m = InStrRev(dopen.FileName, SpiltStr, , CompareMethod.Binary)
                Next
                ' If the last "." lies inside the directory part, the whole path is kept. For
                ' "D:\x\game.iso", m is 10 and the directory length is 4, so the output is
                ' "D:\x\game_CN_TorroDex.ISO".
                If m <= Len(Path.GetDirectoryName(dopen.FileName)) Then m = Len(dopen.FileName) + 1
                sFilename = Mid(dopen.FileName, 1, m - 1) & "_CN_TorroDex.ISO"
                ProgressBar1.Visible = True
                ' Disabling the button keeps DoEvents calls below from starting this handler again
                ' mid-copy.
                Button1.Enabled = False
                oldo = 0
                newo = 0
 
                Using infile As New System.IO.FileStream(dopen.FileName, System.IO.FileMode.Open)
                    Using outfile As New System.IO.FileStream(sFilename, System.IO.FileMode.OpenOrCreate)
                        RichTextBox1.Text = ""
                        RichTextBox2.Text = ""
                        ' Line k of listnew and line k of listold pair the new and old start
                        ' sectors of one range.
                        RichTextBox1.Text = My.Resources.listnew
                        RichTextBox2.Text = My.Resources.listold
                        temp1 = My.Resources.index
                        outfile.Seek(0, System.IO.SeekOrigin.Begin)
                        ' The index goes first, and sector ranges then land at their own offsets
                        ' after it.
                        outfile.Write(temp1, 0, temp1.Length)

                        Dim k As Integer
                        For k = 0 To RichTextBox1.Lines.Length - 1
                            If k < 11 Then
                                sline1 = RichTextBox1.Lines(k)
                                sline2 = RichTextBox1.Lines(k + 1)
                                sline3 = RichTextBox2.Lines(k)
                                ' Val reads the sector number from the leading digits of the
                                ' 7-character field.
                                newisooffset = Mid(sline1, 1, 7)
                                newisooffset2 = Mid(sline2, 1, 7)
                                oldisooffset = Mid(sline3, 1, 7)
                                ' The range length is the gap between consecutive new starts in
                                ' sectors times 2048. For starts of 100 and 150, that is 50 × 2048
                                ' = 102,400 bytes.
                                bl1 = Val(newisooffset2) * 2048 - Val(newisooffset) * 2048
                                bl2 = 10000000
                                ' Larger ranges are copied in 85 blocks of 10,000,000 bytes plus a
                                ' remainder.
                                If bl1 <= 850000000 Then
                                    ' An upper bound of bl1 - 1 gives a buffer of exactly bl1
                                    ' bytes, holding the whole range at once.
                                    Dim contents(bl1 - 1) As Byte
                                    infile.Seek(Val(oldisooffset) * 2048, System.IO.SeekOrigin.Begin)
                                    infile.Read(contents, 0, contents.Length)
                                    outfile.Seek(Val(newisooffset) * 2048, System.IO.SeekOrigin.Begin)
                                    outfile.Write(contents, 0, contents.Length)
                                Else
                                    ' For bl1 = 900,000,000, the loop moves 85 × 10,000,000 =
                                    ' 850,000,000 bytes and contents1 takes the last 50,000,000.
                                    Dim contents(bl2 - 1) As Byte
                                    oldo = Val(oldisooffset) * 2048
                                    newo = Val(newisooffset) * 2048
                                    Dim m1 As Integer
                                    For m1 = 1 To 85
                                        infile.Seek(oldo, System.IO.SeekOrigin.Begin)
                                        infile.Read(contents, 0, contents.Length)
                                        outfile.Seek(newo, System.IO.SeekOrigin.Begin)
                                        outfile.Write(contents, 0, contents.Length)
                                        ' The read and write positions advance together, so each
                                        ' block keeps its offset within the range.
                                        oldo += bl2
                                        newo += bl2
                                    Next
                                    Dim contents1(bl1 - (85 * bl2) - 1) As Byte
                                    infile.Seek(oldo, System.IO.SeekOrigin.Begin)
                                    infile.Read(contents1, 0, contents1.Length)
                                    outfile.Seek(newo, System.IO.SeekOrigin.Begin)
                                    outfile.Write(contents1, 0, contents1.Length)
                                End If
                                Label1.Text = "正在重建汉化版ISO,请稍候..."
                                ' The percentage uses the total line count. With 12 lines, k = 10
                                ' gives 1100 / 12 ≈ 91.7, stored as 92.
                                ProgressBar1.Value = ((k + 1) * 100) / RichTextBox1.Lines.Length
                                Application.DoEvents()
                            End If
                        Next
                        outfile.Close()
                    End Using
                    infile.Close()
                End Using
                ProgressBar1.Visible = False
                RichTextBox1.Text=""
                ' sdata1 lists the patch records, one per line.
                RichTextBox1.Text=My.Resources.sdata1
                Using infile1 As New System.IO.FileStream("c:\TmpBK\msdres.bin", System.IO.FileMode.Open)
                    Using outfile1 As New System.IO.FileStream(sFilename, System.IO.FileMode.Open)
                        Dim jj As Integer
                        For jj = 0 To RichTextBox1.Lines.Length - 1
                            sline = RichTextBox1.Lines(jj)
                            ' Blank lines are skipped, but the status label is still refreshed.
                            If sline <> "" Then
                                ' Each record has three 8-character hex fields at columns 1, 10
                                ' and 19: source offset in msdres.bin, length, and destination
                                ' offset in the output. "&H" & text converts as hexadecimal, so
                                ' "00000010 00000020 00001000" copies 32 bytes from 0x10 to
                                ' 0x1000.
                                poffset = Mid(sline, 1, 8)
                                pfilesize = Mid(sline, 10, 8)
                                isooffset = Mid(sline, 19, 8)
                                Dim patchdata(("&H" & pfilesize) - 1) As Byte
                                infile1.Seek("&H" & poffset, System.IO.SeekOrigin.Begin)
                                infile1.Read(patchdata, 0, patchdata.Length)
                                outfile1.Seek("&H" & isooffset, System.IO.SeekOrigin.Begin)
                                outfile1.Write(patchdata, 0, patchdata.Length)
                                Application.DoEvents()
                            End If
                            Label1.Text = "正在打补丁,请稍候..."
                            Application.DoEvents()
                        Next
                        outfile1.Close()
                    End Using
                    infile1.Close()
                End Using
                ' The temp file is removed only after both passes end normally.
                Kill("c:\TmpBK\msdres.bin")
                Label1.Text = ""
                Button1.Enabled = True
                MsgBox("补丁完成！")
            Else
                MsgBox("原版魔界战记通讯对战版ISO的容量是 901,513,216 字节，目标ISO容量" & isosize & "字节，不符！")
            End If
        End If
    End Sub

End Class
