' Lists the paper sources that the receipt printer's driver reports, and prints a fixed sample
' receipt from the source the user chooses. On load, the form opens the driver through the APDDM
' object, reads the source codes into dmData and their names into ddlSource, and selects the entry
' matching the driver's current source. The print button opens the driver again and writes the
' code at the chosen list position. It then reads back the resulting DEVMODE and hands it to a
' fresh PrintDocument, whose PrintPage handler draws the receipt. Each handler opens and closes
' the driver itself, so ddlSource entry i and dmData(i) must describe the same source.
Imports System.Text
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports com.epson.pos.driver

Public Class Form1

    ''' <summary>
    ''' The same name goes to OpenW and to PrinterSettings in both handlers, so the driver session
    ''' and the print job target one queue.
    ''' </summary>
    Private Const PRINTER_NAME As String = "EPSON TM-T88V Receipt"

    ''' <summary>
    ''' One driver API object is shared by both handlers; each opens it with exclusive control and
    ''' closes it in its own Finally before returning.
    ''' </summary>
    Private m_objAPI As APDDM = New APDDM()
    ''' <summary>
    ''' WithEvents ties pdPrint_Print to whatever PrintDocument is stored here, so replacing it in
    ''' cmdPrint_Click keeps the PrintPage handler attached.
    ''' </summary>
    Private WithEvents pdPrint As PrintDocument
    ''' <summary>
    ''' Holds the paper source codes, in the same order as ddlSource's entries; Form1_Load fills it
    ''' and cmdPrint_Click reads it. ReDim dmData(sCount) makes sCount + 1 slots, and only the first
    ''' sCount are filled.
    ''' </summary>
    Private dmData() As Short

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim ret As UInt32

        Dim dmPaper As Int32 'In用紙
        Dim i As Int32
        Dim dmBuf(1) As Short '用紙種類
        Dim sCount As UInt32 '用紙個数
        Dim sSize As UInt32 '最大サイズ

        Dim bufName() As Byte '用紙名
        Dim bufNameList() As Byte '用紙名バッファ
        Dim sNameSize As UInt32 '用紙名バッファの要素数
        Dim sNameMax As UInt32 '用紙名最大サイズ

        Dim pBuf As IntPtr
        Dim pName As IntPtr

        Dim j As Int32
        Dim opened As Boolean

        Try

            pdPrint = New PrintDocument()
            pdPrint.PrinterSettings.PrinterName = PRINTER_NAME
            ' The current printer settings go to OpenW as a DEVMODE handle, so the driver session
            ' starts from them.
            pBuf = pdPrint.PrinterSettings.GetHdevmode()

            '*****************************************
            ' プリンタをオープンする
            '*****************************************
            ' プリンタデバイスをオープンする
            ' SpoolIO: 1         排他制御をする
            ret = m_objAPI.OpenW(PRINTER_NAME, 1, pBuf)
            ' The driver reads the DEVMODE during OpenW; GetHdevmode leaves it to the caller to free.
            Marshal.FreeHGlobal(pBuf)
            If (ret = 0) Then
                opened = True
                '*****************************************
                ' 用紙リストを取得する
                '*****************************************
                ' 用紙のデータを取得する
                ret = m_objAPI.GetRange(15, pBuf, sSize, sCount)
                ' On success pBuf points at sCount Short source codes (item 15 is the paper
                ' source), reusing the variable after the DEVMODE handle was freed.
                If (ret = 0) Then

                    ' 初期のデータを取得する
                    ret = m_objAPI.GetData(15, pName, sNameMax)
                    If (ret = 0) Then
                        ' 初期値を格納する変数
                        dmPaper = 0
                        ReDim dmData(sCount)
                        ' データ取得する
                        Marshal.Copy(pBuf, dmData, 0, CType(sCount, Int32))

                        ' リストボックスのインデックスを表示する
                        Marshal.Copy(pName, dmBuf, 0, 1)
                        ' sCount is UInt32, so sCount = 0 makes sCount - 1 throw
                        ' OverflowException. The Catch below shows the error and leaves the
                        ' list empty.
                        For i = 0 To CType((sCount - 1), Int32)
                            ' Finds the list position of the current source. With duplicate codes
                            ' the last match wins; with no match dmPaper stays 0, so the first
                            ' entry is selected.
                            If (dmBuf(0) = dmData(i)) Then
                                dmPaper = i
                            End If
                        Next i

                        ' 用紙リストを取得する
                        ' APD_ORF_PAPER_NAMES: 4111
                        ret = m_objAPI.GetRange(4111, pName, sNameMax, sCount)
                        ' Names arrive as sCount fixed-width UTF-16 slots filling sNameMax bytes,
                        ' so each slot is sNameMax / sCount bytes; for example, 256 bytes for 4
                        ' sources gives 64-byte slots of 32 characters.
                        If (ret = 0) Then
                            ' バッファサイズを取得する
                            sNameSize = CType(sNameMax / sCount, UInt32)

                            ' 用紙のバッファを設定する
                            ReDim bufNameList(sNameMax)

                            Marshal.Copy(pName, bufNameList, 0, CType(sNameMax, Int32))

                            Dim index As Int32
                            index = 0

                            ' index is never reset, so entry i is built from bytes i*sNameSize
                            ' through (i+1)*sNameSize-1, and the null padding is trimmed before
                            ' the name is added.
                            For i = 0 To CType((sCount - 1), Int32)
                                ' One name slot of sNameSize bytes.
                                ReDim bufName(sNameSize - 1)
                                For j = 0 To CType((sNameSize - 1), Int32)
                                    ' 用紙名バッファを取得する
                                    bufName(j) = bufNameList(index)
                                    ' インデックスのカウントアップ
                                    index = index + 1
                                Next j
                                ' 用紙名を取得する
                                ddlSource.Items.Add(Encoding.Unicode.GetString(bufName).TrimEnd(ChrW(0)))
                            Next i

                            ' 初期のデータを表示する
                            ddlSource.SelectedIndex = dmPaper
                        End If
                    End If
                End If
            End If
            ' ret holds the status of the first call that failed, because the nested Ifs stop
            ' there, so one message covers every failing step.
            If (ret <> 0) Then
                ' エラーを表示する
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            ' エラーを表示する
            MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            ' Close runs whenever OpenW succeeded, even if a later step failed or threw.
            If opened AndAlso m_objAPI.Close() <> 0 Then
                ' エラーを表示する
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' OpenW receives pBuf while it is still IntPtr.Zero, so no DEVMODE is passed in this time. ret
    ''' starts at RET_ERR, so a failed OpenW or SetData, or an exception, leaves it non-zero and
    ''' Finally shows the error.
    ''' </summary>
    Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click

        Dim dmPaper As UInt32

        Dim pBuf As IntPtr
        Dim pSize As Int32
        Const RET_ERR As Int32 = -1
        Dim ret As Int32 = RET_ERR
        Dim memoryHandle As GCHandle
        Dim opened As Boolean

        Try
            '*****************************************
            ' プリンタをオープンする
            '*****************************************
            If (m_objAPI.OpenW(PRINTER_NAME, 1, pBuf) = 0) Then
                opened = True

                ' With nothing selected, SelectedIndex is -1 and this array access throws; the
                ' Catch turns that into RET_ERR.
                dmPaper = CType(dmData(ddlSource.SelectedIndex), UInt32)
                ' The pinned handle keeps dmPaper's 4 bytes at a fixed address while SetData reads
                ' them. It is freed in Finally, after SetData returns.
                memoryHandle = GCHandle.Alloc(dmPaper, GCHandleType.Pinned)

                ' APD_ORD_PAPER_SOURCE   15
                If (m_objAPI.SetData(15, memoryHandle.AddrOfPinnedObject(), CType(Marshal.SizeOf(dmPaper), UInt32)) = 0) Then
                    ' DEVMODEを取得する
                    ret = CType(m_objAPI.GetDevmodeW(pBuf, pSize), Int32)
                    ' The call above passed a zero pointer to obtain the DEVMODE size in pSize.
                    ' This block allocates that many bytes and calls again to fill them with a
                    ' DEVMODE that carries the new source.
                    If (pSize <> 0) Then
                        pBuf = Marshal.AllocCoTaskMem(pSize)
                        If (m_objAPI.GetDevmodeW(pBuf, pSize) = 0) Then
                            'プリント実行
                            pdPrint = New PrintDocument()
                            pdPrint.PrinterSettings.PrinterName = PRINTER_NAME
                            ' The new PrintDocument takes its settings, including the chosen paper
                            ' source, from the DEVMODE the driver returned.
                            pdPrint.PrinterSettings.SetHdevmode(pBuf)
                            If pdPrint.PrinterSettings.IsValid Then
                                pdPrint.Print()
                            Else
                                MessageBox.Show("プリンタを利用できません。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            End If
                            ' ret is set to 0 even when IsValid is false, so that case shows only
                            ' the printer-unavailable message.
                            ret = 0
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ret = RET_ERR
        Finally
            ' The buffer and the pin are released before Close, which runs only if OpenW
            ' succeeded.
            Marshal.FreeCoTaskMem(pBuf)

            ' メモリバッファを解放する
            If memoryHandle.IsAllocated Then memoryHandle.Free()

            ' プリンタをクローズする
            If opened AndAlso m_objAPI.Close() <> 0 Then
                ' エラーを表示する
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            If ret <> 0 Then
                ' エラーを表示する
                MessageBox.Show("Devmode API　実行中にエラーが発生しました。", "Program13", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws the whole receipt on one page, measured in points. Each text line steps down by the
    ''' font height less 4, rounded to whole points; for example, a height of 13.6 gives 9.6, which
    ''' rounds to 10. Larger gaps between blocks are multiples of that step.
    ''' </summary>
    Private Sub pdPrint_Print(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles pdPrint.PrintPage

        Dim fntText1 As Font = New Font("ＭＳ ゴシック", 10, FontStyle.Regular, GraphicsUnit.Point)
        Dim fntText2 As Font = New Font("ＭＳ ゴシック", 20, FontStyle.Regular, GraphicsUnit.Point)
        Dim fntBarCode As Font = New Font("Courier New", 66) 'CODE39

        Dim dblFontHeight As Single
        Dim intFontHeight As Int32
        Dim intMarginLeft As Int32
        Dim intMarginTop As Int32

        e.Graphics.PageUnit = GraphicsUnit.Point

        '【画像付きで印字】
        intMarginLeft = 79
        intMarginTop = 0
        ' The image sits at 79, 0, with its pixel width and height taken as points and trimmed by
        ' 13 and 10.
        e.Graphics.DrawImage(pbImage.Image, intMarginLeft, intMarginTop, pbImage.Image.Width - 13, pbImage.Image.Height - 10)
        '【画像付きで印字】

        '行間設定 
        dblFontHeight = (fntText1.GetHeight(e.Graphics) - 4)
        intFontHeight = CType(dblFontHeight, Int32)
        '左マージン
        intMarginLeft = 10

        '【テキスト印字】
        intMarginTop = 26 + intFontHeight
        e.Graphics.DrawString("○○県××市△△町1-2-3", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("            TEL  9999-99-9999  レジ #2", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        ' This line is drawn 2 points higher than the running position; intMarginTop itself is not
        ' changed.
        e.Graphics.DrawString("        2007年10月23日 (火)   14：24", fntText1, Brushes.Black, intMarginLeft, intMarginTop - 2)

        ' The gap is 2.8 line steps; with a 10-point step, the position grows by 28 before the
        ' item lines.
        intMarginTop = CType(intMarginTop + (intFontHeight * 2.8), Int32)
        e.Graphics.DrawString("りんご                         ￥2,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("ぶどう                         ￥3,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("バナナ                         ￥4,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("レモン                         ￥5,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("夏蜜柑                         ￥6,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)

        intMarginTop = CType(intMarginTop + (intFontHeight * 3.2), Int32)
        e.Graphics.DrawString("小計                          ￥20,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("消費税  5.0%                   ￥1,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("______________________________________", fntText1, Brushes.Black, intMarginLeft, intMarginTop)

        ' The total line uses the larger font's own height minus 4 as its step, and starts 1.5
        ' points further left.
        dblFontHeight = (fntText2.GetHeight(e.Graphics) - 4)
        intFontHeight = CType(dblFontHeight, Int32)
        intMarginTop = CType(intMarginTop + (intFontHeight * 1.2), Int32)
        e.Graphics.DrawString("合計       ￥21,000", fntText2, Brushes.Black, intMarginLeft - 1.5, intMarginTop)

        '行間設定
        dblFontHeight = fntText1.GetHeight(e.Graphics)
        ' The payment lines step by the full height of fntText1, without the 4-point reduction.
        intFontHeight = CType(dblFontHeight, Int32)

        intMarginTop = CType(intMarginTop + (intFontHeight * 3.85), Int32)
        e.Graphics.DrawString("お預り                        ￥25,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)
        intMarginTop = intMarginTop + intFontHeight
        e.Graphics.DrawString("お釣り                         ￥4,000", fntText1, Brushes.Black, intMarginLeft, intMarginTop)

        intMarginTop = intMarginTop + intFontHeight
        ' The digits are drawn as plain text in Courier New, 11 points right of the margin and 6
        ' points lower.
        e.Graphics.DrawString("012345678901", fntBarCode, Brushes.Black, intMarginLeft + 11, intMarginTop + 6)
        '【テキスト印字】

        fntText1.Dispose()
        fntText2.Dispose()
        fntBarCode.Dispose()

        ' Each Print call produces exactly one page.
        e.HasMorePages = False

    End Sub

    ''' <summary>
    ''' Closing the form leaves no driver session open, because each handler closes its own.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
