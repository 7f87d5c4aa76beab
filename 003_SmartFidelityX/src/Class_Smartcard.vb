' Declares sequential structure layouts for native smart card calls: a reader-state record with an
' inline ATR buffer, a protocol header, and an APDU record holding header bytes, data buffers and
' status bytes.
Imports System.Runtime.InteropServices

Public Structure SCARD_READERSTATE
    Public RdrName As String
    Public UserData As Integer
    Public RdrCurrState As Integer
    Public RdrEventState As Integer
    Public ATRLength As Integer
    ''' <summary>
    ''' Marshaled inline as a fixed 37-byte buffer rather than a pointer.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=37)> Public ATRValue() As Byte
End Structure

Public Structure SCARD_IO_REQUEST
    Public dwProtocol As Integer
    Public cbPciLength As Integer
End Structure
Public Structure APDURec
    Public bCLA As Byte
    Public bINS As Byte
    Public bP1 As Byte
    Public bP2 As Byte
    Public bP3 As Byte
    <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=256)> Public DataIn() As Byte
    <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=256)> Public DataOut() As Byte
    <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=3)> Public SW() As Byte
    Public IsSend As Boolean
End Structure
