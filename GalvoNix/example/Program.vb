''' <summary>
''' Runs the query given as the first argument through KHData and prints the columns named by
''' the other arguments, a row a line, or KHData's error.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: GalvoNixExample.exe ""select ..."" column [column ...]")
            Return 2
        End If

        Dim oData As New GalvoNix.KHData
        oData.ApplicationName("GalvoNix example")
        If oData.KHErrorCode <> 0 OrElse Not oData.GetSQLTable(args(0)) Then
            Console.WriteLine(oData.KHErrorCode & " - " & oData.KHError)
            Return 1
        End If

        If oData.ReadFirst() Then
            Do
                Console.WriteLine(String.Join(vbTab, args.Skip(1).Select(Function(sColumn) oData.RowItemString(sColumn))))
            Loop While oData.ReadNext()
        End If
        oData.CloseConnection()
        Return 0
    End Function

End Module
