''' <summary>
''' Prints "Hello, world42": the greeting followed by Twice(21), which is 42.
''' </summary>
Module Hello
    Sub Main()
        Dim name As String = "world"
        Console.WriteLine("Hello, " & name & Twice(21))
    End Sub

    Function Twice(ByVal n As Integer) As Integer
        Return 2 * n
    End Function
End Module
