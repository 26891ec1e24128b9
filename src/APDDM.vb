' Declares the interop layer Form1 uses to reach the printer driver: a DEVMODE layout, command ids
' and value flags, and P/Invoke entry points into EAPDM32.dll plus RtlMoveMemory overloads from
' kernel32. A session starts with APDDM_OpenW, which returns a handle; GetRange, GetData, SetData
' and GetDevModeW all take that handle, and APDDM_Close releases it. GetRange and GetData hand
' back unmanaged addresses with counts and byte sizes, so the CopyMemory overloads copy those
' bytes into Byte, Int16 or Int32 arrays. GetDevModeW is called once with a zero pointer to get
' the size, then again with a buffer of that size. Each native function reports 0 as success,
' matching SUCCESS.
Option Strict On


Imports System.Runtime.InteropServices

''' <summary>APDM Common Definitions</summary>
Public Class APDDM


' Function Return Value / Error Value
Public Const SUCCESS As Long = 0



''' <summary>
''' Character counts of the two fixed-size name fields in LPDEVMODEW; they set the
''' marshalled array lengths, so changing them changes the layout passed to APDDM_OpenW.
''' </summary>
Private Const CCDEVICENAME As Integer = 32
Private Const CCFORMNAME As Integer = 32

' Structure

    ''' <summary>LPDEVMODEW ="DEVMODE struct" in unicode</summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> Public Structure LPDEVMODEW
        ''' <summary>
        ''' Marshalled inline as a 32-element array; structure members are laid out sequentially
        ''' in declaration order, so their order and types must follow the native DEVMODE for
        ''' the driver to read later fields at the right offsets.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=CCDEVICENAME), VBFixedString(CCDEVICENAME)> Public dmDeviceName() As Char
        Public dmSpecVersion As Short
        Public dmDriverVersion As Short
        ''' <summary>
        ''' In DEVMODE, dmSize gives the byte size of the public part and dmDriverExtra the size
        ''' of the driver's private data that follows it.
        ''' </summary>
        Public dmSize As Short
        Public dmDriverExtra As Short
        ''' <summary>
        ''' Bit mask stating which of the following members hold meaningful values.
        ''' </summary>
        Public dmFields As Int32
        Public dmOrientation As Short
        Public dmPaperSize As Short
        Public dmPaperLength As Short
        Public dmPaperWidth As Short
        Public dmScale As Short
        Public dmCopies As Short
        ''' <summary>
        ''' Standard DEVMODE member for the paper source.
        ''' </summary>
        Public dmDefaultSource As Short
        Public dmPrintQuality As Short
        Public dmColor As Short
        Public dmDuplex As Short
        Public dmYResolution As Short
        Public dmTTOption As Short
        Public dmCollate As Short
        ''' <summary>
        ''' Second inline name array, also 32 elements, placed between dmCollate and
        ''' dmUnusedPadding as in the native layout.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=CCFORMNAME), VBFixedString(CCFORMNAME)> Public dmFormName() As Char
        Public dmUnusedPadding As Short
        Public dmBitsPerPel As Short
        Public dmPelsWidth As Int32
        Public dmPelsHeight As Int32
        Public dmDisplayFlags As Int32
        Public dmDisplayFrequency As Int32
        Public dmICMMethod As Int32
        Public dmICMIntent As Int32
        Public dmMediaType As Int32
        Public dmDitherType As Int32
        Public dmReserved1 As Int32
        Public dmReserved2 As Int32
        Public dmPanningWidth As Int32
        Public dmPanningHeight As Int32
    End Structure

' Constants 



' Attribute 
Public Const APD_DM_ATTRIBUTE_MASK As Integer = &HF000
''' <summary>
''' Attribute flags occupy bits 12 to 15 of a command id and are ORed onto an item id; Form1
''' combines APD_DM_ATTRIBUTE_ENUM_STRING with APD_DM_PAPER_BIN to get &amp;H100F (4111),
''' and reads the result of that GetRange call as the bin names.
''' </summary>
Public Const APD_DM_ATTRIBUTE_ENUM_STRING As Integer = &H1000
''' <summary>
''' Its bit differs from that of ENUM_STRING, so both fit in the 4-bit field covered by
''' APD_DM_ATTRIBUTE_MASK.
''' </summary>
Public Const APD_DM_ATTRIBUTE_GET_STRING As Integer = &H2000

'SubCommand 
Public Const APD_DM_SUB_COMMAND_MASK As Integer = &HFFFF0000

