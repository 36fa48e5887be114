Option Compare Binary
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Runtime.InteropServices

Module DgDllImporter

    ''' <summary>
    ''' This is an absolute path, so the DLL must exist at exactly this location on the server or
    ''' the first call throws DllNotFoundException.
    ''' </summary>
    Private Const _DLL_NAME As String = "C:\DgDesktop\DgTools.dll"

    ''' <summary> DgEncryptBuffer(void *BufIn, void *BufOut, int Size, void *Salt) </summary>
    <DllImport(_DLL_NAME, SetLastError:=True, CallingConvention:=CallingConvention.StdCall,
        EntryPoint:="DgEncryptBuffer")>
    Public Function DgDllEncryptBuffer(ByVal BufIn As IntPtr, ByVal BufOut As IntPtr,
                    ByVal Size As Int32, ByVal Salt As IntPtr) As Boolean
    End Function

    ''' <summary> DgDecryptBuffer(void *BufIn, void *BufOut, int Size, void *Salt) </summary>
    <DllImport(_DLL_NAME, SetLastError:=True, CallingConvention:=CallingConvention.StdCall,
        EntryPoint:="DgDecryptBuffer")>
    Public Function DgDllDecryptBuffer(ByVal BufIn As IntPtr, ByVal BufOut As IntPtr,
                    ByVal Size As Int32, ByVal Salt As IntPtr) As Boolean
    End Function

End Module
