' Wraps a native conversion library behind one instance handle. The shared DllImport declarations
' map its C entry points. An instance creates a handle in its constructor, loads a table with
' LoadTBL, selects a comparison mode with a SetCmpIDTo method, then converts keyed-in text with
' the To methods. Those methods call the Ptr entry points and copy the returned wide string
' themselves, and each keeps the object reachable through the native call, because Finalize closes
' the handle. A handle of zero or less means creation failed or the handle is closed, and
' conversions then return an empty string.
Imports System.Runtime.InteropServices

Namespace FenviVex
Public Class IQHDT_API
#Region "以下為 C/C++ 所提供之標準 API"
    ''' <summary>
    ''' These declarations return String directly, so the marshaller takes over the native buffer;
    ''' the instance methods call the IntPtr versions instead. All use Cdecl and pass strings as
    ''' UTF-16 because of CharSet.Unicode.
    ''' </summary>
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_GetVersion", _
    CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function IQHDT_GetVersion() As String
    End Function

    ' int 	IQHDT_CreateHdl(void);
    ' 若執行成功，傳回一個 > 0 之值，為所建立的 Handle 碼，供呼叫之使用
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_CreateHdl", _
    CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function IQHDT_CreateHdl() As Integer
    End Function

    ' void	IQHDT_CloseHdl(int Handle);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_CloseHdl", _
    CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Sub IQHDT_CloseHdl(ByVal Handle As Integer)
    End Sub

    ' void	IQHDT_ReleaseHdl(void);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ReleaseHdl", _
    CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Sub IQHDT_ReleaseHdl()
    End Sub

    ' bool 	IQHDT_LoadTBL(int Handle, char* TblFName);
    ' 若執行成功，傳回 true，失敗傳回 false
    ' The native bool is one byte, so only that byte is read.
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_LoadTBL", _
    CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function IQHDT_LoadTBL(ByVal Handle As Integer, ByVal TblFName As String) As <MarshalAs(UnmanagedType.I1)> Boolean
    End Function

    ''' <summary>
    ''' With no EntryPoint given, the exported name looked up is IsValidKey itself.
    ''' </summary>
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IsValidKey(ByVal Handle As Integer, ByVal Keyin As String) As Boolean
    End Function

    ' void	IQHDT_SetCmpIDToHPin(int Handle);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Sub IQHDT_SetCmpIDToHPin(ByVal Handle As Integer)
    End Sub

    ' void	IQHDT_SetCmpIDToTPin(int Handle);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Sub IQHDT_SetCmpIDToTPin(ByVal Handle As Integer)
    End Sub

    ' void	IQHDT_SetCmpIDToZYin(int Handle);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Sub IQHDT_SetCmpIDToZYin(ByVal Handle As Integer)
    End Sub

    ' wchar_t* IQHDT_ToHPin(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToHPin(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

    ' wchar_t* IQHDT_ToTPin(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToTPin(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

    ' wchar_t* IQHDT_ToTWin(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToTWin(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

    ' wchar_t* IQHDT_ToWJay(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToWJay(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

    ' wchar_t* IQHDT_ToYLun(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToYLun(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

    ' wchar_t* IQHDT_ToHFak(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToHFak(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function
    ' wchar_t* IQHDT_ToTFak(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToTFak(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function
    ' wchar_t* IQHDT_ToUFak(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToUFak(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function
    ' wchar_t* IQHDT_ToZYin(int Handle, const wchar_t* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    CharSet:=CharSet.Unicode)> _
    Public Shared Function IQHDT_ToZYin(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As String
    End Function

#End Region

    ''' <summary>
    ''' Native handle, positive while usable. The constructor sets it, Finalize zeroes it, and
    ''' LoadTBL and the To methods check it before any call that needs it.
    ''' </summary>
    Private m_Handle As Integer

    ''' <summary>
    ''' Creates a handle without a table; the caller loads one afterwards with LoadTBL, as
    ''' CharToMapCode does.
    ''' </summary>
    Public Sub New()
        m_Handle = IQHDT_CreateHdl()
    End Sub

    ''' <summary>
    ''' Loads the table only when a handle was created, and discards the load result, so a failed
    ''' load is not reported to the caller.
    ''' </summary>
    Public Sub New(ByVal TblFName As String)
        m_Handle = IQHDT_CreateHdl()
        If m_Handle > 0 Then
            IQHDT_LoadTBL(m_Handle, TblFName)
        End If
    End Sub

    ' Destructor:
    Protected Overrides Sub Finalize()
        ' Closes the handle at most once, since it is zeroed after closing. The Finally runs the
        ' base finalizer even if the native close throws.
        Try
            If m_Handle > 0 Then
                IQHDT_CloseHdl(m_Handle)
                m_Handle = 0
            End If
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    ''' <summary>
    ''' Needs no handle. A null pointer gives Nothing from PtrToStringUni.
    ''' </summary>
    Public Function GetVersion() As String
        Dim ptr As IntPtr = IQHDT_GetVersionPtr()
        Return Marshal.PtrToStringUni(ptr)
    End Function

    ''' <summary>
    ''' Returns False without calling native code when there is no handle; otherwise it returns the
    ''' native one-byte result.
    ''' </summary>
    Public Function LoadTBL(ByVal TblFName As String) As Boolean
        If m_Handle <= 0 Then
            Return False
        End If
        Try
            Return IQHDT_LoadTBL(m_Handle, TblFName)
        Finally
            ' Keeping the object alive until after the call stops the finalizer from closing
            ' m_Handle while the native load still uses it.
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Each SetCmpIDTo method passes the handle as it is, even when it is zero. CharToMapCode calls
    ''' SetCmpIDToZYin once, after a successful load.
    ''' </summary>
    Public Sub SetCmpIDToHPin()
        IQHDT_SetCmpIDToHPin(m_Handle)
        GC.KeepAlive(Me)
    End Sub

    ''' <summary>
    ''' Same call shape as SetCmpIDToHPin, for the TPin mode.
    ''' </summary>
    Public Sub SetCmpIDToTPin()
        IQHDT_SetCmpIDToTPin(m_Handle)
        GC.KeepAlive(Me)
    End Sub

    ''' <summary>
    ''' Same call shape, for the ZYin mode that CharToMapCode selects.
    ''' </summary>
    Public Sub SetCmpIDToZYin()
        IQHDT_SetCmpIDToZYin(m_Handle)
        GC.KeepAlive(Me)
    End Sub

    ''' <summary>
    ''' Calls the IntPtr variant and copies the text. A String return type would make the marshaller
    ''' release the returned buffer with CoTaskMemFree.
    ''' GC.KeepAlive keeps this object, and so its handle, from being finalized before the text is
    ''' read.
    ''' </summary>
    Public Function ToHPin(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        ' Returns an empty string rather than Nothing, so callers such as CharToMapCode can search
        ' and append the result without a null check.
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToHPinPtr(m_Handle, Keyin, WithTone)
        Try
            ' PtrToStringUni copies up to the first null character into a managed string; this
            ' method does not free the native buffer.
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the TPin entry point; CharToMapCode uses it for the PinYin_Ton
    ''' kind, and ToHPin for PinYin_Han.
    ''' </summary>
    Public Function ToTPin(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToTPinPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same guard, copy and keep-alive steps as ToHPin, for the TWin entry point.
    ''' </summary>
    Public Function ToTWin(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToTWinPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the WJay entry point.
    ''' </summary>
    Public Function ToWJay(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToWJayPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the YLun entry point.
    ''' </summary>
    Public Function ToYLun(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToYLunPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the HFak entry point.
    ''' </summary>
    Public Function ToHFak(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToHFakPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the TFak entry point.
    ''' </summary>
    Public Function ToTFak(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToTFakPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the UFak entry point.
    ''' </summary>
    Public Function ToUFak(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToUFakPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as ToHPin, for the ZYin entry point; CharToMapCode uses it for the Zhuyin kind.
    ''' </summary>
    Public Function ToZYin(ByVal Keyin As String, ByVal WithTone As Boolean) As String
        If m_Handle <= 0 Then
            Return ""
        End If

        Dim ptr As IntPtr = IQHDT_ToZYinPtr(m_Handle, Keyin, WithTone)
        Try
            Return Marshal.PtrToStringUni(ptr)
        Finally
            GC.KeepAlive(Me)
        End Try
    End Function

#Region "以下傳回 IntPtr 為 wchar_t* 之函數"

    ''' <summary>
    ''' The exported names of these declarations end in Ptr and return a raw wchar_t pointer, so the
    ''' marshaller releases no buffer. Keyin goes out as a UTF-16 string under CharSet.Unicode. The
    ''' version function takes no handle.
    ''' </summary>
    <DllImport("IQHDT_DLL.dll", _
   CallingConvention:=CallingConvention.Cdecl, _
   EntryPoint:="IQHDT_GetVersionPtr", _
   CharSet:=CharSet.Unicode, SetLastError:=True)> _
    Public Shared Function IQHDT_GetVersionPtr() As IntPtr
    End Function

    ' wchar_t* IQHDT_ToHPin(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToHPinPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToHPinPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToTPin(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToTPinPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToTPinPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToTWin(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToTWinPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToTWinPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToWJay(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToWJayPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToWJayPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToYLun(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToYLunPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToYLunPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToHFak(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToHFakPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToHFakPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToTFak(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToTFakPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToTFakPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToUFak(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToUFakPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToUFakPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

    ' wchar_t* IQHDT_ToZYin(int Handle, const char* Keyin, bool WithTone);
    <DllImport("IQHDT_DLL.dll", _
    CallingConvention:=CallingConvention.Cdecl, _
    EntryPoint:="IQHDT_ToZYinPtr", _
    CharSet:=CharSet.Unicode)> _
  Public Shared Function IQHDT_ToZYinPtr(ByVal Handle As Integer, ByVal Keyin As String, ByVal WithTone As Boolean) As IntPtr
    End Function

#End Region
End Class
End Namespace