' Item 
Public Const APD_DM_COMMAND_IDS_MASK As Integer = &HFFF


'IDM
Public Const APD_DM_PAPER_SIZE As Integer = (6)
''' <summary>
''' Item ids fit in the low 12 bits covered by APD_DM_COMMAND_IDS_MASK, which leaves the
''' attribute bits and the upper 16 sub-command bits free.
''' </summary>
Public Const APD_DM_ORIENTATION As Integer = (10)
Public Const APD_DM_PAPERSAVE As Integer = (12)
Public Const APD_DM_INPUT_UNIT As Integer = (14)


''' <summary>
''' Paper bin item that Form1 passes to GetData, GetRange and SetData; its values are read
''' as 1, 2 or 4-byte integers, depending on the size the driver reports.
''' </summary>
Public Const APD_DM_PAPER_BIN As Integer = (15)

Public Const APD_DM_SPEED_DEVICE As Integer = (16)
    Public Const APD_DM_FEED_AFTER_CUT As Integer = (17)
    Public Const APD_DM_REPLACEFONT As Integer = (18)

' APDDM_Open  flag.
Public Const APD_OPEN_SYSTEM_DEFAULT As Integer = (1)
''' <summary>
''' Values for the dwType argument of APDDM_OpenW; both of Form1's opens use
''' APD_OPEN_SYSTEM_DEFAULT and pass a new, unfilled LPDEVMODEW.
''' </summary>
Public Const APD_OPEN_FACTORY_DEFAULT As Integer = (2)
Public Const APD_OPEN_INPUT_DM As Integer = (3)

' APD_DM_ORIENTATION 
Public Const APD_DM_ROTATE_0 As Integer = (0)
''' <summary>
''' Orientation values are the rotation in degrees, so they run 0, 90, 180, 270 rather than
''' being consecutive.
''' </summary>
Public Const APD_DM_ROTATE_90 As Integer = (90)
Public Const APD_DM_ROTATE_180 As Integer = (180)
Public Const APD_DM_ROTATE_270 As Integer = (270)

' APD_DM_PAPERSAVE  flag.
Public Const APD_DM_PAPERSAVE_NONE As Integer = (0)
''' <summary>
''' TOP is 1 and BOTTOM is 2, so BOTH, at 3, equals their bitwise OR.
''' </summary>
Public Const APD_DM_PAPERSAVE_TOP As Integer = (1)
Public Const APD_DM_PAPERSAVE_BOTTOM As Integer = (2)
Public Const APD_DM_PAPERSAVE_BOTH As Integer = (3)

' APD_DM_INPUT_UNIT  flag.
Public Const APD_DM_INPUT_UNIT_NONE As Integer = (0)
''' <summary>
''' Unit choices for the APD_DM_INPUT_UNIT item, with 0 meaning no unit.
''' </summary>
Public Const APD_DM_INPUT_UNIT_MM As Integer = (1)
Public Const APD_DM_INPUT_UNIT_INCH As Integer = (2)

' APD_DM_FEED_AFTER_CUT  flag.
Public Const APD_DM_AFTER_CUT_NONE As Integer = (0)
Public Const APD_DM_AFTER_CUT_ABLE As Integer = (1)

' APD_DM_CUT  flag.
Public Const APD_DM_CUT_NONE As Integer = (&H102)
Public Const APD_DM_CUT_ABLE As Integer = (&H101)


