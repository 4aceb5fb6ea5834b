' Writes a text file into a Win32 .res file as the string resource of a compiled page: type 0xEBB,
' name 101, language 0, after the empty entry that opens every .res file.
Module Program

    Sub Main(ByVal args As String())
        Dim Data As Byte() = IO.File.ReadAllBytes(args(0))
        Using Writer As New IO.BinaryWriter(IO.File.Create(args(1)))
            For Each Entry As Integer() In {New Integer() {0, 0, 0}, New Integer() {Data.Length, &HEBB, 101}}
                Writer.Write(Entry(0))              ' DataSize
                Writer.Write(32)                    ' HeaderSize
                Writer.Write(&HFFFFUS)              ' type, by number
                Writer.Write(CUShort(Entry(1)))
                Writer.Write(&HFFFFUS)              ' name, by number
                Writer.Write(CUShort(Entry(2)))
                Writer.Write(New Byte(15) {})       ' DataVersion, MemoryFlags, LanguageId, Version, Characteristics
            Next
            Writer.Write(Data)
            Writer.Write(New Byte((4 - Data.Length Mod 4) Mod 4 - 1) {})
        End Using
    End Sub

End Module
