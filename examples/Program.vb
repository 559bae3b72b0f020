Option Strict Off
Option Explicit On

''' <summary>
''' A short program that uses AmplReader as a caller would: it finds AMPL, loads the model and
''' data files chosen in the dialogs, and prints what it reads and evaluates. The point comes
''' from the command line, one number per variable; a missing number is 1.
''' </summary>
Module Program

    ''' <summary>
    ''' The one reader that Code and Main share, so Code can name the codes that Main gets back.
    ''' </summary>
    Private reader As New AmplReader

    ' A code as its number beside its text
    Private Function Code(ByVal num As Integer) As String
        ' StringFromConst gives Nothing for some codes (the tests expect it for c_Min), and &
        ' reads Nothing as empty text, so such a code prints as "n ()".
        Code = num & " (" & reader.StringFromConst(num) & ")"
    End Function

    ''' <summary>
    ''' Returns 1 when AMPL cannot be started or the model cannot be opened, after printing the
    ''' error text, and 0 after a full listing.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim stats As AmplReader.statistics
        Dim i, err, num As Integer
        Dim name As String, value, lower, upper As Double
        Dim grad() As Double, list() As Integer

        Console.Write(reader.GetAuthers())
        reader.Init()
        ' Init must come first. OpenAMPLModel runs only if StartAMPL succeeded, and the error from
        ' whichever step failed is the one printed.
        err = reader.StartAMPL()
        If err = AmplReader.errValue.e_Success Then err = reader.OpenAMPLModel()
        If err <> AmplReader.errValue.e_Success Then Console.WriteLine(reader.StringFromError(err)) : Return 1

        ' The point array is sized from n_var, so the statistics must be read after the model is
        ' open.
        reader.GetStats(stats)
        Dim point(stats.n_var - 1) As Double
        For i = 0 To stats.n_var - 1
            ' Val reads an argument it cannot parse as 0, while a missing argument gives 1; with
            ' four variables and arguments "2 3" the point is {2, 3, 1, 1}.
            If i < args.Length Then point(i) = Val(args(i)) Else point(i) = 1
        Next i
        Console.WriteLine("{0} variables, {1} constraints, {2} objectives", stats.n_var, stats.n_con, stats.n_obj)

        For i = 0 To stats.n_obj - 1
            reader.GetObjName(i, name)
            reader.GetObjSense(i, num)
            Console.Write("objective {0} {1}: sense {2}", i, name, Code(num))
            reader.GetObjShape(i, num)
            reader.GetObjConst(i, value)
            Console.WriteLine(", shape {0}, constant {1}", Code(num), value)
            err = reader.GetObjValue(i, point, value)
            ' The value is printed only when the call returned 0; otherwise the error text is
            ' printed in its place.
            Console.WriteLine("  value {0}", If(err = 0, value.ToString(), reader.StringFromError(err)))
            err = reader.GetObjGrad(i, point, grad)
            ' The gradient can hold one element more than there are variables (the tests find a
            ' trailing 0), so only the first n_var elements are printed.
            Console.WriteLine("  gradient {0}", If(err = 0, String.Join(" ", grad.Take(stats.n_var)), reader.StringFromError(err)))
        Next i

        For i = 0 To stats.n_con - 1
            reader.GetConName(i, name)
            reader.GetConType(i, num)
            Console.Write("constraint {0} {1}: type {2}", i, name, Code(num))
            reader.GetConShape(i, num)
            reader.GetConLBound(i, lower)
            reader.GetConUBound(i, upper)
            Console.WriteLine(", shape {0}, bounds {1} to {2}", Code(num), lower, upper)
            err = reader.GetConValue(i, point, value)
            Console.WriteLine("  value {0}", If(err = 0, value.ToString(), reader.StringFromError(err)))
            reader.GetConNumVarbs(i, num)
            reader.GetConVarbs(i, list)
            ' The variable list also ends in a spare 0, so it is cut to the count from
            ' GetConNumVarbs.
            Console.WriteLine("  variables {0}", String.Join(" ", list.Take(num)))
        Next i

        For i = 0 To stats.n_var - 1
            reader.GetVarbName(i, name)
            reader.GetVarbType(i, num)
            reader.GetVarbLBound(i, lower)
            reader.GetVarbUBound(i, upper)
            Console.WriteLine("variable {0} {1}: type {2}, bounds {3} to {4}", i, name, Code(num), lower, upper)
            reader.GetVarbNumOfConst(i, num)
            reader.GetVarbConst(i, list)
            Console.WriteLine("  in constraints {0}", String.Join(" ", list.Take(num)))
        Next i

        ' Cleanup deletes the AMPLMOD.* and genmodel files left by the load and sets the
        ' statistics back to zero.
        reader.Cleanup()
        Return 0
    End Function

End Module
