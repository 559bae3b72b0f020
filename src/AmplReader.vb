Option Strict Off
Option Explicit On

Public Class AmplReader

    ''' <summary>
    ''' These codes cross the public API as plain Integer, so renumbering a member changes what
    ''' existing callers receive; the gaps between groups carry no code.
    ''' </summary>
    Public Enum constValue
        c_Obj = 0
        c_Const = 1
        c_LTConst = 2
        c_GTConst = 3
        c_Interval = 4
        c_Equality = 5
        c_Real = 6
        c_Int = 7
        c_Bin = 8
        c_Lin = 9
        c_QGennl = 10
        c_Gennl = 11
        c_Quad = 12
        c_Min = 21
        c_Max = 22
        c_NA = 50
        c_Lower = 51
        c_Upper = 52
        c_modelFile = 60
        c_dataFile = 61
    End Enum


    ''' <summary>
    ''' e_Success is 0 and the rest follow implicitly, e_AmplLaunch = 1 up to e_Internal = 5;
    ''' inserting a member shifts every later code that callers may have stored.
    ''' </summary>
    Public Enum errValue
        e_Success = 0
        e_AmplLaunch
        e_InvalidObjNum
        e_InvalidConNum
        e_InvalidVarbNum
        e_Internal
    End Enum

    ''' <summary>
    ''' A value type, so GetStats copies it whole; the caller's copy does not change with
    ''' amplMdl.stats afterwards.
    ''' </summary>
    Public Structure statistics
        Dim n_var As Integer ' Number of variables.
        Dim nbv As Integer
        Dim niv As Integer   ' # of integer variables.
        Dim n_con As Integer ' Number of constraints.
        Dim n_obj As Integer ' Number of objectives.
        Dim nlo As Integer   ' # of objectives with nonlinear expressions.
        Dim nranges As Integer
        Dim nlc As Integer   ' # of algebraic constraint bodies that are
        ' nonlinear.  For each objective and constraint, the
        ' entire body is deemed to be nonlinear if any nonlinear
        ' variables appear anywhere in it (even if they could
        ' be eliminated via algebraic substitutions).
        Dim nlnc As Integer  ' # of those nonlinear constraints that are
        ' not just described by a quadratic form.
        Dim nlvb As Integer  ' # of variables that appear nonlinearly in both
        ' constraints and objectives.
        Dim nlvbi As Integer ' # of integer variables appearing nonlinearly in
        ' both objectives and constraints.
        Dim nlvc As Integer  ' # of variables that appear nonlinearly only in
        ' constraints.
        Dim nlvci As Integer ' # of integer variables appearing nonlinearly only
        ' in constraints.
        Dim nlvo As Integer  ' # of variables that appear nonlinearly only in
        ' objectives.
        Dim nlvoi As Integer ' # of integer variables appearing nonlinearly only
        ' in objectives.
        Dim lnc As Integer
        Dim nzc As Integer   ' # of nonzeros in constraint Jacobian matrix.
        Dim nzo As Integer   ' # of nonzeros in objective gradients
        Dim maxrownamelen As Integer    ' length of longest row name
        Dim maxcolnamelen As Integer    ' length of longest column name
    End Structure 'statistics
    Public Const c_Plinfy As Double = 1.0E+10 ' Plus Infinity
    Public Const c_MyTol As Double = 0.0000000001 ' Defines 0

    ''' <summary>
    ''' Created only in Init; every other member uses it, so calling anything before Init raises a
    ''' NullReferenceException.
    ''' </summary>
    Private amplMdl As modAmpMain 'handle to the class for the model

    Public Sub Init()
        ' initialization of global variables
        MyPath = Environment.CurrentDirectory
        amplMdl = New modAmpMain
        amplMdl.ReadSettingsFile()
        ' Module-level flag, so this also clears it for any other AmplReader instance in the
        ' process.
        ModelLoaded = False
        ' Built from the working directory at the moment Init runs, e.g. C:\work gives
        ' C:\work\AMPLMOD.
        stubPath = MyPath & "\AMPLMOD"
    End Sub


    Public Function StartAMPL() As Integer

        StartAMPL = amplMdl.GetStarted()

    End Function

    Public Function OpenAMPLModel() As Integer
        OpenAMPLModel = amplMdl.OpenModel()
    End Function

    Public Sub GetStats(ByRef s As statistics)
        s = amplMdl.stats
    End Sub 'GetStats


    Public Function GetObjName(ByVal objNum As Integer, ByRef name As String) As Integer
        ' Only this method and GetObjNumVarbs check the objective number before calling amplMdl;
        ' the other getters return whatever code amplMdl produces.
        If objNum >= amplMdl.stats.n_obj Or objNum < 0 Then
            ' Cleared so a rejected call never leaves the caller's earlier value in name.
            name = ""
            GetObjName = errValue.e_InvalidObjNum
        Else
            ' Success here depends only on the range check above.
            Call amplMdl.ObjName(objNum, name)
            GetObjName = errValue.e_Success
        End If
    End Function

    Public Function GetObjNumVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        If objNum >= amplMdl.stats.n_obj Or objNum < 0 Then
            ' Zeroed for the same reason name is cleared in GetObjName.
            num = 0
            GetObjNumVarbs = errValue.e_InvalidObjNum
        Else
            GetObjNumVarbs = amplMdl.ObjNumVarbs(objNum, num)
        End If
    End Function

    'Read number of binary variables in a given objective
    Public Function GetObjNumBinVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        GetObjNumBinVarbs = amplMdl.ObjNumBinVarbs(objNum, num)
    End Function

    'Read number of real variables in a given objective
    Public Function GetObjNumRealVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        GetObjNumRealVarbs = amplMdl.ObjNumRealVarbs(objNum, num)
    End Function


    'Read number of integer variables in a given objective
    Public Function GetObjNumIntVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        GetObjNumIntVarbs = amplMdl.ObjNumIntVarbs(objNum, num)
    End Function


    Public Function GetObjVarbs(ByVal objNum As Integer, ByRef varb() As Integer) As Integer
        ' ObjVarbs takes the array before the number; varb is ByRef so the callee may replace the
        ' array itself, not just its elements.
        GetObjVarbs = amplMdl.ObjVarbs(varb, objNum)
    End Function

    Public Function GetObjShape(ByVal objNum As Integer, ByRef shape As constValue) As Integer
        GetObjShape = amplMdl.ObjShape(objNum, shape)
    End Function


    Public Function GetObjSense(ByVal objNum As Integer, ByRef sense As Integer) As Integer
        GetObjSense = amplMdl.ObjSense(objNum, sense)
    End Function


    Public Function GetObjConst(ByVal objNum As Integer, ByRef cons As Double) As Integer
        GetObjConst = amplMdl.ObjConst(objNum, cons)
    End Function

    Public Function GetConName(ByVal conNum As Integer, ByRef name As String) As Integer
        GetConName = amplMdl.ConName(conNum, name)
    End Function


    Public Function GetConNumVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        GetConNumVarbs = amplMdl.ConNumVarbs(conNum, num)
    End Function


    'Read number of binary variables in a given constraint
    Public Function GetConNumBinVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        GetConNumBinVarbs = amplMdl.ConNumBinVarbs(conNum, num)
    End Function

    'Read number of real variables in a given constraint
    Public Function GetConNumRealVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        GetConNumRealVarbs = amplMdl.ConNumRealVarbs(conNum, num)
    End Function

    'Read number of integer variables in a given constraint
    Public Function GetConNumIntVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        GetConNumIntVarbs = amplMdl.ConNumIntVarbs(conNum, num)
    End Function

    Public Function GetConVarbs(ByVal conNum As Integer, ByRef varb() As Integer) As Integer
        GetConVarbs = amplMdl.ConVarbs(varb, conNum)
    End Function

    Public Function GetConShape(ByVal conNum As Integer, ByRef shape As Integer) As Integer
        GetConShape = amplMdl.ConShape(conNum, shape)
    End Function


    Public Function GetConType(ByVal conNum As Integer, ByRef type As Integer) As Integer
        GetConType = amplMdl.ConType(conNum, type)
    End Function


    Public Function GetConLBound(ByVal conNum As Integer, ByRef bound As Double) As Integer
        GetConLBound = amplMdl.ConLBound(conNum, bound)
    End Function


    Public Function GetConUBound(ByVal conNum As Integer, ByRef bound As Double) As Integer
        GetConUBound = amplMdl.ConUBound(conNum, bound)
    End Function


    Public Function GetVarbName(ByVal varNum As Integer, ByRef name As String) As Integer
        GetVarbName = amplMdl.VarbName(varNum, name)
    End Function


    Public Function GetVarbType(ByVal varNum As Integer, ByRef type As Integer) As Integer
        GetVarbType = amplMdl.VarbType(varNum, type)
    End Function


    Public Function GetVarbLBound(ByVal varNum As Integer, ByRef bound As Double) As Integer
        GetVarbLBound = amplMdl.VarbLBound(varNum, bound)
    End Function


    Public Function GetVarbUBound(ByVal varNum As Integer, ByRef bound As Double) As Integer
        GetVarbUBound = amplMdl.VarbUBound(varNum, bound)
    End Function


    Public Function GetVarbNumOfConst(ByVal varNum As Integer, ByRef num As Integer) As Integer
        GetVarbNumOfConst = amplMdl.VarbNumOfConst(varNum, num)
    End Function


    Public Function GetVarbConst(ByVal varNum As Integer, ByRef Cons() As Integer) As Integer
        GetVarbConst = amplMdl.VarbConst(Cons, varNum)
    End Function

    'Find the gradient for the objective function
    Public Function GetObjGrad(ByVal objNum As Integer, ByVal tstPoint() As Double, ByRef grad() As Double) As Integer
        Dim errnonzero As Integer
        ' tstPoint is ByVal, but only the array reference is copied.
        errnonzero = amplMdl.GradValue(grad, constValue.c_Obj, objNum, tstPoint)
        ' GradValue signals success with -1, not with e_Success; any other value becomes
        ' e_Internal.
        If errnonzero = -1 Then
            GetObjGrad = errValue.e_Success
        Else
            GetObjGrad = errValue.e_Internal
            ' Dropped on failure so a caller cannot mistake the array for a valid gradient.
            grad = Nothing
        End If
    End Function

    Public Function GetObjValue(ByVal objNum As Integer, ByVal tstPoint() As Double, ByRef val As Double) As Integer
        ' FuncValue's return value is passed straight back without mapping to errValue.
        GetObjValue = amplMdl.FuncValue(constValue.c_Obj, objNum, tstPoint, val)
    End Function

    Public Function GetConGrad(ByVal conNum As Integer, ByVal tstPoint() As Double, ByRef grad() As Double) As Integer
        Dim errnonzero As Integer
        errnonzero = amplMdl.GradValue(grad, constValue.c_Const, conNum, tstPoint)
        If errnonzero = -1 Then
            GetConGrad = errValue.e_Success
        Else
            GetConGrad = errValue.e_Internal
            grad = Nothing
        End If
    End Function

    Public Function GetConValue(ByVal conNum As Integer, ByVal tstPoint() As Double, ByRef val As Double) As Integer
        GetConValue = amplMdl.FuncValue(constValue.c_Const, conNum, tstPoint, val)
    End Function

    ''' <summary>
    ''' Fixed text; needs no Init and no loaded model.
    ''' </summary>
    Public Function GetAuthers() As String
        Const autherInfo As String = "Version 1.0, August 2003" & vbCrLf & vbCrLf & "Alex Sample" & vbCrLf & "alex.sample@university.example" & vbCrLf & vbCrLf & "Robin Example" & vbCrLf & vbCrLf & "Sam Placeholder" & vbCrLf & "sam.placeholder@university.example" & vbCrLf & vbCrLf & "Systems and Computer Engineering" & vbCrLf & "Example University, Example City, Example Country" & vbCrLf & vbCrLf
        GetAuthers = autherInfo
    End Function

    Public Sub Cleanup()
        ' Requires Init to have run, as amplMdl exists only after it.
        amplMdl.CleanupModel()
    End Sub

    Public Function StringFromConst(ByVal num As Integer) As String

        ' Codes without a Case, including c_Min, c_Max, c_modelFile and c_dataFile, fall through
        ' and the function returns Nothing, not an empty string.
        Select Case num
            Case constValue.c_LTConst
                StringFromConst = "Less than a constant"
            Case constValue.c_GTConst
                StringFromConst = "Greater than a constant"
            Case constValue.c_Interval
                StringFromConst = "Interval"
            Case constValue.c_Equality
                StringFromConst = "Equality"
            Case constValue.c_Obj
                StringFromConst = "Objective"
            Case constValue.c_Const
                StringFromConst = "Constraint"
            Case constValue.c_Real
                StringFromConst = "Real"
            Case constValue.c_Int
                StringFromConst = "Integer"
            Case constValue.c_Bin
                StringFromConst = "Binary"
            Case constValue.c_Lin
                StringFromConst = "Linear"
            Case constValue.c_QGennl
                StringFromConst = "? General nonlinear"
            Case constValue.c_Gennl
                StringFromConst = "General nonlinear, not quadratic"
            Case constValue.c_Quad
                StringFromConst = "Quadratic"
            Case constValue.c_NA
                StringFromConst = "n.a."
            Case constValue.c_Lower
                StringFromConst = "lower"
            Case constValue.c_Upper
                StringFromConst = "upper"
        End Select

    End Function 'StringFromConst

    Public Function StringFromError(ByVal num As Integer) As String

        ' e_Success and any unlisted number fall through, so the result is Nothing.
        Select Case num
            Case errValue.e_AmplLaunch
                StringFromError = "Error while launching AMPL"
            Case errValue.e_InvalidObjNum
                StringFromError = "Error, Invalid Objective Number"
            Case errValue.e_InvalidConNum
                StringFromError = "Error, Invalid Constraint Number"
            Case errValue.e_InvalidVarbNum
                StringFromError = "Error, Invalid Variable Number"
            Case errValue.e_Internal
                StringFromError = "AMPL.exe Internal Error"
        End Select

    End Function 'StringFromError

End Class
