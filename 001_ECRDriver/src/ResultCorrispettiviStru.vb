' Holds an outcome flag, a message and a file name, marshalled to unmanaged callers as a Win32
' BOOL and two BSTR fields.
Imports System.Runtime.InteropServices

Public Structure ResultCorrispettiviStru

#Region " Public fields "
  <MarshalAs(UnmanagedType.Bool)> _
  Public Esito As Boolean
  <MarshalAs(UnmanagedType.BStr)> _
  Public Messaggio As String
  <MarshalAs(UnmanagedType.BStr)> _
  Public NomeFile As String
#End Region

End Structure
