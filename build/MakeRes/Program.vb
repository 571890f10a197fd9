Imports System.IO

' Build step of src/App.vbproj: writes the pages' markup file as a Win32 .res file, an empty entry
' then one entry of type 0xEBB, name 101 holding the markup bytes (what WriteUTF8ResourceString reads).
' Usage: MakeRes <markup file> <.res file>
Module Program
    Sub Main(args As String())
        Dim data As Byte() = File.ReadAllBytes(args(0))
        Using w As New BinaryWriter(File.Create(args(1)))
            WriteEntry(w, 0, 0, New Byte() {})
            WriteEntry(w, &HEBB, 101, data)
        End Using
    End Sub

    Private Sub WriteEntry(w As BinaryWriter, type As Integer, name As Integer, data As Byte())
        w.Write(data.Length)
        w.Write(32) ' header size
        w.Write(CUShort(&HFFFF)) : w.Write(CUShort(type))
        w.Write(CUShort(&HFFFF)) : w.Write(CUShort(name))
        w.Write(0) ' data version
        w.Write(CUShort(0)) ' memory flags
        w.Write(CUShort(0)) ' language
        w.Write(0) ' version
        w.Write(0) ' characteristics
        w.Write(data)
        w.Write(New Byte(2) {}, 0, (4 - data.Length Mod 4) Mod 4) ' entries start on a 4-byte boundary
    End Sub
End Module
