''' <summary>
''' The engine keeps one global state, so every test is in this one class, where they run in sequence.
''' </summary>
Public Class EngineTests
    ''' <summary>
    ''' One engine instance serves every test, so variables, functions and syntax rules defined in
    ''' one test stay defined for later ones.
    ''' </summary>
    Private Shared ReadOnly calc As New uCalcClass()
    Private Shared count As Integer
    ' The engine holds only the function pointers: these fields keep the delegates alive.
    Private Shared ReadOnly Tenfold As ucCallback = Function(val, vals)
                                                        ' Records the argument count the engine passes;
                                                        ' FunctionCallsCallback expects 1 for a one-argument
                                                        ' call.
                                                        count = vals
                                                        Return val * 10
                                                    End Function
    ''' <summary>
    ''' Recurses through the delegate itself, so for 5 it gives 5*4*3*2*1 = 120.
    ''' </summary>
    Private Shared ReadOnly Factorial As ucCallback = Function(val, vals) If(val <= 1, 1, val * Factorial(val - 1, 1))
    Private Shared ReadOnly Root As ucCallback = Function(val, vals)
                                                     ' Flags error 100 for negative input but still
                                                     ' returns a value, the square root of the magnitude.
                                                     If val < 0 Then calc.ucSetError(100)
                                                     Return Math.Sqrt(Math.Abs(val))
                                                 End Function

    <DllImport("libc")>
    Private Shared Function mmap(addr As IntPtr, length As IntPtr, prot As Integer, flags As Integer, fd As Integer, offset As IntPtr) As IntPtr
    End Function

    <Fact>
    Public Sub EvalGivesFraction()
        Assert.Equal(6.25, calc.ucEval("1/4+2*3"))
    End Sub

    <Fact>
    Public Sub ParsedItemEvaluatesUntilReleased()
        Dim item = calc.ucParse("1/4")
        Assert.Equal(0.25, ucEvaluate(item))
        Assert.Equal(0.25, ucResult(item))
        Assert.Equal("0.25", calc.ucEvaluateStr(item))
        calc.ucReleaseItem(item)
        ' Evaluating a released item is expected to fail with a nonzero error code.
        ucEvaluate(item)
        Assert.NotEqual(0, calc.ucGetError())
    End Sub

    <Fact>
    Public Sub EvalStrGivesText()
        Assert.Equal("1024", calc.ucEvalStr("2^10"))
    End Sub

    <Fact>
    Public Sub VariablesHoldValues()
        calc.ucDefineVariable("y = 2")
        Assert.Equal(6, calc.ucEval("y*3"))
        calc.ucDefineVariable("w")
        Assert.Equal(0, calc.ucEval("w"))
        Dim item = calc.ucParse("y+1")
        ' The parsed item reads y when evaluated, not when parsed, so y = 5 gives 5+1 = 6.
        calc.ucDefineVariable("y = 5")
        Assert.Equal(6, ucEvaluate(item))
        calc.ucDefine("Var: z = 3*3")
        Assert.Equal(9, calc.ucEval("z"))
    End Sub

    <Fact>
    Public Sub VariableReadsCallersMemory()
        ' Requests a 4096-byte page at a fixed address below the Int32 limit, so that ToInt32 does
        ' not overflow when the pointer is passed to ucDefineVariable.
        Dim page = mmap(New IntPtr(&H40000000), New IntPtr(4096), 3, &H100022, -1, IntPtr.Zero)
        calc.ucDefineVariable("v", page.ToInt32())
        ' The variable reads the memory at that address, so writing 1.5 and then 4 changes v*2
        ' from 3 to 8 without redefining v.
        Marshal.Copy(New Double() {1.5}, 0, page, 1)
        Assert.Equal(3, calc.ucEval("v*2"))
        Marshal.Copy(New Double() {4}, 0, page, 1)
        Assert.Equal(8, calc.ucEval("v*2"))
    End Sub

    <Fact>
    Public Sub FunctionsWithBodies()
        calc.ucDefineFunction("sq(v) = v*v")
        Assert.Equal(10, calc.ucEval("sq(3)+1"))
        calc.ucDefineFunction("hyp(a, b) = sqrt(sq(a)+sq(b))")
        Assert.Equal(5, calc.ucEval("hyp(3, 4)"))
    End Sub

    <Fact>
    Public Sub FunctionCallsCallback()
        calc.ucDefineFunction("Tenfold(x)", Tenfold)
        Assert.Equal(40, calc.ucEval("Tenfold(4)"))
        Assert.Equal(1, count)
    End Sub

    <Fact>
    Public Sub OperatorsWithBodiesAndCallbacks()
        calc.ucDefineOperator("{a} <> {b} = a*10+b")
        ' <> binds tighter than +, so 1 + 1 <> 2 is 1 + (1*10+2) = 13.
        Assert.Equal(13, calc.ucEval("1 + 1 <> 2"))
        ' The leading 4 sets the precedence; here the operator binds looser than +, giving
        ' (1+1)*10+2 = 22.
        calc.ucDefineOperator("4 {a} >< {b} = a*10+b")
        Assert.Equal(22, calc.ucEval("1 + 1 >< 2"))
        calc.ucDefineOperator("~ {a} = a*2")
        Assert.Equal(6, calc.ucEval("~3"))
        calc.ucDefineOperator("{a} % = a/100")
        Assert.Equal(0.5, calc.ucEval("50%"))
        calc.ucDefineOperator("{x} !", Factorial)
        Assert.Equal(120, calc.ucEval("5!"))
    End Sub

    <Fact>
    Public Sub ItemHandleFindsDefinitions()
        calc.ucDefineVariable("u = 7")
        ' A defined name yields a nonzero handle that evaluates like a parsed item; an unknown
        ' name yields 0.
        Dim handle = calc.ucGetItemHandle("u")
        Assert.NotEqual(0, handle)
        Assert.Equal(7, ucEvaluate(handle))
        Assert.Equal(0, calc.ucGetItemHandle("undefined"))
    End Sub

    <Fact>
    Public Sub RefusedDefinitionSetsError()
        ' A name starting with a digit is refused, so the call returns 0 and sets the error code.
        Assert.Equal(0, calc.ucDefineVariable("1x"))
        Assert.NotEqual(0, calc.ucGetError())
    End Sub

    <Fact>
    Public Sub SyntaxRuleExpandsAndEvaluates()
        calc.ucDefineSyntax("Area({r}) ::= 3*({r})^2")
        ' The argument text is substituted verbatim, without being evaluated.
        Assert.Equal("3*(1+1)^2", calc.ucExpand("Area(1+1)"))
        Assert.Equal(12, calc.ucEval("Area(2)"))
    End Sub

    <Fact>
    Public Sub SyntaxRewritesByRank()
        calc.ucDefineSyntax("Disk({r}) ::= 3*({r})^2")
        calc.ucDefineSyntax("Vol({r}) ::= Disk({r})*2")
        ' Output is rewritten again, so Vol expands through Disk; MyDisk stays unchanged because
        ' the whole name must match.
        Assert.Equal("3*(1)^2*2", calc.ucExpand("Vol(1)"))
        Assert.Equal("MyDisk(2)", calc.ucExpand("MyDisk(2)"))
        calc.ucDefineSyntax("Twice({x}) ::= 2*{x}")
        ' The second argument is a rank: this rank-5 rule beats the unranked one, and below, a
        ' later rank-1 rule still loses to rank 5.
        calc.ucDefineSyntax("Twice({x}) ::= 3*{x}", 5)
        Assert.Equal("3*1", calc.ucExpand("Twice(1)"))
        calc.ucDefineSyntax("Half({x}) ::= {x}/2", 5)
        calc.ucDefineSyntax("Half({x}) ::= {x}/3", 1)
        Assert.Equal("1/2", calc.ucExpand("Half(1)"))
    End Sub

    <Fact>
    Public Sub BadExpressionReportsError()
        calc.ucEval("1+")
        Dim number = calc.ucGetError()
        Assert.NotEqual(0, number)
        Assert.Equal(number, calc.ucError())
        Assert.NotEmpty(calc.ucErrorMessage())
        ' On failure ucEvalStr returns the error message in place of a number, and ucGetExpr keeps
        ' the failing expression.
        Assert.Equal(calc.ucErrorMessage(), calc.ucEvalStr("1+"))
        Assert.Equal("1+", calc.ucGetExpr())
        calc.ucEval("1")
        ' A successful evaluation clears the error code, but the message can still be looked up by
        ' number.
        Assert.Equal(0, calc.ucGetError())
        Assert.NotEmpty(calc.ucErrorMessage(number))
        calc.ucEval("zz+1")
        ' For an undefined identifier, ucGetSymbol reports its name.
        Assert.Equal("zz", calc.ucGetSymbol())
    End Sub

    <Fact>
    Public Sub CallbackSetsOwnError()
        ' Registers the text for error code 100, which the Root callback raises.
        calc.ucSetErrMsg(100, "Negative input")
        calc.ucDefineFunction("Root(x)", Root)
        Assert.Equal(2, calc.ucEval("Root(4)"))
        Assert.Equal(0, calc.ucGetError())
        calc.ucEval("Root(-1)")
        Assert.Equal(100, calc.ucGetError())
        Assert.Equal("Negative input", calc.ucErrorMessage())
        calc.ucEval("1")
        calc.ucSetErrorNumber(100)
        Assert.Equal(100, calc.ucError())
    End Sub
End Class
