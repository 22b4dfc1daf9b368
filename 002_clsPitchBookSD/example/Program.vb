Imports clsPitchBookSD

''' <summary>
''' Makes an spList and a pbSection item from each argument and prints them as a list shows them.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        For Each arg As String In args
            Dim items As Object() = {New spList With {.name = arg}, New pbSection With {.name = arg}}
            For Each item As Object In items
                Console.WriteLine(item.GetType().Name & ": " & item.ToString())
            Next
        Next
    End Sub
End Module
