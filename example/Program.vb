' Prints each key=value of the settings file named on the command line.
Module Program
    Sub Main(ByVal AArgs() As String)
        Dim clv As CollectionVars = Nothing
        Dim i As Integer
        Win32Utils.GetXmlFields(Win32Utils.ReadXML(AArgs(0)), clv)
        If clv Is Nothing Then
            Exit Sub
        End If
        For i = 0 To clv.Countx - 1
            Console.WriteLine(clv.GetItemKey(i) & "=" & clv.GetItemVal(i))
        Next
    End Sub
End Module
