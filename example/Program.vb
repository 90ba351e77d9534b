''' <summary>
''' Evaluates each command-line argument as an expression, with a rate variable and tax function
''' predefined.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim calc As New uCalcClass()
        calc.ucDefineVariable("rate = 0.2")
        calc.ucDefineFunction("tax(x) = x*rate")
        For Each expr In args
            Console.WriteLine(expr & " = " & calc.ucEvalStr(expr))
        Next
    End Sub
End Module
