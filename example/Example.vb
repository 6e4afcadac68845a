' Example: Example.exe TAGTYPE BLOCK HEXDATA opens the reader, selects the tag, writes the block and reads it back.
Module Example
    Sub Main(ByVal Args() As String)
        Dim Reader As New BT_LF.BTLF()
        ' Replies reach the reader through Me.Invoke, which needs a window handle.
        Dim Handle As IntPtr = Reader.Handle
        AddHandler Reader.TLMData, Sub(Sender, Direction, Data) Console.WriteLine(Direction & " " & Data)
        Reader.Comport = "COM1"
        Reader.Active = True
        Console.WriteLine("Version: " & Reader.GetVersion())
        Console.WriteLine("Tag: " & Reader.SelectTag(CInt(Args(0))))
        Console.WriteLine("Write: " & Reader.WriteTagData(CInt(Args(0)), Args(1), Args(2)))
        Console.WriteLine("Read: " & Reader.ReadTagData(CInt(Args(0)), Args(1)))
        Reader.Active = False
    End Sub
End Module
