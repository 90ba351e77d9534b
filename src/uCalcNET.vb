' Declares ucalc.dll's entry points several times over, each with a different .NET signature. This
' lets one native command function be called with a string, an integer or a delegate in its text
' or first numeric slot, and return an integer, double or string. Helpers on top add lazy
' initialization and conversion of returned pointers to strings.
Imports System.Runtime.InteropServices
Public Module uCalcNET
    ''' <summary>
    ''' Signatures for native callbacks passed through uCalc____. The Ref variant receives the value
    ''' by reference.
    ''' </summary>
    Public Delegate Function ucCallback(ByVal val As Double, ByVal vals As Integer) As Double
    Public Delegate Function ucCallbackRef(ByRef val As Double, ByVal vals As Integer) As Double
    ''' <summary>
    ''' The alias binds this name to the native uCalc export. uCalcD has no alias, so it binds to an
    ''' export named uCalcD and returns a Double.
    ''' </summary>
    Public Declare Function uCalcB Lib "ucalc.dll" Alias "uCalc" (ByVal ucCommand As Integer, ByVal ucTextItem As Integer, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As Integer
    Public Declare Function uCalcD Lib "ucalc.dll" (ByVal ucCommand As Integer, ByVal ucTextItem As Integer, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As Double

    ''' <summary>
    ''' Without EntryPoint the export name is the method name, uCalc_. The text is passed by
    ''' reference.
    ''' </summary>
    <DllImport("ucalc.dll")> _
    Public Function uCalc_(ByVal ucCommand As Integer, ByRef ucTextItem As String, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As Integer
    End Function
    ''' <summary>
    ''' Binds to the same native uCalc export, with the text slot typed as Integer so 0 can be sent
    ''' there.
    ''' </summary>
    <DllImport("ucalc.dll", EntryPoint:="uCalc")> _
    Public Function uCalc__(ByVal ucCommand As Integer, ByVal ucTextItem As Integer, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As Integer
    End Function

    <DllImport("ucalc.dll")> _
    Private Function uCalcA(ByVal ucCommand As Integer, ByVal ucTextItem As String, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As String
    End Function

    ''' <summary>
    ''' Marshals the delegate as a function pointer in the first numeric slot.
    ''' </summary>
    <DllImport("ucalc.dll", EntryPoint:="uCalc")> _
    Public Function uCalc____(ByVal ucCommand As Integer, ByRef ucTextItem As String, ByVal ucMiscArg1 As uCalcNET.ucCallback, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As Integer
    End Function

    <DllImport("ucalc.dll", EntryPoint:="uCalc")> _
    Private Function uCalcR(ByVal ucCommand As Integer, ByVal ucTextItem As String, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As uCalcNET.ucCallback
    End Function


    <DllImport("ucalc.dll")> _
    Public Function ucInitialize() As Integer
    End Function

    Public Function uCalcStr(ByVal ucCommand As Integer, ByVal ucTextItem As String, ByVal ucMiscArg1 As Integer, ByVal ucMiscArg2 As Integer, _
                ByVal ucReturnPtr As Integer, ByVal ucLastArg As Integer) As String
        ' Initializes the DLL on first use when its flag reads 0, so string calls can run before
        ' any uCalcClass has been constructed.
        If ucIsInitialized = 0 Then ucInitialize()
        Return uCalcA(ucCommand, ucTextItem, ucMiscArg1, ucMiscArg2, _
                            ucReturnPtr, ucLastArg)
    End Function

    Public Function ucStrReturn(ByVal ucReturnPtr As Integer) As String
        ' Widens the Integer to an IntPtr and reads it as a null-terminated ANSI string. A zero
        ' pointer yields Nothing.
        Return Marshal.PtrToStringAnsi(CType(ucReturnPtr, System.IntPtr))
    End Function

    Public Function ucEvaluate(ByVal Arg As Integer) As Double
        ' Sends command 10 through uCalcD. ucResult makes the identical call.
        Return uCalcD(10, 0, Arg, 0, 0, 0)
    End Function

    Public Function ucResult(ByVal Arg As Integer) As Double
        Return uCalcD(10, 0, Arg, 0, 0, 0)
    End Function


    Public Declare Function ucIsInitialized Lib "ucalc.dll" () As Integer
End Module
