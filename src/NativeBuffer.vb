Imports System.Runtime.InteropServices, System.Security.Permissions

''' <summary>
''' This structure is used to manage the various native buffers, where data permanence is not wanted.
''' </summary>
Public Structure NativeBuffer
    Implements IDisposable
    ''' <summary>
    ''' Contains the pointer to the allocated buffer
    ''' </summary>
    Dim Ptr As IntPtr
    ''' <summary>
    ''' Contains the allocated size in bytes
    ''' </summary>
    Dim Len As Integer
    ''' <summary>
    ''' RtlMoveMemory copies correctly even when the source and destination ranges overlap.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
    Private Shared Sub CopyMemory(Dest As IntPtr, Src As IntPtr, Length As Integer) : End Sub

    ''' <summary>
    ''' Returns the allocated memory's byte array
    ''' </summary>
    Public Function ToByteArray() As Byte()
        ' A buffer built from Nothing or empty content has no pointer and yields Nothing.
        If Not Object.Equals(Ptr, IntPtr.Zero) Then
            Dim Buffer(Len - 1) As Byte
            Marshal.Copy(Ptr, Buffer, 0, Len)
            Return Buffer
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the allocated memory's 16 bits integer array
    ''' </summary>
    Public Function ToShortArray() As Short()
        If Not Object.Equals(Ptr, IntPtr.Zero) Then
            ' An odd Len drops the last byte.
            Dim Samples As Integer = Len \ 2
            Dim Buffer(Samples - 1) As Short
            Marshal.Copy(Ptr, Buffer, 0, Samples)
            Return Buffer
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the short type content into an allocated buffer 
    ''' </summary>
    Public Sub New(Content As Short())
        ' Nothing or empty content allocates nothing, leaving Ptr zero and Len 0.
        If Content IsNot Nothing AndAlso Content.Length <> 0 Then
            Len = Content.Length * 2
            Ptr = Marshal.AllocHGlobal(Len)
            Marshal.Copy(Content, 0, Ptr, Content.Length)
        End If
    End Sub

    ''' <summary>
    ''' Loads the byte type content into an allocated buffer
    ''' </summary>
    Public Sub New(Content As Byte())
        If Content IsNot Nothing AndAlso Content.Length <> 0 Then
            Len = Content.Length
            Ptr = Marshal.AllocHGlobal(Len)
            Marshal.Copy(Content, 0, Ptr, Content.Length)
        End If
    End Sub

    ''' <summary>
    ''' Allocates a buffer of the specified length
    ''' </summary>
    Public Sub New(Length As Integer)
        ' AllocHGlobal does not zero memory, so the contents are undefined until written.
        Len = Length
        Ptr = Marshal.AllocHGlobal(Len)
    End Sub

    ''' <summary>
    ''' Allocates a buffer of the specified length and copy into it length bytes from the specified content
    ''' </summary>
    Public Sub New(Content As IntPtr, Length As Integer)
        ' Content must hold at least Length readable bytes.
        Len = Length
        Ptr = Marshal.AllocHGlobal(Len) : CopyMemory(Ptr, Content, Len)
    End Sub

    ''' <summary>
    ''' Frees the native allocated buffer (implementation of IDisposable)
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Being a structure, every copy holds the same Ptr. Dispose one copy only, because
        ' clearing Ptr here does not reach the other copies.
        If Not Object.Equals(Ptr, IntPtr.Zero) Then Marshal.FreeHGlobal(Ptr) : Ptr = IntPtr.Zero
    End Sub
End Structure
