' Stand-in for the maker's Pribevel slots library, which can't be had here: slots 0 to 999 of
' Single values that every program on this machine shares, kept in a memory-mapped file in
' Path.GetTempPath() (so TMPDIR gives each stand-in host its own slots).
Imports System.IO
Imports System.IO.MemoryMappedFiles

Namespace Global.Pribevel
    Public Class Slots
        Private Const SlotCount As Integer = 1000
        Private Shared ReadOnly View As MemoryMappedViewAccessor = MemoryMappedFile.CreateFromFile(Path.Combine(Path.GetTempPath(), "Pribevel.Slots"), FileMode.OpenOrCreate, Nothing, SlotCount * 4).CreateViewAccessor()

        Public Shared Function ReadSlot(index As Integer) As Single
            Return View.ReadSingle(index * 4)
        End Function

        Public Shared Sub WriteSlot(index As Integer, value As Single)
            View.Write(index * 4, value)
        End Sub
    End Class
End Namespace
