' Wraps the numeric-command entry point of ucalc.dll in named methods, so callers pass strings and
' integers instead of raw command codes. Every wrapper forwards to one of the module's
' declarations: uCalc_, uCalc__, uCalcB, uCalc____, uCalcStr or uCalcD through ucEvaluate. Most
' overloads fill omitted numeric arguments with 0 and pass the field t as the final argument. The
' constructor must run first: it sends command 27, then stores ucInitialize's result in t for
' later calls to reuse. Strings come back as native pointers that ucStrReturn converts, and parsed
' expressions are integer handles.
Option Strict On
Option Explicit On

Public Class uCalcClass
    ''' <summary>
    ''' Holds the value returned by ucInitialize in the constructor, and the shorter overloads pass
    ''' it as the last argument. It stays 0 until the constructor assigns it.
    ''' </summary>
    Public t As Integer
    Sub New()
        ' Runs while t is still 0, so this command gets 0 as its last argument rather than the
        ' initialized value.
        uCalc(27, "", 0)
        t = ucInitialize()
    End Sub

    ''' <summary>
    ''' Full form of the call. The shorter overloads below set missing numeric arguments to 0 and
    ''' the last argument to t.
    ''' </summary>
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, _
                ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer, ByVal LastArg As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, LastArg)
    End Function

    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, _
                ByVal MiscArg2 As Integer, ByVal ReturnPtr As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, ReturnPtr, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer, _
                ByVal MiscArg2 As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, MiscArg2, 0, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String, ByVal MiscArg1 As Integer) As Integer
        Return uCalc_(ucCommand, TextArg, MiscArg1, 0, 0, t)
    End Function
    Public Function uCalc(ByVal ucCommand As Integer, ByVal TextArg As String) As Integer
        Return uCalc_(ucCommand, TextArg, 0, 0, 0, t)
    End Function
    ''' <summary>
    ''' Goes through uCalc__, which sends the text argument as the integer 0 instead of a string.
    ''' </summary>
    Public Function uCalc(ByVal ucCommand As Integer) As Integer
        Return uCalc__(ucCommand, 0, 0, 0, 0, t)
    End Function

    ''' <summary>
    ''' Command 1 is shared by every Define, DefineFunction, DefineOperator and DefineVariable
    ''' wrapper. They differ only in the prefix placed before the definition text.
    ''' </summary>
    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer, ByVal Arg2 As Integer, ByVal Arg3 As Integer) As Integer
        Return uCalc(1, Definition, Arg1, Arg2, Arg3, t)
    End Function
    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer, ByVal Arg2 As Integer) As Integer
        Return uCalc(1, Definition, Arg1, Arg2, 0, t)
    End Function
    Public Function ucDefine(ByVal Definition As String, ByVal Arg1 As Integer) As Integer
        Return uCalc(1, Definition, Arg1, 0, 0, t)
    End Function
    Public Function ucDefine(ByVal Definition As String) As Integer
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineFunction(ByVal Definition As String, ByVal CallbackAddress As Integer) As Integer
        ' Str puts a leading space before non-negative numbers, so "f(x)" with address 1234
        ' becomes "Func:: f(x) At  1234". The address is also sent as the first numeric argument.
        Definition = "Func:: " & Definition & " At " & Str(CallbackAddress)
        Return uCalc(1, Definition, CallbackAddress, 0, 0, t)
    End Function
    Public Function ucDefineFunction(ByVal Definition As String, ByVal CallbackAddress As uCalcNET.ucCallback) As Integer
        ' This path calls uCalc____ directly instead of going through uCalcStr, so it checks the
        ' DLL's initialization flag itself. The delegate is marshaled as a function pointer. If
        ' native code keeps that pointer, the caller must keep the delegate referenced so the
        ' garbage collector cannot reclaim it.
        If ucIsInitialized = 0 Then ucInitialize()
        Const uCall As Integer = 1
        Return uCalc____(uCall, "Func:: " & Definition, CallbackAddress, 0, 0, t)
    End Function
    ''' <summary>
    ''' Without a callback the prefix has a single colon, "Func: ", while the callback overloads use
    ''' "Func:: ".
    ''' </summary>
    Public Function ucDefineFunction(ByVal Definition As String) As Integer
        Return uCalc(1, "Func: " & Definition, 0, 0, 0, t)
    End Function
    Public Function ucDefineOperator(ByVal Definition As String, ByVal CallbackAddress As uCalcNET.ucCallback) As Integer
        If ucIsInitialized = 0 Then ucInitialize()
        Const uCall As Integer = 1
        Return uCalc____(uCall, "Op:: " & Definition, CallbackAddress, 0, 0, t)
    End Function
    Public Function ucDefineOperator(ByVal Definition As String) As Integer
        Return uCalc(1, "Op: " & Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineSyntax(ByVal Definition As String, ByVal Rank As Integer) As Integer
        Return uCalc(2, Definition, Rank, 0, 0, t)
    End Function
    Public Function ucDefineSyntax(ByVal Definition As String) As Integer
        ' Rank defaults to 1 here, unlike the other wrappers, whose omitted numbers default to 0.
        Return uCalc(2, Definition, 1, 0, 0, t)
    End Function

    Public Function ucDefineVariable(ByVal Definition As String, ByVal VarAddress As Integer) As Integer
        ' The address goes only into the text, unlike the integer overload of ucDefineFunction,
        ' which also passes it as a numeric argument.
        Definition = "Var: " & Definition & " At " & Str(VarAddress)
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function

    Public Function ucDefineVariable(ByVal Definition As String) As Integer
        Definition = "Var: " & Definition
        Return uCalc(1, Definition, 0, 0, 0, t)
    End Function

    Public Function ucEval(ByVal Expr As String) As Double
        Dim Item As Integer
        ' Parse, evaluate, release: the handle from ucParse is freed after the value is read, so
        ' each call leaves no item handle open. ucEvaluate does not release the handle on its own.
        Item = ucParse(Expr, 0)
        ucEval = ucEvaluate(Item)
        ucReleaseItem(Item)
    End Function

    Public Function ucEvalStr(ByVal Expr As String, ByVal ExprType As Integer) As String
        ' Gets the string straight from uCalcA through uCalcStr, whereas ucEvaluateStr reads a
        ' returned pointer.
        Return uCalcStr(6, Expr, ExprType, 0, 0, t)
    End Function

    Public Function ucEvalStr(ByVal Expr As String) As String
        Return uCalcStr(6, Expr, 0, 0, 0, t)
    End Function

    Public Function ucEvaluateStr(ByVal Item As Integer) As String
        ' Uses command 10 like ucEvaluate, but through uCalcB, so the result is read as a string
        ' pointer. The last argument is 0, not t.
        Return ucStrReturn(uCalcB(10, 0, Item, 0, 0, 0))
    End Function

    Public Function ucExpand(ByVal Expr As String) As String
        Return uCalcStr(95, Expr, 0, 0, 0, t)
    End Function

    Public Function ucErrorMessage(ByVal ErrNum As Integer) As String

        Return ucStrReturn(uCalcB(92, 0, ErrNum, 0, 0, t))
    End Function
    ''' <summary>
    ''' Sends ErrNum 0 when no number is given.
    ''' </summary>
    Public Function ucErrorMessage() As String
        Return ucStrReturn(uCalcB(92, 0, 0, 0, 0, t))
    End Function
    ''' <summary>
    ''' Makes the same call as ucError. Likewise, ucSetError and ucSetErrorNumber send identical
    ''' arguments.
    ''' </summary>
    Public Function ucGetError() As Integer
        Return uCalcB(18, 0, 0, 0, 0, t)
    End Function
    Public Function ucError() As Integer
        Return uCalcB(18, 0, 0, 0, 0, t)
    End Function

    Public Function ucSetError(ByVal ErrorNum As Integer) As Integer
        Return uCalcB(30, 0, ErrorNum, 0, 0, t)
    End Function

    Public Function ucGetExpr() As String
        Return ucStrReturn(uCalcB(60, 0, 0, 0, 0, t))
    End Function

    Public Function ucGetSymbol() As String
        Return ucStrReturn(uCalcB(62, 0, 0, 0, 0, t))
    End Function

    Public Function ucGetItemHandle(ByVal SymbolName As String, ByVal ucProperties As Integer) As Integer
        ' Sends 13 as the second numeric argument and ucProperties in the return-pointer slot. The
        ' overload below passes 0 there.
        Return uCalc(97, SymbolName, 0, 13, ucProperties, t)
    End Function
    Public Function ucGetItemHandle(ByVal SymbolName As String) As Integer
        Return uCalc(97, SymbolName, 0, 13, 0, t)
    End Function
    Public Function ucParse(ByVal Expr As String, ByVal ExprType As Integer) As Integer
        Return uCalc(21, Expr, ExprType, 0, 0, t)
    End Function
    Public Function ucParse(ByVal Expr As String) As Integer
        Return uCalc(21, Expr, 0, 0, 0, t)
    End Function

    Public Function ucReleaseItem(ByVal ucItem As Integer) As Integer
        ' The item handle goes in the first numeric slot, and the last argument is 0 rather than
        ' t.
        Return uCalcB(22, 0, ucItem, 0, 0, 0)
    End Function


    Public Function ucSetErrMsg(ByVal ErrIndex As Integer, ByVal ErrMessage As String) As Integer
        ' The message goes in the text slot and the index in the first numeric slot, the reverse
        ' of this method's parameter order.
        Return uCalc(91, ErrMessage, ErrIndex, 0, 0, t)
    End Function
    Public Function ucSetErrorNumber(ByVal ErrorNumber As Integer) As Integer
        Return uCalcB(30, 0, ErrorNumber, 0, 0, t)
    End Function
End Class