' APDDM Function

    ''' <summary>APDDM_OpenW</summary>
    ''' <param name="lpwDevName">Printer name</param>
    ''' <param name="dwType">Basis of setting initial value</param>
    ''' <param name="lpDM">Applied values of the devmode</param>
    ''' <param name="phDev">Acquired handles</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks>Sets the print attributes that are to be used as default for the printer. </remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Shared Function APDDM_OpenW(<MarshalAs(UnmanagedType.LPWStr)> ByVal lpwDevName As String, ByVal dwType As Integer, ByRef lpDM As LPDEVMODEW, ByRef phDev As IntPtr) As Integer
    End Function

    ''' <summary>APDDM_Close</summary>
    ''' <param name="hDev">Allocated handles</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks>Close allocated resources.</remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Shared Function APDDM_Close(ByVal hDev As IntPtr) As Integer
    End Function

    ''' <summary>APDDM_GetRange ( Variable Type = Int64* )</summary>
    ''' <param name="hDev">DevMode handles</param>
    ''' <param name="nCommand">Command id</param>
    ''' <param name="lpParam">Address of set to variable values.</param>
    ''' <param name="dwCount">Numbers of set to variable index.</param>
    ''' <param name="pdwSize">Variable size</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks></remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Overloads Shared Function APDDM_GetRange(ByVal hDev As IntPtr, ByVal nCommand As Integer, ByRef lpParam As Int64, ByRef dwCount As Integer, ByRef pdwSize As Integer) As Integer
    End Function

    ''' <summary>APDDM_GetRange ( Variable Type = IntPtr )</summary>
    ''' <param name="hDev">DevMode handles</param>
    ''' <param name="nCommand">Command id</param>
    ''' <param name="lpParam">Address of set to variable values.</param>
    ''' <param name="dwCount">Numbers of set to variable index.</param>
    ''' <param name="pdwSize">Variable size</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks></remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Overloads Shared Function APDDM_GetRange(ByVal hDev As IntPtr, ByVal nCommand As Integer, ByRef lpParam As IntPtr, ByRef dwCount As Integer, ByRef pdwSize As Integer) As Integer
    End Function

    ''' <summary>APDDM_SetData</summary>
    ''' <param name="hDev">DevMode handles</param>
    ''' <param name="nCommand">Command id</param>
    ''' <param name="lpParam">Settings value</param>
    ''' <param name="pdwSize">Variable size</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks></remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Shared Function APDDM_SetData(ByVal hDev As IntPtr, ByVal nCommand As Integer, ByRef lpParam As Integer, ByVal pdwSize As Integer) As Integer
    End Function

    ''' <summary>APDDM_GetData</summary>
    ''' <param name="hDev">DevMode handles</param>
    ''' <param name="nCommand">Command id</param>
    ''' <param name="lpParam">The variable address that sets the current value</param>
    ''' <param name="pdwSize">Variable size</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks></remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Shared Function APDDM_GetData(ByVal hDev As IntPtr, ByVal nCommand As Integer, ByRef lpParam As IntPtr, ByRef pdwSize As Integer) As Integer
    End Function

    ''' <summary>APDDM_GetDevModeW</summary>
    ''' <param name="hDev">DevMode handles</param>
    ''' <param name="lpDM">The variable address that sets the current value</param>
    ''' <param name="pdwSize">Variable size</param>
    ''' <returns>0:Success else:Fail  </returns>
    ''' <remarks></remarks>
    <DllImport("EAPDM32.dll", SetLastError:=True)> Public Shared Function APDDM_GetDevModeW(ByVal hDev As IntPtr, ByVal lpDM As IntPtr, ByRef pdwSize As Integer) As Integer
    End Function

    ''' <summary>CopyMemory ( Copy destination = Int16() )</summary>
    ''' <param name="Destination">Copy destination</param>
    ''' <param name="Source">Copy Source</param>
    ''' <param name="Length">Copied bytes number</param>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", SetLastError:=True)> Public Overloads Shared Sub CopyMemory(ByVal Destination() As Int16, ByVal Source As IntPtr, ByVal Length As IntPtr)
    End Sub

    ''' <summary>CopyMemory ( Copy destination = Int32() )</summary>
    ''' <param name="Destination">Copy destination</param>
    ''' <param name="Source">Copy Source</param>
    ''' <param name="Length">Copied bytes number</param>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", SetLastError:=True)> Public Overloads Shared Sub CopyMemory(ByVal Destination() As Int32, ByVal Source As IntPtr, ByVal Length As IntPtr)
    End Sub

    ''' <summary>CopyMemory ( Copy destination = Byte() )</summary>
    ''' <param name="Destination">Copy destination</param>
    ''' <param name="Source">Copy Source</param>
    ''' <param name="Length">Copied bytes number</param>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", SetLastError:=True)> Public Overloads Shared Sub CopyMemory(ByVal Destination() As Byte, ByVal Source As IntPtr, ByVal Length As IntPtr)
    End Sub

    ''' <summary>CopyMemory ( Copy destination = Byte() )</summary>
    ''' <param name="Destination">Copy destination</param>
    ''' <param name="Source">Copy Source</param>
    ''' <param name="Length">Copied bytes number</param>
    ''' <remarks></remarks>
    <DllImport("kernel32", EntryPoint:="RtlMoveMemory", SetLastError:=True)> Public Overloads Shared Sub CopyMemory(ByVal Destination() As Byte, ByVal Source As VariantType, ByVal Length As IntPtr)
    End Sub
End Class
