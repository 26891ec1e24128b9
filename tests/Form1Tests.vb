' Runs Form1 under Mono against the printer driver stand-in (stubs/eapdm32.c), which reads
' the printer list that EAPDM32_PRINTERS names. Each test drives the form on a thread of its own and
' fails, rather than hangs, when it does not finish in time.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Message text Form1 shows on every failure; the tests compare the whole list of box texts, so
    ''' a failure must raise exactly one box with this text.
    ''' </summary>
    Private Const ERROR_MESSAGE As String = "Error occurred in Devmode API."
    ''' <summary>
    ''' Read by reflection from Form1's private shared PRINTER_NAME, so the printer list and the
    ''' expected log line use the same name the form opens; it throws here if that field is absent.
    ''' </summary>
    Private ReadOnly printerName As String = CStr(GetType(Form1).GetField("PRINTER_NAME", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))
    ''' <summary>
    ''' GetTempFileName creates an empty file; xUnit builds a new instance for each test, so each
    ''' test writes its own list, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly listPath As String = Path.GetTempFileName()

    ''' <summary>
    ''' Runs after each test; clearing the variable means a test that never calls UsePrinterList
    ''' sees no list from an earlier test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("EAPDM32_PRINTERS", Nothing)
        File.Delete(listPath)
    End Sub

    ''' <summary>Points the stand-in at a list with three sources of the given width, the second current.</summary>
    Private Sub UsePrinterList(width As Integer, Optional name As String = Nothing)
        ' Sections are LF-separated; each source line is an id and a name, and current=9 picks
        ' Slip, the second source written, so index 1. Passing another name makes the form's
        ' printer lookup fail.
        File.WriteAllText(listPath, "[" & If(name, printerName) & "]" & vbLf & "width=" & width & vbLf &
            "source=7 Roll Paper" & vbLf & "source=9 Slip" & vbLf & "source=12 Validation" & vbLf & "current=9" & vbLf)
        ' Set only after the file is fully written, so the driver never reads a partial list.
        Environment.SetEnvironmentVariable("EAPDM32_PRINTERS", listPath)
    End Sub

    ''' <summary>Creates Form1 on a thread of its own, runs body with it and disposes it.</summary>
    Private Shared Sub WithForm(body As Action(Of Form1))
        ' The worker thread sets this through the closure; an exception left on another thread
        ' would not fail the test, so it is rethrown below.
        Dim failure As Exception = Nothing
        Dim worker As New Threading.Thread(Sub()
                                               Try
                                                   Using form As New Form1
                                                       body(form)
                                                   End Using
                                               Catch ex As Exception
                                                   failure = ex
                                               End Try
                                           End Sub) With {.IsBackground = True}
        ' Windows Forms needs a single-threaded apartment, and the state can only be set before
        ' Start.
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        ' IsBackground keeps a hung worker from holding the test process open after this assertion
        ' fails.
        Assert.True(worker.Join(TimeSpan.FromSeconds(60)), "the form did not finish in time")
        ' The original exception stays as InnerException, so its assertion message is kept.
        If failure IsNot Nothing Then Throw New Exception("failed on the form's thread", failure)
    End Sub

    ''' <summary>Runs action and closes each message box it shows, returning their texts.</summary>
    Private Shared Function MessagesWhile(action As Action) As List(Of String)
        Dim seen As New List(Of String)
        ' A Windows Forms timer ticks on this thread's message loop; the modal loop of a message
        ' box keeps pumping, so Tick fires while a box blocks the action.
        Using closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        ' Mono shows message boxes as forms of type
                                        ' MessageBoxForm; ToList copies the matches first because
                                        ' Close changes OpenForms during the loop.
                                        For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                            seen.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            ' Boxes must appear while the action runs; once it returns, the timer is disposed and
            ' later boxes are not caught.
            action()
        End Using
        Return seen
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        ' Searches nested controls; Single throws when the name matches no control or more than
        ' one.
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Function SourceNames(form As Form) As String()
        ' Keeps only the text before the first NUL character of each item.
        Return Find(Of ComboBox)(form, "ddlSource").Items.Cast(Of String).Select(Function(s) s.Split(ChrW(0))(0)).ToArray()
    End Function

    <Fact>
    Public Sub Start_ShowsTheFormWithItsControls()
        WithForm(Sub(form)
                     ' Show raises Load inside MessagesWhile, so any box from loading is caught;
                     ' none is allowed.
                     Assert.Empty(MessagesWhile(AddressOf form.Show))
                     Assert.True(form.Visible)
                     Assert.True(Find(Of ComboBox)(form, "ddlSource").Visible)
                     Assert.Equal("Print", Find(Of Button)(form, "cmdPrint").Text)
                     Assert.Equal("Close", Find(Of Button)(form, "cmdClose").Text)
                 End Sub)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(4)>
    Public Sub Load_ListsTheSourcesInOrderWithTheCurrentOneSelected(width As Integer)
        ' Each width given in the list must yield the same three sources and selection.
        UsePrinterList(width)
        WithForm(Sub(form)
                     Assert.Empty(MessagesWhile(AddressOf form.Show))
                     Assert.Equal({"Roll Paper", "Slip", "Validation"}, SourceNames(form))
                     Assert.Equal(1, Find(Of ComboBox)(form, "ddlSource").SelectedIndex)
                 End Sub)
        ' The DEVMODE given to APDDM_OpenW has the wide-character layout of 220 bytes.
        Assert.Equal(220, Runtime.InteropServices.Marshal.SizeOf(GetType(APDDM.LPDEVMODEW)))
    End Sub

    ''' <summary>
    ''' Under Mono, Print stops when the printer name is given to PrinterSettings (a
    ''' NullReferenceException in PrintingServicesUnix.LoadPrinterSettings), after the chosen source
    ''' was set on the driver's handle, which the stand-in writes to EAPDM32_LOG; Form1's Finally
    ''' then closes the handle and shows the error.
    ''' </summary>
    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(4)>
    Public Sub Print_SetsTheChosenSourceOnTheDriver(width As Integer)
        UsePrinterList(width)
        ' Derived from the per-test list path, so each run has its own log, deleted in Finally.
        Dim logPath = listPath & ".log"
        Environment.SetEnvironmentVariable("EAPDM32_LOG", logPath)
        Try
            WithForm(Sub(form)
                         form.Show()
                         ' Index 2 is Validation, whose id 12 must appear in the log.
                         Find(Of ComboBox)(form, "ddlSource").SelectedIndex = 2
                         Assert.Equal({ERROR_MESSAGE}, MessagesWhile(AddressOf Find(Of Button)(form, "cmdPrint").PerformClick))
                         ' pdPrint is a non-public instance property, read by reflection.
                         Dim document = DirectCast(GetType(Form1).GetProperty("pdPrint", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), PrintDocument)
                         Assert.Equal(printerName, document.PrinterSettings.PrinterName)
                     End Sub)
            ' Checked after WithForm returns, when the form's thread has ended: exactly one line,
            ' name, tab, id 12.
            Assert.Equal({printerName & vbTab & "12"}, File.ReadAllLines(logPath))
        Finally
            ' Cleared so later tests do not log.
            Environment.SetEnvironmentVariable("EAPDM32_LOG", Nothing)
            File.Delete(logPath)
        End Try
    End Sub

    <Fact>
    Public Sub PrintPage_DrawsTheReceipt()
        ' Runs on the test thread because the page handler is called directly and no form is
        ' shown.
        Using form As New Form1, page As New Bitmap(300, 600), canvas As Graphics = Graphics.FromImage(page)
            canvas.Clear(Color.White)
            Dim bounds As New Rectangle(0, 0, 300, 600)
            ' The margin and page bounds both cover the whole bitmap; page settings are Nothing.
            GetType(Form1).GetMethod("pdPrint_Print", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {form, New PrintPageEventArgs(canvas, bounds, bounds, Nothing)})
            ' Counts pixels with red below 128 among all 300 × 600 = 180,000; the white page only
            ' darkens where the handler drew.
            Dim inked = Aggregate x In Enumerable.Range(0, 300), y In Enumerable.Range(0, 600) Where page.GetPixel(x, y).R < 128 Into Count()
            Assert.True(inked > 500, "receipt has " & inked & " dark pixels")
        End Using
    End Sub

    <Fact>
    Public Sub Close_ClosesTheForm()
        WithForm(Sub(form)
                     form.Show()
                     Find(Of Button)(form, "cmdClose").PerformClick()
                     ' Close on a non-modal shown form disposes it.
                     Assert.True(form.IsDisposed)
                 End Sub)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Load_WithoutThePrinter_ShowsTheError(listMissing As Boolean)
        ' The list names another printer; with listMissing the file is also deleted while the
        ' variable still points at it.
        UsePrinterList(2, "Another Printer")
        If listMissing Then File.Delete(listPath)
        WithForm(Sub(form)
                     Assert.Equal({ERROR_MESSAGE}, MessagesWhile(AddressOf form.Show))
                     ' A failed load leaves the source box empty.
                     Assert.Empty(SourceNames(form))
                 End Sub)
    End Sub

    ''' <summary>A failure after the printer was opened is shown, though the handle then closes well.</summary>
    <Fact>
    Public Sub LoadAndPrint_WithNoSources_ShowTheError()
        ' The printer exists but lists no sources, so Load and Print each raise one error.
        File.WriteAllText(listPath, "[" & printerName & "]" & vbLf & "width=2" & vbLf & "current=0" & vbLf)
        Environment.SetEnvironmentVariable("EAPDM32_PRINTERS", listPath)
        WithForm(Sub(form)
                     Assert.Equal({ERROR_MESSAGE}, MessagesWhile(AddressOf form.Show))
                     Assert.Equal({ERROR_MESSAGE}, MessagesWhile(AddressOf Find(Of Button)(form, "cmdPrint").PerformClick))
                 End Sub)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Print_WithoutThePrinter_ShowsTheError(listMissing As Boolean)
        UsePrinterList(2)
        WithForm(Sub(form)
                     form.Show()
                     ' The list changes only after a successful load, so only Print's lookup
                     ' fails.
                     UsePrinterList(2, "Another Printer")
                     If listMissing Then File.Delete(listPath)
                     Assert.Equal({ERROR_MESSAGE}, MessagesWhile(AddressOf Find(Of Button)(form, "cmdPrint").PerformClick))
                 End Sub)
    End Sub
End Class
