Imports System.Runtime.InteropServices

''' <summary>
''' The media player: libmpv through its C API. Under Mono the library name is mapped to
''' libmpv.so.2 by App.config.
''' </summary>
Public Class MpvPlayer
    Private Declare Function mpv_create Lib "libmpv-2.dll" () As IntPtr
    Private Declare Function mpv_initialize Lib "libmpv-2.dll" (ByVal h As IntPtr) As Integer
    Private Declare Ansi Function mpv_set_option_string Lib "libmpv-2.dll" (ByVal h As IntPtr, ByVal name As String, ByVal value As String) As Integer
    Private Declare Ansi Function mpv_set_property_string Lib "libmpv-2.dll" (ByVal h As IntPtr, ByVal name As String, ByVal value As String) As Integer
    Private Declare Ansi Function mpv_get_property_string Lib "libmpv-2.dll" (ByVal h As IntPtr, ByVal name As String) As IntPtr
    Private Declare Function mpv_command Lib "libmpv-2.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> ByVal args() As String) As Integer
    Private Declare Function mpv_wait_event Lib "libmpv-2.dll" (ByVal h As IntPtr, ByVal timeout As Double) As IntPtr
    Private Declare Sub mpv_free Lib "libmpv-2.dll" (ByVal data As IntPtr)

    Private ReadOnly handle As IntPtr

    ''' <summary>options holds name, value, name, value ... set before the player starts.</summary>
    Public Sub New(ParamArray options() As String)
        handle = mpv_create()
        For i As Integer = 0 To options.Length - 2 Step 2
            mpv_set_option_string(handle, options(i), options(i + 1))
        Next
        mpv_initialize(handle)
    End Sub

    Public Sub Command(ParamArray args() As String)
        mpv_command(handle, args.Concat({Nothing}).ToArray())
    End Sub

    Default Public Property Item(name As String) As String
        Get
            Dim p = mpv_get_property_string(handle, name)
            If p = IntPtr.Zero Then Return ""
            Item = Marshal.PtrToStringAnsi(p)
            mpv_free(p)
        End Get
        Set(value As String)
            mpv_set_property_string(handle, name, value)
        End Set
    End Property

    ''' <summary>
    ''' Empties the event queue and returns the reason of the last file end in it (0 end of file,
    ''' 2 stopped, 4 error), or -1 when no file ended.
    ''' </summary>
    Public Function EndReason() As Integer
        EndReason = -1
        Do
            Dim ev = mpv_wait_event(handle, 0)
            Select Case Marshal.ReadInt32(ev)
                Case 0 : Exit Do
                Case 7 : EndReason = Marshal.ReadInt32(Marshal.ReadIntPtr(ev, 16))
            End Select
        Loop
    End Function
End Class
