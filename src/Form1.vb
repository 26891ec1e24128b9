' Reads the paper-bin setting of the named receipt printer through the APDDM driver API, lists the
' bin names in ddlSource with the current bin selected, and prints a sample receipt on the bin the
' user picks. Form1_Load fills the form's field type and one of arrByte, arrInt16 or arrInt32 with
' the raw bin values. cmdPrint_Click later reads the value at the combo box's selected index from
' that same array, so Load must succeed before printing can work. cmdPrint_Click writes the value
' into a driver DEVMODE, hands it to a PrintDocument and calls Print, which raises PrintPage and
' runs pdPrint_Print to draw the receipt. Each driver session closes its handle in Finally, and
' any failure ends in one message box.
Option Strict On

Imports System.Runtime.InteropServices

   ''' <summary>Form1 class</summary>
Public Class Form1
       Inherits System.Windows.Forms.Form

       ''' <summary>Constructor</summary>
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

	End Sub

       ''' <summary>
       ''' Letters drawn in a one-point font at the start of each header line by pdPrint_Print;
       ''' CTRL_LEFT goes before the first line and CTRL_RIGHT before the other two.
       ''' </summary>
       Const CTRL_LEFT As String = "w"
       Const CTRL_CENTER As String = "x"
       Const CTRL_RIGHT As String = "y"

       ''' <summary>
       ''' Both the APDDM session and the PrintDocument use this name, so the DEVMODE built by the
       ''' driver and the printer that receives it match.
       ''' </summary>
       Const PRINTER_NAME As String = "EPSON TM-T88IV Receipt"

       ''' <summary>
       ''' Bin value tables filled by Form1_Load; only the one matching type is allocated, and its
       ''' index order matches the order in which names are added to ddlSource.
       ''' </summary>
       Private arrInt16() As Int16
       Private arrInt32() As Int32
       Private arrByte() As Byte

       ''' <summary>
       ''' Byte width of one bin value, computed as total range bytes divided by entry count; 1, 2
       ''' or 4 select arrByte, arrInt16 or arrInt32 in both Load and Print, and any other width
       ''' leaves all three arrays unset.
       ''' </summary>
       Private type As Integer

       ''' <summary>
       ''' Declared WithEvents so that each new instance assigned in cmdPrint_Click is wired to
       ''' pdPrint_Print through its PrintPage handler.
       ''' </summary>
       Private WithEvents pdPrint As Printing.PrintDocument

       ''' <summary>The main entry point for the application.</summary>
       <STAThread()> Public Shared Sub Main()
           ' Runs the message loop on this STA thread until the form closes; Windows Forms
           ' requires the single-threaded apartment.
           Application.Run(New Form1)
       End Sub

       ''' <summary>Process at Load event of the form</summary>
       ''' <param name="sender">EventSender object</param>
       ''' <param name="e">Event object</param>
       ''' <remarks>Obtain information concerning the paper source and displays it.</remarks>
       Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

           ' Buffers that receive the current bin value; only element 0 is compared against the
           ' range entries.
           Dim ValInt16(1) As Int16
           Dim ValInt32(1) As Int32
           Dim ValByte(1) As Byte

           Dim numBase As Integer
           Dim addrData As IntPtr
           Dim pdwSize As Integer
           Dim dataSize As Integer

           Dim bytData() As Byte

           Dim hDev As IntPtr
           Dim nRet As Long

           Dim i As Integer

           Dim BasePoint As IntPtr
           ' Declared Long so that GetRange binds to its Int64 overload, and the returned address
           ' can be offset with plain arithmetic when each name is copied.
           Dim pdwParam As Long

           Dim SourceIndex As Integer

           Try

               'API open and get handle
               nRet = APDDM.APDDM_OpenW(PRINTER_NAME, APDDM.APD_OPEN_SYSTEM_DEFAULT, New APDDM.LPDEVMODEW, hDev)
               ' On a failed open nothing is listed and nRet keeps the error code, so the Finally
               ' block shows the message.
               If nRet = APDDM.SUCCESS Then
                   'current source setting
                   nRet = APDDM.APDDM_GetData(hDev, APDDM.APD_DM_PAPER_BIN, addrData, dataSize)
                   'source type setting location
                   nRet = APDDM.APDDM_GetRange(hDev, APDDM.APD_DM_PAPER_BIN, BasePoint, numBase, pdwSize)

                   'get source type by data size.
                   type = CInt(pdwSize / numBase)

                   ' Example: a range of 6 entries taking 12 bytes gives type 2, so the values
                   ' are read as Int16. When numBase is 0, the division yields infinity or NaN,
                   ' CInt throws, and the Catch turns this into the error message.
                   Select Case type
                       Case 1
                           'Allocate memory.
                           ReDim arrByte(numBase)
                           'Acquire address information.
                           APDDM.CopyMemory(arrByte, BasePoint, New IntPtr(pdwSize))
                           APDDM.CopyMemory(ValByte, addrData, New IntPtr(dataSize))
                           ' Scans every entry and keeps the last index whose value equals the
                           ' current bin; with no match, SourceIndex stays 0, so the first name
                           ' is selected.
                           For i = 0 To numBase - 1
                               If ValByte(0) = arrByte(i) Then
                                   SourceIndex = i
                               End If
                           Next i
                       Case 2
                           'Allocate memory.
                           ReDim arrInt16(numBase)
                           'Acquire address information.
                           APDDM.CopyMemory(arrInt16, BasePoint, New IntPtr(pdwSize))
                           APDDM.CopyMemory(ValInt16, addrData, New IntPtr(dataSize))
                           For i = 0 To numBase - 1
                               If ValInt16(0) = arrInt16(i) Then
                                   SourceIndex = i
                               End If
                           Next i
                       Case 4
                           'Allocate memory.
                           ReDim arrInt32(numBase)
                           'Acquire address information.
                           APDDM.CopyMemory(arrInt32, BasePoint, New IntPtr(pdwSize))
                           APDDM.CopyMemory(ValInt32, addrData, New IntPtr(dataSize))
                           For i = 0 To numBase - 1
                               If ValInt32(0) = arrInt32(i) Then
                                   SourceIndex = i
                               End If
                           Next i
                   End Select
                   'source names setting location
                   nRet = APDDM.APDDM_GetRange(hDev, APDDM.APD_DM_ATTRIBUTE_ENUM_STRING Or APDDM.APD_DM_PAPER_BIN, pdwParam, numBase, pdwSize)
                   ' Byte size of one name slot; names are read only when each slot is 48 bytes,
                   ' otherwise the list stays empty and no error is raised.
                   Dim varDataSize As Integer = CInt(pdwSize / numBase)
                   'source names are set as String type.

                   If varDataSize = 48 Then
                       For i = 0 To numBase - 1
                           ReDim bytData(47)
                           ' Slot i starts i times 48 bytes after the first name; for example,
                           ' the third name (i = 2) begins 96 bytes past pdwParam.
                           APDDM.CopyMemory(bytData, New IntPtr(pdwParam + i * varDataSize), New IntPtr(varDataSize))
                           ' Decodes the whole slot as UTF-16, so a 48-byte slot holds up to 24
                           ' characters; the zero characters that pad the name are trimmed.
                           ddlSource.Items.Add(System.Text.Encoding.Unicode.GetString(bytData).TrimEnd(ChrW(0)))
                       Next
                       'current source setting
                       ddlSource.SelectedIndex = SourceIndex
                   End If
               End If
           Catch ex As Exception
               ' Any exception, interop or indexing alike, becomes a non-zero nRet, so it leads
               ' to the same message as an API error code.
               nRet = -1
           Finally
               'API close
               If hDev.ToInt32 > 0 Then
                   ' Runs on success and on failure alike, so the driver handle is released
                   ' either way; the close result counts only when nothing failed before it.
                   Dim closeRet As Long = APDDM.APDDM_Close(hDev)
                   If nRet = APDDM.SUCCESS Then nRet = closeRet
                   hDev = New IntPtr()
               End If

               'exception
               If (nRet <> APDDM.SUCCESS) Then
                   MsgBox("Error occurred in Devmode API.", MsgBoxStyle.DefaultButton1, Nothing)
               End If
           End Try
       End Sub


       ''' <summary>Process that occurs when the button is pressed</summary>
       ''' <param name="sender">EventSender object</param>
       ''' <param name="e">Event object</param>
       ''' <remarks>Specifies and prints the paper tray.</remarks>
       Private Sub cmdPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrint.Click
           Dim varSetData As Integer
           Dim hDev As IntPtr
           Dim nRet As Long
           Dim nSize As Integer
           Dim sDev As IntPtr

           Try

               'API open and handle acquisition 
               nRet = APDDM.APDDM_OpenW(PRINTER_NAME, APDDM.APD_OPEN_SYSTEM_DEFAULT, New APDDM.LPDEVMODEW, hDev)
               If nRet = APDDM.SUCCESS Then
                   ' Maps the combo box position back to the raw bin value, using the array that
                   ' type chose in Form1_Load; if Load left the arrays unset, or nothing is
                   ' selected (index -1), the lookup throws and the Catch reports it.
                   Select Case type
                       Case 1
                           varSetData = arrByte(ddlSource.SelectedIndex)
                       Case 2
                           varSetData = arrInt16(ddlSource.SelectedIndex)
                       Case 4
                           varSetData = arrInt32(ddlSource.SelectedIndex)
                   End Select
                   'apply setting value
                   nRet = APDDM.APDDM_SetData(hDev, APDDM.APD_DM_PAPER_BIN, varSetData, Marshal.SizeOf(varSetData))
                   ' SetData receives the value as a 32-bit Integer with a size of 4 bytes,
                   ' whatever width type reported.
                   If nRet = APDDM.SUCCESS Then
                       'acquire information in the range of the DEVMODE
                       ' The first call passes a zero pointer to learn the DEVMODE size in nSize;
                       ' the second call fills a buffer of that size.
                       APDDM.APDDM_GetDevModeW(hDev, sDev, nSize)
                       If (nSize <> 0) Then
                           ' Unmanaged buffer allocated here and freed in Finally; a zero
                           ' size skips both the allocation and the print.
                           sDev = Marshal.AllocCoTaskMem(nSize)
                           nRet = APDDM.APDDM_GetDevModeW(hDev, sDev, nSize)
                           If nRet = APDDM.SUCCESS Then

                               'set printer and Printdocument
                               pdPrint = New Printing.PrintDocument
                               ' The DEVMODE was produced for PRINTER_NAME, so the PrintDocument
                               ' is pointed at that same printer before it receives it.
                               pdPrint.PrinterSettings.PrinterName = PRINTER_NAME

                               'reflect setting value ( : devmode )
                               pdPrint.PrinterSettings.SetHdevmode(sDev)

                               'print
                               pdPrint.Print()

                               ' Print has returned by this point, because it runs the PrintPage
                               ' handler synchronously.
                               pdPrint.Dispose()
                           End If
                       End If
                   End If
               End If
           Catch ex As Exception
               nRet = -1
           Finally
               Marshal.FreeCoTaskMem(sDev)
               'API close
               If hDev.ToInt32 > 0 Then
                   Dim closeRet As Long = APDDM.APDDM_Close(hDev)
                   If nRet = APDDM.SUCCESS Then nRet = closeRet
                   hDev = New IntPtr()
               End If

               'display error
               If (nRet <> APDDM.SUCCESS) Then
                   MsgBox("Error occurred in Devmode API.", MsgBoxStyle.DefaultButton1, Nothing)
               End If
           End Try
       End Sub

       ''' <summary>Process that occurs when printing</summary>
       ''' <param name="sender">EventSender object</param>
       ''' <param name="e">Event object</param>
       ''' <remarks>Prints determined data.</remarks>
       Private Sub pdPrint_Print(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles pdPrint.PrintPage

           ' Item strings in print order: three header lines at indexes 0 to 2, then label and
           ' amount pairs from index 3 on, each label followed directly by its amount.
           Dim arList As New ArrayList

           'set the print sentence( food items and the price as just for sample ) in arraylist 
           Dim fntSmall As New Font("Microsoft Sans Serif", 10)
           Dim fntBig As New Font("Microsoft Sans Serif", 14, FontStyle.Bold)

           ' One-point font, so the marker letters take almost no room beside the header text.
           Dim fntCtrl As New Font("Arial", 1)

           Dim height As Integer
           Dim row As Integer
           Dim itemIndex As Integer
           Dim offsetY As Integer

           arList.Add("123xxstreet,xxxcity,xxxxstate")
           arList.Add("TEL 9999-99-9999     C#2")
           arList.Add("November.23, 2007    PM 4:24")
           arList.Add("apples")      'item
           arList.Add("$20.00")   'price
           arList.Add("grapes")
           arList.Add("$30.00")
           arList.Add("bananas")
           arList.Add("$40.00")
           arList.Add("lemons")
           arList.Add("$50.00")
           arList.Add("oranges")
           arList.Add("$60.00")
           ' Two empty strings form a blank pair, which leaves a gap row between the items and
           ' the totals.
           arList.Add("")
           arList.Add("")
           arList.Add("Tax excluded")
           arList.Add("$200.00")
           arList.Add("Tax    5.0%")
           arList.Add("$10.00")
           arList.Add("Total")
           arList.Add("$210.00")
           arList.Add("Customer's payment")
           arList.Add("$250.00")
           arList.Add("Change")
           arList.Add("$40.00")

           'substitute control character.
           For row = 0 To 2
               ' Header rows are one line height plus 4 units apart; with a line height of 16,
               ' rows start at 1, 21 and 41, and the text sits 4 units below each marker.
               height = CInt(1 + row * fntSmall.GetHeight(e.Graphics) + row * 4)

               If row = 0 Then     '1st line
                   'alignment left
                   e.Graphics.DrawString(CTRL_LEFT, fntCtrl, Brushes.Black, 10, height)
               Else      '2nd line and after
                   'alignment right
                   e.Graphics.DrawString(CTRL_RIGHT, fntCtrl, Brushes.Black, 10, height)
               End If

               e.Graphics.DrawString(CStr(arList.Item(row)), fntSmall, Brushes.Black, 10, height + 4)
           Next row

           ' Walks the 11 label and amount pairs at indexes 3, 5, through 23; row carries on
           ' from 3 after the header loop, so item rows continue below the headers, offset by 30
           ' instead of 1.
           For itemIndex = 3 To 24 Step 2
               ' offsetY is 0 until the Total row has been drawn and 10 afterwards, which pushes the
               ' payment and change rows down to clear the bigger font.
               height = CInt(30 + row * fntSmall.GetHeight(e.Graphics) + offsetY)
               Dim pointX As Single = e.PageBounds.Width - 35
               ' Right-aligns the amount by subtracting its measured width from a right edge 35
               ' units inside the page width.
               Dim lineX As Integer = CInt(pointX - e.Graphics.MeasureString(arList.Item(itemIndex + 1).ToString().Trim(), fntSmall).Width)

               ' Index 19 is the Total pair, drawn in the big bold font with a rule above it.
               If itemIndex = 19 Then
                   'total amount
                   height = CInt(30 + row * fntSmall.GetHeight(e.Graphics) + 4)
                   ' The rule spans a fixed 10 to 275 units, independent of the page width used
                   ' to place the amounts.
                   e.Graphics.DrawLine(Pens.Black, New Point(10, height), New Point(275, height))
                   e.Graphics.DrawString(CStr(arList.Item(itemIndex)), fntBig, Brushes.Black, 10, height)
                   e.Graphics.DrawString(CStr(arList.Item(itemIndex + 1)), fntBig, Brushes.Black, e.PageBounds.Width - 35 - e.Graphics.MeasureString(arList.Item(itemIndex + 1).ToString().Trim(), fntBig).Width, height)
                   offsetY = 10
               Else
                   e.Graphics.DrawString(CStr(arList.Item(itemIndex)), fntSmall, Brushes.Black, 10, height)
                   e.Graphics.DrawString(CStr(arList.Item(itemIndex + 1)), fntSmall, Brushes.Black, lineX, height)
               End If
               ' Advances the row counter so the next pair lands one line height lower.
               row += 1
           Next itemIndex

           fntSmall.Dispose()
           fntBig.Dispose()
           fntCtrl.Dispose()
       End Sub

       ''' <summary>Process that occurs when the button is pressed</summary>
       ''' <param name="sender">EventSender object</param>
       ''' <param name="e">Event object</param>
       ''' <remarks>Closes the form.</remarks>
       Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
           ' Closing the main form ends Application.Run in Main, and with it the program.
           Me.Close()
       End Sub

   End Class
