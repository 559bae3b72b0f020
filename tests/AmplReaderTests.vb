Option Strict Off
Option Explicit On

''' <summary>
''' AmplReader as a program uses it. examples/sample.mod in stub order: variables x, w, y, z;
''' constraints quad, curve (nonlinear), band, link; objectives cost (nonlinear), gain.
''' </summary>
Public Class AmplReaderTests
    Inherits InFolder

    <Fact>
    Public Sub StartAMPL_AsksWhereAMPLIsUntilTheSettingsName()
        ' Without settings.cfg, pressing Escape in the dialog gives e_AmplLaunch, and typing the
        ' AMPL path gives e_Success.
        Reader.Init()
        Assert.Equal(Of Integer)(errValue.e_AmplLaunch, Answering(AddressOf Reader.StartAMPL, "Where is AMPL", ""))
        Assert.Equal(Of Integer)(errValue.e_Success, Answering(AddressOf Reader.StartAMPL, "Where is AMPL", Ampl))
        ' The next Init reads settings.cfg back, so no dialog opens: Escape on one would fail.
        Dim again As New AmplReader
        again.Init()
        Assert.Equal(Of Integer)(errValue.e_Success, Answering(AddressOf again.StartAMPL, "Where is AMPL", ""))
    End Sub

    <Fact>
    Public Sub StringFromConstAndError_NameTheirCodesOnly()
        ' Only codes that have a text are named; c_Min and e_Success give Nothing rather than an
        ' empty string.
        Assert.Equal("Interval", Reader.StringFromConst(constValue.c_Interval))
        Assert.Equal("General nonlinear, not quadratic", Reader.StringFromConst(constValue.c_Gennl))
        Assert.Null(Reader.StringFromConst(constValue.c_Min))
        Assert.Equal("Error, Invalid Variable Number", Reader.StringFromError(errValue.e_InvalidVarbNum))
        Assert.Null(Reader.StringFromError(errValue.e_Success))
    End Sub

    ''' <summary>
    ''' Every query test starts here, loading sample.mod with sample.dat through the dialogs in the
    ''' test's own new folder.
    ''' </summary>
    Private Sub LoadSample()
        Assert.Equal(Of Integer)(errValue.e_Success, Load(Sample, SampleData))
    End Sub

    <Fact>
    Public Sub OpenAMPLModel_LoadsTheModelsStatistics()
        LoadSample()
        Dim s As statistics
        Reader.GetStats(s)
        ' The counts follow the sample model: nzc 10 is 3 + 2 + 3 + 2 variables over quad, curve,
        ' band and link, and nzo 5 is 2 + 3 over cost and gain. The longest row name is "curve" (5
        ' characters), and every column name is 1 character.
        Assert.Equal({4, 1, 0, 4, 2, 1, 1, 2, 0, 1, 0, 3, 1, 1, 0, 0, 10, 5, 5, 1},
                     {s.n_var, s.nbv, s.niv, s.n_con, s.n_obj, s.nlo, s.nranges, s.nlc, s.nlnc, s.nlvb, s.nlvbi,
                      s.nlvc, s.nlvci, s.nlvo, s.nlvoi, s.lnc, s.nzc, s.nzo, s.maxrownamelen, s.maxcolnamelen})
    End Sub

    <Fact>
    Public Sub OpenAMPLModel_SyntaxError_IsInternal()
        File.WriteAllText("bad.mod", "var x >= 0;" & vbLf & "minimize cost: x +;" & vbLf)
        ' A model AMPL cannot parse gives e_Internal, not a launch error.
        Assert.Equal(Of Integer)(errValue.e_Internal, Load(Path.Combine(Folder, "bad.mod")))
    End Sub

    <Fact>
    Public Sub OpenAMPLModel_NoModelChosen_FailsToLaunch()
        ' Pressing Escape in the model dialog gives e_AmplLaunch.
        Assert.Equal(Of Integer)(errValue.e_AmplLaunch, Load(""))
    End Sub

    ' The return codes added up, then what the getters give
    Private Function Objective(ByVal i As Integer) As Object()
        Dim name As String, num, bin, real, int, sense As Integer, shape As constValue, cons As Double, varbs() As Integer
        ' The tests expect the return codes to add up to 0 when every getter succeeds, so the
        ' first element checks all of the calls at once.
        Dim codes As Integer = Reader.GetObjName(i, name) + Reader.GetObjNumVarbs(i, num) + Reader.GetObjNumBinVarbs(i, bin) +
            Reader.GetObjNumRealVarbs(i, real) + Reader.GetObjNumIntVarbs(i, int) + Reader.GetObjVarbs(i, varbs) +
            Reader.GetObjShape(i, shape) + Reader.GetObjSense(i, sense) + Reader.GetObjConst(i, cons)
        ' The shape is turned to Integer so that it compares against plain numbers, as the other
        ' fields do.
        Return {codes, name, num, bin, real, int, String.Join(" ", varbs), CInt(shape), sense, cons}
    End Function

    <Fact>
    Public Sub ObjectiveQueries()
        LoadSample()
        ' cost: x^2 + 3*y + 2, minimized; gain: 2*x + z - w, maximized. The lists end in a spare 0.
        Assert.Equal(New Object() {0, "cost", 2, 0, 1, 1, "0 2 0", 12, 21, 2.0}, Objective(0))
        Assert.Equal(New Object() {0, "gain", 3, 1, 2, 0, "0 1 3 0", 9, 22, 0.0}, Objective(1))
    End Sub

    Private Function Constraint(ByVal i As Integer) As Object()
        Dim name As String, num, bin, real, int, shape, type As Integer, lower, upper As Double, varbs() As Integer
        Dim codes As Integer = Reader.GetConName(i, name) + Reader.GetConNumVarbs(i, num) + Reader.GetConNumBinVarbs(i, bin) +
            Reader.GetConNumRealVarbs(i, real) + Reader.GetConNumIntVarbs(i, int) + Reader.GetConVarbs(i, varbs) +
            Reader.GetConShape(i, shape) + Reader.GetConType(i, type) + Reader.GetConLBound(i, lower) + Reader.GetConUBound(i, upper)
        Return {codes, name, num, bin, real, int, String.Join(" ", varbs), shape, type, lower, upper}
    End Function

    <Fact>
    Public Sub ConstraintQueries()
        LoadSample()
        ' Variable-free terms move into the bounds: a = 1.5, 1 - b = -2, b = 3.
        Assert.Equal(New Object() {0, "quad", 3, 0, 2, 1, "0 1 2 0", 12, 2, Double.NegativeInfinity, 1.5}, Constraint(0))
        Assert.Equal(New Object() {0, "curve", 2, 0, 2, 0, "0 1 0", 11, 3, -2.0, Double.PositiveInfinity}, Constraint(1))
        Assert.Equal(New Object() {0, "band", 3, 1, 1, 1, "0 2 3 0", 9, 4, -1.0, 3.0}, Constraint(2))
        Assert.Equal(New Object() {0, "link", 2, 0, 2, 0, "0 1 0", 9, 5, 4.0, 4.0}, Constraint(3))
    End Sub

    <Fact>
    Public Sub FunctionsWithoutVariables_DoNotEmptyTheLaterOnes()
        ' The objective "none" and the constraint "fixed" have no variables, and index 1 is the
        ' function declared right after each. The test checks that those functions still report
        ' their own variable lists.
        File.WriteAllText("c.mod", "var x; var y;" & vbLf & "minimize none: 5;" & vbLf & "minimize o: x + 2*y;" & vbLf &
                          "s.t. fixed: 1 <= 2;" & vbLf & "s.t. k: x - y <= 4;" & vbLf)
        Assert.Equal(Of Integer)(errValue.e_Success, Load(Path.Combine(Folder, "c.mod")))
        Assert.Equal(New Object() {0, "o", 2, 0, 2, 0, "0 1 0", 9, 21, 0.0}, Objective(1))
        Assert.Equal(New Object() {0, "k", 2, 0, 2, 0, "0 1 0", 9, 2, Double.NegativeInfinity, 4.0}, Constraint(1))
    End Sub

    Private Function Variable(ByVal i As Integer) As Object()
        Dim name As String, type, num As Integer, lower, upper As Double, cons() As Integer
        Dim codes As Integer = Reader.GetVarbName(i, name) + Reader.GetVarbType(i, type) + Reader.GetVarbLBound(i, lower) +
            Reader.GetVarbUBound(i, upper) + Reader.GetVarbNumOfConst(i, num) + Reader.GetVarbConst(i, cons)
        ' The constraint list ends in a spare 0 as well, and num counts the constraints that use
        ' the variable.
        Return {codes, name, type, lower, upper, num, String.Join(" ", cons)}
    End Function

    <Fact>
    Public Sub VariableQueries()
        LoadSample()
        ' Type 6 is real, 7 integer and 8 binary. The unbounded w comes back with bounds of ±1e10,
        ' and z is used only in band (constraint 2).
        Assert.Equal(New Object() {0, "x", 6, 0.0, 10.0, 4, "0 1 2 3 0"}, Variable(0))
        Assert.Equal(New Object() {0, "w", 6, -10000000000.0, 10000000000.0, 3, "0 1 3 0"}, Variable(1))
        Assert.Equal(New Object() {0, "y", 7, 0.0, 5.0, 2, "0 2 0"}, Variable(2))
        Assert.Equal(New Object() {0, "z", 8, 0.0, 1.0, 1, "2 0"}, Variable(3))
    End Sub

    <Fact>
    Public Sub ValuesAndGradientsAtAPoint()
        LoadSample()
        ' At x = 1, w = 0, y = 2, z = 1, cost is 1 + 3·2 + 2 = 9, and its gradient is 2x = 2 in x
        ' and 3 in y, plus the trailing spare element.
        Dim point() As Double = {1, 0, 2, 1}, value As Double, grad() As Double
        Assert.Equal(Of Integer)(errValue.e_Success, Reader.GetObjValue(0, point, value))
        Assert.Equal(9.0, value)
        Assert.Equal(Of Integer)(errValue.e_Success, Reader.GetObjGrad(0, point, grad))
        Assert.Equal({2.0, 0, 3, 0, 0}, grad)
        ' curve: exp(w) - log(x + 1)
        Assert.Equal(Of Integer)(errValue.e_Success, Reader.GetConValue(1, point, value))
        ' curve is exp(0) - log(2) here, and its gradient is -1/(x + 1) = -0.5 in x and exp(w) = 1
        ' in w.
        Assert.Equal(1 - Math.Log(2), value, 12)
        Assert.Equal(Of Integer)(errValue.e_Success, Reader.GetConGrad(1, point, grad))
        Assert.Equal({-0.5, 1, 0, 0, 0}, grad)
        point(0) = -3
        ' With x = -3, log(x + 1) has no value, so both calls give e_Internal, and the gradient
        ' array is left as Nothing.
        Assert.Equal(Of Integer)(errValue.e_Internal, Reader.GetConValue(1, point, value))
        Assert.Equal(Of Integer)(errValue.e_Internal, Reader.GetConGrad(1, point, grad))
        Assert.Null(grad)
    End Sub

    <Fact>
    Public Sub Cleanup_DeletesTheStubAndEmptiesTheModel()
        LoadSample()
        ' Loading leaves three AMPLMOD.* files and genmodel in the working folder, and Cleanup
        ' must remove all of them.
        Assert.Equal(3, Directory.GetFiles(Folder, "AMPLMOD.*").Length)
        Assert.True(File.Exists("genmodel"))
        Reader.Cleanup()
        Assert.Empty(Directory.GetFiles(Folder, "AMPLMOD.*"))
        Assert.False(File.Exists("genmodel"))
        Dim s As statistics
        Reader.GetStats(s)
        Assert.Equal({0, 0, 0}, {s.n_var, s.n_con, s.n_obj})
    End Sub

    <Fact>
    Public Sub NumberOnePastTheLast_IsOutOfRange()
        LoadSample()
        Dim name As String
        ' The sample has 2 objectives, 4 constraints and 4 variables, so these are the first
        ' numbers past each range.
        Assert.Equal(Of Integer)(errValue.e_InvalidObjNum, Reader.GetObjName(2, name))
        Assert.Equal(Of Integer)(errValue.e_InvalidConNum, Reader.GetConName(4, name))
        Assert.Equal(Of Integer)(errValue.e_InvalidVarbNum, Reader.GetVarbName(4, name))
    End Sub

    ' The first with more nonlinear variables in the objective, the second in the constraints:
    ' a stands in both; e alone in the smaller block comes before c and b; d is linear and
    ' real within [0,1].
    <Theory>
    <InlineData("a^2 + b*c + d", "a*e + d")>
    <InlineData("a*e + d", "a^2 + b*c + d")>
    Public Sub VariableTypes_WhicheverNonlinearBlockComesFirst(ByVal objective As String, ByVal constraint As String)
        File.WriteAllText("m.mod", "var a; var b integer; var c; var d >= 0 <= 1; var e;" & vbLf &
                          "minimize o: " & objective & ";" & vbLf & "s.t. k: " & constraint & " <= 4;" & vbLf)
        Assert.Equal(Of Integer)(errValue.e_Success, Load(Path.Combine(Folder, "m.mod")))
        Dim names(4) As String, types(4) As Integer
        For i As Integer = 0 To 4
            ' Names and types are read in stub order, not in the order of declaration.
            Reader.GetVarbName(i, names(i))
            Reader.GetVarbType(i, types(i))
        Next i
        Assert.Equal({"a", "e", "c", "b", "d"}, names)
        ' a, e, c and d are real (6) and b is integer (7), whichever block comes first.
        Assert.Equal({6, 6, 6, 7, 6}, types)
    End Sub

End Class
