' STAND-IN for the Anviz SDK (CKT_DLL, a Windows DLL), which cannot be had here. It is not the
' maker's SDK: it holds only the members TP-M calls, and its clock is a device file (Dispositivo.vb).
' TP-M keeps addresses in Integer, as a 32-bit program does, so the addresses handed out here are
' positions in this module's own store, not machine pointers.

Imports System.Runtime.InteropServices

Public Module CKT_DLL

    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure CLOCKINGRECORD
        Public PersonID As Integer
        Public Stat As Integer
        ''' <summary>The time as the text yyyy-MM-dd HH:mm:ss, ended by a zero byte.</summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)>
        Public Time() As Byte
    End Structure

    Public CLOCKINGRECORDSIZE As Short = CShort(Marshal.SizeOf(GetType(CLOCKINGRECORD)))

    ''' <summary>Records handed out per block.</summary>
    Private Const REGISTROS_POR_BLOQUE As Integer = 2

    Private ReadOnly relojes As New Dictionary(Of Integer, String)
    Private ReadOnly lecturas As New Dictionary(Of Integer, Queue(Of List(Of Fichada)))
    Private ReadOnly totales As New Dictionary(Of Integer, Integer)
    Private ReadOnly memoria As New Dictionary(Of Integer, CLOCKINGRECORD)
    Private ReadOnly bloques As New Dictionary(Of Integer, Integer)
    Private siguienteDireccion As Integer = &H10000

    ''' <summary>
    ''' Registers clock number Sno at address Addr; 1 when a clock answers there.
    ''' </summary>
    Public Function CKT_RegisterNet(Sno As Integer, Addr As String) As Integer
        If Dispositivo.Leer(Addr) Is Nothing Then Return 0
        relojes(Sno) = Addr
        Return 1
    End Function

    ''' <summary>
    ''' Starts reading the punches of clock Sno; ppLongRun receives the handle that
    ''' CKT_GetClockingRecordProgress takes. 0 when the clock does not answer.
    ''' </summary>
    Public Function CKT_GetClockingRecordEx(Sno As Integer, ByRef ppLongRun As Integer) As Integer
        If Not relojes.ContainsKey(Sno) Then Return 0
        Dim fichadas = Dispositivo.Leer(relojes(Sno))
        If fichadas Is Nothing Then Return 0
        Dim cola As New Queue(Of List(Of Fichada))
        For i = 0 To Math.Max(fichadas.Count - 1, 0) Step REGISTROS_POR_BLOQUE
            cola.Enqueue(fichadas.Skip(i).Take(REGISTROS_POR_BLOQUE).ToList())
        Next
        ppLongRun = siguienteDireccion
        siguienteDireccion += 1
        lecturas(ppLongRun) = cola
        totales(ppLongRun) = fichadas.Count
        Return 1
    End Function

    ''' <summary>
    ''' The next block of a reading: pRecCount the clock's total, pRetCount the records in this block
    ''' and ppPersons the block's address. Returns 1 for the last block, 2 when more follow, 0 for an
    ''' unknown handle.
    ''' </summary>
    Public Function CKT_GetClockingRecordProgress(pLongRun As Integer, ByRef pRecCount As Integer, ByRef pRetCount As Integer, ByRef ppPersons As Integer) As Integer
        If Not lecturas.ContainsKey(pLongRun) Then Return 0
        Dim cola = lecturas(pLongRun)
        Dim bloque = cola.Dequeue()
        pRecCount = totales(pLongRun)
        pRetCount = bloque.Count
        ppPersons = 0
        If bloque.Count > 0 Then
            ppPersons = siguienteDireccion
            For k = 0 To bloque.Count - 1
                Dim registro As New CLOCKINGRECORD With {.PersonID = Integer.Parse(bloque(k).Legajo), .Stat = bloque(k).Codigo, .Time = New Byte(19) {}}
                Text.Encoding.ASCII.GetBytes(bloque(k).FechaHora.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)).CopyTo(registro.Time, 0)
                memoria(ppPersons + k * CLOCKINGRECORDSIZE) = registro
            Next
            bloques(ppPersons) = bloque.Count
            siguienteDireccion += bloque.Count * CLOCKINGRECORDSIZE
        End If
        If cola.Count > 0 Then Return 2
        lecturas.Remove(pLongRun)
        totales.Remove(pLongRun)
        Return 1
    End Function

    ''' <summary>
    ''' Frees a block that CKT_GetClockingRecordProgress handed out.
    ''' </summary>
    Public Sub CKT_FreeMemory(memory As Integer)
        If Not bloques.ContainsKey(memory) Then Exit Sub
        For k = 0 To bloques(memory) - 1
            memoria.Remove(memory + k * CLOCKINGRECORDSIZE)
        Next
        bloques.Remove(memory)
    End Sub

    ''' <summary>
    ''' Copies the record at address Source of a block into Destination.
    ''' </summary>
    Public Sub PCopyMemory(ByRef Destination As CLOCKINGRECORD, Source As Integer, Length As Integer)
        Destination = memoria(Source)
    End Sub

End Module
