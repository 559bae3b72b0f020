' Drives AMPL to turn a chosen model and data file into a binary stub, reads that stub through the
' native amplint.dll, and answers index-based queries about its variables, constraints and
' objectives. OpenModel writes a genmodel script, runs AMPL hidden and waits for it to exit;
' GetModel then parses the stub into the handle asl and fills stats. SetFuncInfo, SetVarbInfo and
' CrossRef fill the Con, Obj and Varb arrays in that order, because CrossRef counts variables by
' the types SetVarbInfo assigns. The accessors read only these arrays and stats, so they need a
' loaded model; CleanupModel releases the handle, empties the arrays and deletes the generated
' files.
Option Explicit On
Imports System.Windows.Forms
Friend Class modAmpMain
    ''' <summary>
    ''' Holds a variable's lower and upper bound after SetVarbInfo has clamped them to plus or minus
    ''' c_Plinfy.
    ''' </summary>
    Private Structure BoundStruct
        Public upr As Double
        Public lwr As Double
    End Structure
    ''' <summary>
    ''' Index range used by the classification code: lwr is exclusive and upr inclusive, so lwr =
    ''' -1, upr = 2 covers indices 0, 1 and 2, and lwr = upr covers nothing.
    ''' </summary>
    Private Structure IntBoundStruct
        Public upr As Integer
        Public lwr As Integer
    End Structure
    ''' <summary>
    ''' One index range per variable group in the stub's ordering; SetVarTypeRange fills it and
    ''' GetVarType reads it.
    ''' </summary>
    Private Structure VarTypeStruct
        Public Realnlb As IntBoundStruct
        Public Intnlb As IntBoundStruct
        Public Realnlc As IntBoundStruct
        Public Intnlc As IntBoundStruct
        Public Realnlo As IntBoundStruct
        Public Intnlo As IntBoundStruct
        Public Realla As IntBoundStruct
        Public Realol As IntBoundStruct
        Public myBinary As IntBoundStruct
        Public OtherInt As IntBoundStruct
    End Structure
    Private Structure CgradStruct
        Public varno As Integer
        Public coef As Double
    End Structure
    Private Structure OgradStruct
        Public varno As Integer
        Public coef As Double
    End Structure
    ''' <summary>
    ''' Per-variable record: conNum lists the numbers of the constraints that use the variable in
    ''' ascending order, and NumConstraints is its length; CrossRef builds both.
    ''' </summary>
    Private Structure VarbStruct
        Public name As String
        Public Bound As BoundStruct
        ''' <summary>
        ''' Set by GetVarType to c_Real, c_Bin or c_Int.
        ''' </summary>
        Public Type As Integer
        Public NumConstraints As Integer
        Public conNum() As Integer
    End Structure
    ''' <summary>
    ''' Record shared by constraints (Con) and objectives (Obj); BoundType holds the constraint type
    ''' from GetBoundType or, for objectives, the sense from GetObjType, and L_Bound and U_Bound are
    ''' filled only for constraints.
    ''' </summary>
    Private Structure FuncStruct
        Public name As String
        Public BoundType As Integer
        ''' <summary>
        ''' NumVars comes from SizeofCgrad or SizeofOgrad in GetNumVars, while varNum and the three
        ''' per-type counts come from CrossRef.
        ''' </summary>
        Public NumVars As Integer
        Public varNum() As Integer
        Public NumRealVars As Integer
        Public NumIntVars As Integer
        Public NumBinVars As Integer
        ''' <summary>
        ''' Holds c_Quad, c_Gennl or c_Lin once GetAlgShape has run.
        ''' </summary>
        Public AlgShape As Integer
        Public L_Bound As Double
        Public U_Bound As Double
    End Structure
    ''' <summary>
    ''' Index ranges that split constraints into nonlinear general, nonlinear network, linear
    ''' network and linear general blocks, and objectives into nonlinear and linear blocks, using
    ''' the same exclusive-lower convention.
    ''' </summary>
    Private Structure AlgShapeRangeStruct
        Public onl As IntBoundStruct
        Public ol As IntBoundStruct
        Public cnlgen As IntBoundStruct
        Public cnlnet As IntBoundStruct
        Public clinnet As IntBoundStruct
        Public clingen As IntBoundStruct
    End Structure
    ''' <summary>
    ''' Model counts filled by the native statistics call in GetModel; every loop bound and every
    ''' accessor range check reads them.
    ''' </summary>
    Public stats As AmplReader.statistics
    ''' <summary>
    ''' Indexed 0 to n_con - 1, 0 to n_obj - 1 and 0 to n_var - 1, matching the numbers passed to
    ''' the native calls.
    ''' </summary>
    Dim Con() As FuncStruct
    Dim Obj() As FuncStruct
    Dim Varb() As VarbStruct
    Const SettingsFileName As String = "settings.cfg"
    ''' <summary>
    ''' Handle returned by ParseFile and passed to every other native call; 0 means the stub could
    ''' not be parsed.
    ''' </summary>
    Private asl As Long

    ''' <summary>
    ''' Native entry points; ParseFile creates the handle and the rest take it, and array arguments
    ''' are read back after the call, so callers size them first.
    ''' </summary>
    Private Declare Sub statistics Lib "amplint.dll" (ByRef stats As AmplReader.statistics, ByVal asl As Long)
    Private Declare Sub GetBoundType Lib "amplint.dll" (ByRef BoundType() As Short, ByRef BoundLower() As Double, ByRef BoundUpper() As Double, ByVal asl As Long)
    Private Declare Sub GetObjType Lib "amplint.dll" (ByRef ObjType() As Short, ByVal asl As Long)
    Private Declare Function ParseFile Lib "amplint.dll" (ByVal sesName As String) As Long
    Private Declare Function SizeofOgrad Lib "amplint.dll" (ByVal RelNum As Integer, ByVal asl As Long) As Integer
    Private Declare Function SizeofCgrad Lib "amplint.dll" (ByVal RelNum As Integer, ByVal asl As Long) As Integer
    Private Declare Function GetOgrad Lib "amplint.dll" (ByRef myograd() As Integer, ByVal RelNum As Integer, ByVal asl As Long) As Integer
    Private Declare Function GetCgrad Lib "amplint.dll" (ByRef mycgrad() As Integer, ByVal RelNum As Integer, ByVal asl As Long) As Integer
    Private Declare Function GetVarBounds Lib "amplint.dll" (ByRef l_Bound() As Double, ByRef u_Bound() As Double, ByVal asl As Long) As Integer
    Public Declare Function QuadCheck Lib "amplint.dll" (ByVal RelType As Short, ByVal RelNum As Integer, ByVal asl As Long) As Integer
    Public Declare Function FuncVal Lib "amplint.dll" (ByRef ans As Double, ByVal RelType As Short, ByVal RelNum As Integer, ByRef TestPoint() As Double, ByVal asl As Long) As Short
    Public Declare Function ObjConstVal Lib "amplint.dll" (ByVal RelNum As Integer, ByVal asl As Long) As Double
    Public Declare Function GradVal Lib "amplint.dll" (ByRef ans() As Double, ByVal RelType As Short, ByVal RelNum As Integer, ByRef TestPoint() As Double, ByVal asl As Long) As Short
    Public Declare Sub MPRqp_opify Lib "amplint.dll" (ByVal asl As Long)
    Public Declare Sub Cleanup Lib "amplint.dll" Alias "cleanup" (ByVal asl As Long)

    ''' <summary>
    ''' Returns 1 on success and -1 if parsing or any stage fails. The stages run in a fixed order:
    ''' stats must be filled before the arrays can be sized, function info comes before variable
    ''' info, and both come before CrossRef links them. A failed stage stops the chain and leaves
    ''' the later arrays unfilled.
    ''' </summary>
    Public Function GetModel() As Integer
        asl = ParseFile(stubPath)
        If (asl = 0) Then
            GetModel = -1
            ErrorHandler("GetModel", -1)
        Else
            Dim Res As Integer
            ' Starts from a fresh value so no counts from an earlier model survive before
            ' statistics fills it.
            stats = New AmplReader.statistics
            statistics(stats, asl)
            Res = SetFuncInfo()
            If (Res < 0) Then
                GetModel = -1
            Else
                Res = SetVarbInfo()
                If (Res < 0) Then
                    GetModel = -1
                Else
                    CrossRef()
                    GetModel = 1
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads the AMPL .row file, which lists constraint names and then objective names one per
    ''' line, so the first n_con lines go to Con and the next n_obj go to Obj. Con and Obj must
    ''' already be sized. Returns -1 without reading when the file is missing, else 1.
    ''' </summary>
    Private Function ReadFuncName() As Integer
        Dim rowpath, Item As String
        Dim j, rownum As Integer
        rowpath = stubPath & ".row"
        rownum = FreeFile()
        Item = Dir(rowpath)
        If (Item = "") Then ReadFuncName = -1 : ErrorHandler("ReadFuncName", -1) : Exit Function
        FileOpen(rownum, rowpath, OpenMode.Input)
        For j = 0 To stats.n_con - 1
            Con(j).name = LineInput(rownum)
        Next j
        For j = 0 To stats.n_obj - 1
            Obj(j).name = LineInput(rownum)
        Next j
        FileClose(rownum)
        ReadFuncName = 1
    End Function
    ''' <summary>
    ''' Works like ReadFuncName for variables: the .col file gives one name per line in index order,
    ''' read into Varb, which SetVarbInfo has already sized.
    ''' </summary>
    Private Function ReadVarName() As Integer
        Dim colpath, Item As String
        Dim j, colnum As Integer
        colpath = stubPath & ".col"
        colnum = FreeFile()
        Item = Dir(colpath)
        If (Item = "") Then ReadVarName = -1 : ErrorHandler("ReadVarName", 1) : Exit Function
        FileOpen(colnum, colpath, OpenMode.Input)
        For j = 0 To stats.n_var - 1
            Varb(j).name = LineInput(colnum)
        Next j
        FileClose(colnum)
        ReadVarName = 1
    End Function
    ''' <summary>
    ''' Writes the AMPL script that OpenModel runs after the model and data. auxfiles cr makes AMPL
    ''' also write the .row and .col name files read later, and the write command with the b prefix
    ''' writes the binary stub at stubPath. The file is opened for appending, so CleanupModel
    ''' deletes it before the next model.
    ''' </summary>
    Private Sub CreateGenmodel()
        Dim Cmd As String, genum As Integer
        genum = FreeFile()
        FileOpen(genum, MyPath & "\genmodel", OpenMode.Append)
        PrintLine(genum, "option auxfiles cr;")
        PrintLine(genum, "option nl_permute 7;")
        Cmd = "write 'b" & stubPath & "';"
        PrintLine(genum, Cmd)
        PrintLine(genum, "quit")
        FileClose(genum)
    End Sub
    ''' <summary>
    ''' Asks for the model file and an optional data file, runs AMPL on them with the genmodel
    ''' script, waits for AMPL to exit and then loads the stub. Returns e_AmplLaunch when no model
    ''' is chosen or AMPL cannot be started, e_Internal when loading fails, and otherwise e_Success
    ''' after setting ModelLoaded.
    ''' </summary>
    Public Function OpenModel() As Integer
        Dim Cmd As String, pid As Integer
        ModelPath = getFilePath(0)
        If (ModelPath = "") Then OpenModel = AmplReader.errValue.e_AmplLaunch : Exit Function
        ' No data file chosen runs the model without one.
        DataPath = getFilePath(1)
        CreateGenmodel()
        ' Builds a command such as "AMPL" "m.mod" "m.dat" "...\genmodel"; each path is quoted so
        ' spaces survive, and the script comes last so it runs after the model and data are read.
        Cmd = """" & AMPLPath & """ """ & ModelPath & """ "
        If (DataPath <> "") Then Cmd = Cmd & """" & DataPath & """ "
        Cmd = Cmd & """" & MyPath & "\genmodel"""
        Try
            pid = Shell(Cmd, AppWinStyle.Hide)
        Catch
            OpenModel = AmplReader.errValue.e_AmplLaunch : Exit Function
        End Try
        ' Shell returns without waiting, so the stub is read only after IsRunning reports the
        ' process gone, polling every 50 ms.
        Do While IsRunning(pid)
            System.Threading.Thread.Sleep(50)
        Loop
        If (GetModel() = -1) Then OpenModel = AmplReader.errValue.e_Internal : Exit Function
        ModelLoaded = True
        OpenModel = AmplReader.errValue.e_Success
    End Function
    ''' <summary>
    ''' Writes a second script like genmodel with var_bounds 2 added and the same stub path; like
    ''' genmodel it is appended to and is deleted by CleanupModel.
    ''' </summary>
    Public Sub CreateTightMod()
        Dim Cmd As String
        Dim tigmod As Integer
        tigmod = FreeFile()
        FileOpen(tigmod, MyPath & "\tightmod", OpenMode.Append)
        PrintLine(tigmod, "option var_bounds 2;")
        PrintLine(tigmod, "option auxfiles cr;")
        PrintLine(tigmod, "option nl_permute 7;")
        Cmd = "write 'b" & stubPath & "';"
        PrintLine(tigmod, Cmd)
        PrintLine(tigmod, "quit")
        FileClose(tigmod)
    End Sub
    ''' <summary>
    ''' Fills grad with the variable numbers of constraint fnum and returns the count from GetCgrad;
    ''' ReDim with upper bound lengrad gives lengrad + 1 slots, one more than the reported size.
    ''' </summary>
    Public Function myGetCgrad(ByVal fnum As Integer, ByRef grad() As Integer) As Integer
        Dim lengrad As Integer
        lengrad = SizeofCgrad(fnum, asl)
        ReDim grad(lengrad)
        myGetCgrad = GetCgrad(grad, fnum, asl)
    End Function
    ''' <summary>
    ''' Objective counterpart of myGetCgrad, using SizeofOgrad and GetOgrad.
    ''' </summary>
    Public Function myGetOgrad(ByVal fnum As Integer, ByRef grad() As Integer) As Integer
        Dim lengrad As Integer
        lengrad = SizeofOgrad(fnum, asl)
        ReDim grad(lengrad)
        myGetOgrad = GetOgrad(grad, fnum, asl)
    End Function
    ''' <summary>
    ''' Computes each variable group's index range from the stats counts, with lwr exclusive and upr
    ''' inclusive. Worked example for the first branch with n_var = 10, nlvb = 2, nlvbi = 0, nlvc =
    ''' 4, nlvci = 1, nlvo = 6, nlvoi = 0, nbv = 2, niv = 1: Realnlb covers 0-1, Realnlc 2, Intnlc
    ''' 3, Realnlo 4-5, Intnlo nothing, Realol 6, myBinary 7-8 and OtherInt 9.
    ''' </summary>
    Private Sub SetVarTypeRange(ByRef vt As VarTypeStruct)
        If (stats.nlvo > stats.nlvc) Then         'the first nlc number of linear type vars are included in nlc bin var
            vt.Realnlb.lwr = -1
            vt.Realnlb.upr = stats.nlvb - stats.nlvbi - 1
            vt.Realnlc.lwr = stats.nlvb - 1
            vt.Realnlc.upr = stats.nlvc - stats.nlvci - 1
            vt.Realnlo.lwr = stats.nlvc - 1
            vt.Realnlo.upr = stats.nlvo - stats.nlvoi - 1
            vt.Realol.lwr = stats.nlvo - 1
            vt.Realol.upr = stats.n_var - stats.niv - stats.nbv - 1

            vt.Intnlb.lwr = stats.nlvb - stats.nlvbi - 1
            vt.Intnlb.upr = stats.nlvb - 1

            vt.Intnlc.lwr = stats.nlvc - stats.nlvci - 1
            vt.Intnlc.upr = stats.nlvc - 1

            vt.Intnlo.lwr = stats.nlvo - stats.nlvoi - 1
            vt.Intnlo.upr = stats.nlvo - 1

            vt.myBinary.lwr = stats.n_var - stats.niv - stats.nbv - 1
            vt.myBinary.upr = stats.n_var - stats.niv - 1

            vt.OtherInt.lwr = stats.n_var - stats.niv - 1
            vt.OtherInt.upr = stats.n_var - 1
        Else
            vt.Realnlb.lwr = -1
            vt.Realnlb.upr = stats.nlvb - stats.nlvbi - 1
            vt.Realnlc.lwr = stats.nlvo - 1
            vt.Realnlc.upr = stats.nlvc - stats.nlvci - 1
            vt.Realnlo.lwr = stats.nlvb - 1
            vt.Realnlo.upr = stats.nlvo - stats.nlvoi - 1
            vt.Realol.lwr = stats.nlvc - 1
            vt.Realol.upr = stats.n_var - stats.niv - stats.nbv - 1

            vt.Intnlb.lwr = stats.nlvb - stats.nlvbi - 1
            vt.Intnlb.upr = stats.nlvb - 1

            vt.Intnlc.lwr = stats.nlvc - stats.nlvci - 1
            vt.Intnlc.upr = stats.nlvc - 1

            vt.Intnlo.lwr = stats.nlvo - stats.nlvoi - 1
            vt.Intnlo.upr = stats.nlvo - 1

            vt.myBinary.lwr = stats.n_var - stats.niv - stats.nbv - 1
            vt.myBinary.upr = stats.n_var - stats.niv - 1

            vt.OtherInt.lwr = stats.n_var - stats.niv - 1
            vt.OtherInt.upr = stats.n_var - 1
        End If
    End Sub
    ''' <summary>
    ''' Assigns each variable a type from its index and, failing that, from its bounds, so
    ''' SetVarbInfo must fill the bounds before calling it.
    ''' </summary>
    Private Sub GetVarType()
        Dim i As Integer
        Dim vt As VarTypeStruct
        SetVarTypeRange(vt)
        For i = 0 To stats.n_var - 1
            ' Real ranges are tested first, so a real variable bounded [0,1] stays c_Real. The
            ' integer ranges are never tested: any index outside the real and binary ranges falls
            ' through to c_Int, unless its bounds are exactly [0,1], which makes it c_Bin.
            If (vt.Realnlb.lwr < i And i <= vt.Realnlb.upr) Or (vt.Realnlo.lwr < i And i <= vt.Realnlo.upr) Or (vt.Realnlc.lwr < i And i <= vt.Realnlc.upr) Or (vt.Realol.lwr < i And i <= vt.Realol.upr) Then
                Varb(i).Type = AmplReader.constValue.c_Real
            ElseIf (vt.myBinary.lwr < i And i <= vt.myBinary.upr) Then
                Varb(i).Type = AmplReader.constValue.c_Bin
            ElseIf (Varb(i).Bound.lwr = 0 And Varb(i).Bound.upr = 1) Then
                Varb(i).Type = AmplReader.constValue.c_Bin
            Else
                Varb(i).Type = AmplReader.constValue.c_Int
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Splits constraints into four consecutive blocks and objectives into two. Example: nlc = 5,
    ''' nlnc = 2, lnc = 1, n_con = 8 gives cnlgen 0-2, cnlnet 3-4, clinnet 5 and clingen 6-7; nlo =
    ''' 1, n_obj = 2 gives onl 0 and ol 1.
    ''' </summary>
    Private Sub SetAlgShapeRange(ByRef AlgShapeRange As AlgShapeRangeStruct)
        With AlgShapeRange
            .cnlgen.lwr = -1
            .cnlgen.upr = stats.nlc - stats.nlnc - 1
            .cnlnet.lwr = stats.nlc - stats.nlnc - 1
            .cnlnet.upr = stats.nlc - 1
            .clinnet.lwr = stats.nlc - 1
            .clinnet.upr = stats.nlc + stats.lnc - 1
            .clingen.lwr = stats.nlc + stats.lnc - 1
            .clingen.upr = stats.n_con - 1
            .onl.lwr = -1
            .onl.upr = stats.nlo - 1
            .ol.lwr = stats.nlo - 1
            .ol.upr = stats.n_obj - 1
        End With
    End Sub
    ''' <summary>
    ''' Sets AlgShape for every constraint and objective, then calls MPRqp_opify once, after all
    ''' QuadCheck calls are done.
    ''' </summary>
    Private Sub GetAlgShape()
        Dim AlgShapeRange As AlgShapeRangeStruct
        Dim i As Integer
        SetAlgShapeRange(AlgShapeRange)
        With AlgShapeRange
            For i = 0 To stats.n_con - 1
                ' Only the first nlc constraints and the first nlo objectives reach QuadCheck;
                ' QuadCheck decides between c_Quad and c_Gennl, and every other function gets c_Lin.
                If (.cnlgen.lwr < i And i <= .cnlgen.upr) Or (.cnlnet.lwr < i And i <= .cnlnet.upr) Then
                    ' This value is only a placeholder; the QuadCheck result always overwrites it.
                    Con(i).AlgShape = AmplReader.constValue.c_QGennl
                    If (QuadCheck(AmplReader.constValue.c_Const, i, asl) > 0) Then Con(i).AlgShape = AmplReader.constValue.c_Quad Else Con(i).AlgShape = AmplReader.constValue.c_Gennl
                Else
                    Con(i).AlgShape = AmplReader.constValue.c_Lin
                End If
            Next i
            For i = 0 To stats.n_obj - 1
                If (.onl.lwr < i And i <= .onl.upr) Then
                    Obj(i).AlgShape = AmplReader.constValue.c_QGennl
                    If (QuadCheck(AmplReader.constValue.c_Obj, i, asl) > 0) Then Obj(i).AlgShape = AmplReader.constValue.c_Quad Else Obj(i).AlgShape = AmplReader.constValue.c_Gennl
                Else
                    Obj(i).AlgShape = AmplReader.constValue.c_Lin
                End If
            Next i
        End With
        MPRqp_opify(asl)
    End Sub
    ''' <summary>
    ''' NumVars for each function is the size reported by the native gradient-size calls, not a
    ''' count made here.
    ''' </summary>
    Private Sub GetNumVars()
        Dim i As Integer
        For i = 0 To stats.n_con - 1
            Con(i).NumVars = SizeofCgrad(i, asl)
        Next i
        For i = 0 To stats.n_obj - 1
            Obj(i).NumVars = SizeofOgrad(i, asl)
        Next i
    End Sub
    ''' <summary>
    ''' Sizes Con and Obj, copies constraint types and bounds and objective senses from the native
    ''' library, reads names, then sets shapes and variable counts. Returns -1 when the .row file is
    ''' missing; on success the result keeps its default 0, which GetModel accepts because it
    ''' rejects only negative values.
    ''' </summary>
    Private Function SetFuncInfo() As Integer
        Dim i, stat As Integer
        Dim lwr(), upr() As Double
        Dim BoundType() As Short
        If (stats.n_obj > 0) Then ReDim Obj(stats.n_obj - 1)
        If (stats.n_con > 0) Then ReDim Con(stats.n_con - 1) : ReDim BoundType(stats.n_con - 1) : ReDim lwr(stats.n_con - 1) : ReDim upr(stats.n_con - 1)

        GetBoundType(BoundType, lwr, upr, asl)
        For i = 0 To stats.n_con - 1
            Con(i).BoundType = BoundType(i)
            Con(i).L_Bound = lwr(i)
            Con(i).U_Bound = upr(i)
        Next i
        Erase BoundType : Erase lwr : Erase upr

        ' BoundType, erased above, is reused here, sized to n_obj for the objective senses.
        If (stats.n_obj > 0) Then ReDim BoundType(stats.n_obj - 1) : GetObjType(BoundType, asl)
        For i = 0 To stats.n_obj - 1
            Obj(i).BoundType = BoundType(i)
        Next i
        Erase BoundType
        stat = ReadFuncName()
        If (stat < 0) Then SetFuncInfo = -1 : Exit Function
        GetAlgShape()
        GetNumVars()
    End Function
    ''' <summary>
    ''' Sizes Varb, copies clamped bounds, reads names and then types; GetVarType runs last because
    ''' it reads the bounds. Returns -1 when the .col file is missing, otherwise its default 0.
    ''' </summary>
    Private Function SetVarbInfo() As Integer
        ReDim Varb(stats.n_var - 1)

        Dim i As Integer
        ' Each array gets n_var + 1 slots because VB takes n_var as the upper bound; only 0 to
        ' n_var - 1 are read.
        Dim lwr(stats.n_var), upr(stats.n_var) As Double, stat As Integer

        stat = GetVarBounds(lwr, upr, asl)
        For i = 0 To stats.n_var - 1
            ' Infinite or very large bounds are clamped to plus or minus c_Plinfy, so callers never
            ' see values beyond that magnitude.
            If (upr(i) >= AmplReader.c_Plinfy) Then Varb(i).Bound.upr = AmplReader.c_Plinfy Else Varb(i).Bound.upr = upr(i)
            If (lwr(i) <= -AmplReader.c_Plinfy) Then Varb(i).Bound.lwr = -AmplReader.c_Plinfy Else Varb(i).Bound.lwr = lwr(i)
        Next i
        Erase upr
        Erase lwr
        stat = ReadVarName()
        If (stat < 0) Then SetVarbInfo = -1 : Exit Function
        GetVarType()
    End Function
    ''' <summary>
    ''' Passes objNum straight to the native call; ObjConst does the range check before calling it.
    ''' </summary>
    Public Function GetObjConstVal(ByVal objNum As Integer) As Double
        GetObjConstVal = ObjConstVal(objNum, asl)
    End Function
    Public Sub ErrorHandler(ByRef FuncName As Object, ByRef errno As Integer)
        Select Case FuncName
            Case "GetModel"
                If (errno = -1) Then
                End If
            Case "ReadFuncName"
            Case "ReadVarName"
        End Select
    End Sub
    Private Sub CrossRef()
        'This function builds the array listing which variables
        'are in which functions and which constraints each variable
        'is in
        Dim j, num, vnum, i As Integer
        Dim vn() As Integer
        ' All counts are zeroed first because the loops below only increment them.
        For i = 0 To stats.n_var - 1
            Varb(i).NumConstraints = 0
        Next i
        For i = 0 To stats.n_con - 1
            Con(i).NumBinVars = 0 : Con(i).NumIntVars = 0 : Con(i).NumRealVars = 0
        Next i
        For i = 0 To stats.n_obj - 1
            Obj(i).NumBinVars = 0 : Obj(i).NumIntVars = 0 : Obj(i).NumRealVars = 0
        Next i
        ' Each variable's conNum grows by one slot per constraint that uses it, and constraints
        ' are visited in order, so the list stays ascending. Example: a variable used by
        ' constraints 0 and 2 ends with NumConstraints = 2 and conNum = {0, 2}.
        For i = 0 To stats.n_con - 1
            num = myGetCgrad(i, vn)
            ' A constraint with no entries is skipped: it keeps the zero counts set above and gets
            ' no varNum array.
            If num <= 0 Then Continue For 'neccessary to avoid errors when using getobjnames
            ReDim Con(i).varNum(num - 1)
            For j = 0 To num - 1
                vnum = vn(j)
                Con(i).varNum(j) = vnum
                Varb(vnum).NumConstraints = Varb(vnum).NumConstraints + 1
                ReDim Preserve Varb(vnum).conNum(Varb(vnum).NumConstraints - 1)
                Varb(vnum).conNum(Varb(vnum).NumConstraints - 1) = i
                ' Types come from GetVarType, so SetVarbInfo must run before CrossRef.
                Select Case Varb(vnum).Type
                    Case AmplReader.constValue.c_Bin
                        Con(i).NumBinVars = Con(i).NumBinVars + 1
                    Case AmplReader.constValue.c_Int
                        Con(i).NumIntVars = Con(i).NumIntVars + 1
                    Case AmplReader.constValue.c_Real
                        Con(i).NumRealVars = Con(i).NumRealVars + 1
                    Case Else
                        'nothing
                End Select
            Next j
        Next i
        Dim vn1() As Integer
        ' Objectives get the same varNum list and type counts but add nothing to a variable's
        ' NumConstraints or conNum.
        For i = 0 To stats.n_obj - 1
            num = myGetOgrad(i, vn1)
            If (num <= 0) Then Continue For
            ReDim Obj(i).varNum(num - 1)
            For j = 0 To num - 1
                vnum = vn1(j)
                Obj(i).varNum(j) = vnum
                Select Case Varb(vnum).Type
                    Case AmplReader.constValue.c_Bin
                        Obj(i).NumBinVars = Obj(i).NumBinVars + 1
                    Case AmplReader.constValue.c_Int
                        Obj(i).NumIntVars = Obj(i).NumIntVars + 1
                    Case AmplReader.constValue.c_Real
                        Obj(i).NumRealVars = Obj(i).NumRealVars + 1
                    Case Else
                        'nothing
                End Select
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Releases the native handle, empties the model arrays and counts, and deletes the stub files
    ''' and both scripts so the next model starts from scratch.
    ''' </summary>
    Public Sub CleanupModel()
        Cleanup(asl)
        Erase Varb
        Erase Obj
        Erase Con
        ' Zeroed counts make every accessor reject any index, since each checks its index against
        ' n_var, n_con or n_obj.
        ResetStats()
        ' The wildcard removes every file sharing the stub name, such as the .nl, .row and .col
        ' files AMPL wrote.
        If (Dir(stubPath & ".*") <> "") Then Kill(stubPath & ".*")
        ' The scripts are opened for appending, so a leftover file would hold the old commands
        ' ahead of the new ones on the next run.
        If (Dir(MyPath & "\genmodel") <> "") Then Kill(MyPath & "\genmodel")
        If (Dir(MyPath & "\tightmod") <> "") Then Kill(MyPath & "\tightmod")
    End Sub
    ''' <summary>
    ''' Called by CleanupModel; the nlvb to nlvoi counts zeroed here are the ones SetVarTypeRange
    ''' reads.
    ''' </summary>
    Public Sub ResetStats()
        stats.n_var = 0         'number of variables
        stats.nbv = 0           'number of binary variables
        stats.niv = 0           'number of integer variables
        stats.n_con = 0         'number of constraints
        stats.n_obj = 0         'number of objectives
        stats.nlo = 0           'number of nonlinear objectives
        stats.nranges = 0
        stats.nlc = 0           'number of nonlinear constraints
        stats.nlnc = 0          'number of nonlinear network constraints
        stats.nlvb = 0
        stats.nlvbi = 0
        stats.nlvc = 0
        stats.nlvci = 0
        stats.nlvo = 0
        stats.nlvoi = 0
        stats.lnc = 0           'number of linear network constraints
        stats.nzc = 0           'number of nonzeroes in the constraints jacobian
        stats.nzo = 0           'number of nonzeroes in the gradient of the obs
    End Sub
    ''' <summary>
    ''' Evaluates function RelNum of kind RelType at TestPoint into ans. A non-negative status from
    ''' FuncVal sets ans to 0 and returns e_Internal; a negative status keeps ans and returns the
    ''' default 0.
    ''' </summary>
    Public Function FuncValue(ByVal RelType As Short, ByVal RelNum As Integer, ByRef TestPoint() As Double, ByRef ans As Double) As Integer
        Dim val As Integer
        val = FuncVal(ans, RelType, RelNum, TestPoint, asl)
        If val >= 0 Then ans = 0 : FuncValue = AmplReader.errValue.e_Internal
    End Function
    ''' <summary>
    ''' ans is resized to n_var + 1 slots before GradVal fills it, and the native status is returned
    ''' unchanged.
    ''' </summary>
    Public Function GradValue(ByRef ans() As Double, ByVal RelType As Short, ByVal RelNum As Integer, ByRef TestPoint() As Double) As Short
        ReDim ans(stats.n_var)
        GradValue = GradVal(ans, RelType, RelNum, TestPoint, asl)
    End Function
    Public Function ObjName(ByVal objNum As Integer, ByRef name As String) As Integer
        name = Obj(objNum).name
        ObjName = 0
    End Function
    Public Function ObjNumVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        ' The accessors return 0 on success.
        If objNum >= stats.n_obj Or objNum < 0 Then num = 0 : ObjNumVarbs = AmplReader.errValue.e_InvalidObjNum : Exit Function
        num = Obj(objNum).NumVars
        ObjNumVarbs = 0
    End Function
    ''' <summary>
    ''' On an invalid index this and the next two objective counters leave num unchanged, while
    ''' ObjNumVarbs and the constraint counters set it to 0.
    ''' </summary>
    Public Function ObjNumBinVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then ObjNumBinVarbs = AmplReader.errValue.e_InvalidObjNum : Exit Function
        num = Obj(objNum).NumBinVars
        ObjNumBinVarbs = 0
    End Function
    Public Function ObjNumRealVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then ObjNumRealVarbs = AmplReader.errValue.e_InvalidObjNum : Exit Function
        num = Obj(objNum).NumRealVars
        ObjNumRealVarbs = 0
    End Function
    Public Function ObjNumIntVarbs(ByVal objNum As Integer, ByRef num As Integer) As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then ObjNumIntVarbs = AmplReader.errValue.e_InvalidObjNum : Exit Function
        num = Obj(objNum).NumIntVars
        ObjNumIntVarbs = 0
    End Function
    ''' <summary>
    ''' Copies the objective's variable numbers into Varb, whose upper bound equals NumVars, so one
    ''' trailing slot stays 0. Example: NumVars = 3 gives slots 0 to 3 with entries in 0 to 2. The
    ''' parameter hides the class field of the same name.
    ''' </summary>
    Public Function ObjVarbs(ByRef Varb() As Integer, ByVal objNum As Integer) As Integer
        Dim i As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then ObjVarbs = AmplReader.errValue.e_InvalidObjNum : Exit Function
        ReDim Varb(Obj(objNum).NumVars)
        For i = 0 To Obj(objNum).NumVars - 1
            Varb(i) = Obj(objNum).varNum(i)
        Next i
        ObjVarbs = 0
    End Function
    Public Function ObjShape(ByVal objNum As Integer, ByRef shape As AmplReader.constValue) As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then 'out of range
            ' When the index is out of range, shape, type and constraint-bound outputs are set to
            ' c_NA rather than left unchanged.
            shape = AmplReader.constValue.c_NA
            ObjShape = AmplReader.errValue.e_InvalidObjNum
            Exit Function
        End If
        shape = CType(Obj(objNum).AlgShape, AmplReader.constValue)
        ObjShape = 0
    End Function
    ''' <summary>
    ''' sense is the value GetObjType gave for this objective.
    ''' </summary>
    Public Function ObjSense(ByVal objNum As Integer, ByRef sense As Integer) As Integer
        If objNum >= stats.n_obj Or objNum < 0 Then ObjSense = AmplReader.errValue.e_InvalidObjNum : Exit Function
        sense = Obj(objNum).BoundType
        ObjSense = 0
    End Function
    Public Function ObjConst(ByVal objNum As Integer, ByRef x As Double) As Integer 'return constant for obj.
        If objNum >= stats.n_obj Or objNum < 0 Then x = 0 : ObjConst = AmplReader.errValue.e_InvalidObjNum : Exit Function
        x = GetObjConstVal(objNum)
        ObjConst = 0
    End Function
    Public Function ConName(ByVal conNum As Integer, ByRef name As String) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then name = "" : ConName = AmplReader.errValue.e_InvalidConNum : Exit Function
        name = Con(conNum).name
        ConName = 0
    End Function
    Public Function ConNumVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then num = 0 : ConNumVarbs = AmplReader.errValue.e_InvalidConNum : Exit Function
        num = Con(conNum).NumVars
        ConNumVarbs = 0
    End Function
    Public Function ConNumBinVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then num = 0 : ConNumBinVarbs = AmplReader.errValue.e_InvalidConNum : Exit Function
        num = Con(conNum).NumBinVars
        ConNumBinVarbs = 0
    End Function
    Public Function ConNumRealVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then num = 0 : ConNumRealVarbs = AmplReader.errValue.e_InvalidConNum : Exit Function
        num = Con(conNum).NumRealVars
        ConNumRealVarbs = 0
    End Function
    Public Function ConNumIntVarbs(ByVal conNum As Integer, ByRef num As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then num = 0 : ConNumIntVarbs = AmplReader.errValue.e_InvalidConNum : Exit Function
        num = Con(conNum).NumIntVars
        ConNumIntVarbs = 0
    End Function
    ''' <summary>
    ''' Uses the same layout as ObjVarbs: one slot more than NumVars, with the last slot left at 0.
    ''' </summary>
    Public Function ConVarbs(ByRef Varb() As Integer, ByVal conNum As Integer) As Integer
        Dim i As Integer
        If conNum >= stats.n_con Or conNum < 0 Then ConVarbs = AmplReader.errValue.e_InvalidConNum : Exit Function
        ReDim Varb(Con(conNum).NumVars)
        For i = 0 To Con(conNum).NumVars - 1
            Varb(i) = Con(conNum).varNum(i)
        Next i
        ConVarbs = 0
    End Function
    Public Function ConShape(ByVal conNum As Integer, ByRef shape As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then shape = AmplReader.constValue.c_NA : ConShape = AmplReader.errValue.e_InvalidConNum : Exit Function
        shape = Con(conNum).AlgShape
        ConShape = 0
    End Function
    ''' <summary>
    ''' type is the constraint type that GetBoundType gave.
    ''' </summary>
    Public Function ConType(ByVal conNum As Integer, ByRef type As Integer) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then type = AmplReader.constValue.c_NA : ConType = AmplReader.errValue.e_InvalidConNum : Exit Function
        type = Con(conNum).BoundType
        ConType = 0
    End Function
    ''' <summary>
    ''' On an invalid index bound receives c_NA converted to Double.
    ''' </summary>
    Public Function ConLBound(ByVal conNum As Integer, ByRef bound As Double) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then bound = AmplReader.constValue.c_NA : ConLBound = AmplReader.errValue.e_InvalidConNum : Exit Function
        bound = Con(conNum).L_Bound
        ConLBound = 0
    End Function
    Public Function ConUBound(ByVal conNum As Integer, ByRef bound As Double) As Integer
        If conNum >= stats.n_con Or conNum < 0 Then bound = AmplReader.constValue.c_NA : ConUBound = AmplReader.errValue.e_InvalidConNum : Exit Function
        bound = Con(conNum).U_Bound
        ConUBound = 0
    End Function
    Public Function VarbName(ByVal varNum As Integer, ByRef name As String) As Integer
        If varNum >= stats.n_var Or varNum < 0 Then name = "" : VarbName = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        name = Varb(varNum).name
        VarbName = 0
    End Function
    Public Function VarbType(ByVal varNum As Integer, ByRef type As Integer) As Integer
        If varNum >= stats.n_var Or varNum < 0 Then type = AmplReader.constValue.c_NA : VarbType = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        type = Varb(varNum).Type
        VarbType = 0
    End Function
    ''' <summary>
    ''' On an invalid index bound is set to 0, not c_NA as in ConLBound.
    ''' </summary>
    Public Function VarbLBound(ByVal varNum As Integer, ByRef bound As Double) As Integer
        If varNum >= stats.n_var Or varNum < 0 Then bound = 0 : VarbLBound = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        bound = Varb(varNum).Bound.lwr
        VarbLBound = 0
    End Function
    Public Function VarbUBound(ByVal varNum As Integer, ByRef bound As Double) As Integer
        If varNum >= stats.n_var Or varNum < 0 Then bound = 0 : VarbUBound = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        bound = Varb(varNum).Bound.upr
        VarbUBound = 0
    End Function
    Public Function VarbNumOfConst(ByVal varNum As Integer, ByRef num As Integer) As Integer
        If varNum >= stats.n_var Or varNum < 0 Then num = 0 : VarbNumOfConst = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        num = Varb(varNum).NumConstraints
        VarbNumOfConst = 0
    End Function
    ''' <summary>
    ''' Returns the constraint numbers built by CrossRef in ascending order, in an array with one
    ''' slot more than NumConstraints.
    ''' </summary>
    Public Function VarbConst(ByRef Cons() As Integer, ByVal varNum As Integer) As Integer
        Dim i As Integer
        If varNum >= stats.n_var Or varNum < 0 Then VarbConst = AmplReader.errValue.e_InvalidVarbNum : Exit Function
        ReDim Cons(Varb(varNum).NumConstraints)
        For i = 0 To Varb(varNum).NumConstraints - 1
            Cons(i) = Varb(varNum).conNum(i)
        Next i
        VarbConst = 0
    End Function
    Public Function GetStarted() As Integer
        ' Init has read AMPLPath from the settings file; the dialog asks only when it names no file.
        If (AMPLPath = "") OrElse (Dir(AMPLPath) = "") Then
            AMPLPath = getFilePath(2)
            If (AMPLPath = "") Then GetStarted = AmplReader.errValue.e_AmplLaunch : Exit Function
            ' Saves the chosen path so later runs find it without asking.
            CreateSettingsFile()
        End If
        GetStarted = AmplReader.errValue.e_Success
    End Function
    ''' <summary>
    ''' Shows a file dialog titled and filtered by type and returns the chosen path, or an empty
    ''' string when the dialog is cancelled, which callers treat as no choice; any other type shows
    ''' the dialog without a title or filter.
    ''' </summary>
    Public Function getFilePath(ByVal type As Short) As String     'type: 0: model file; 1: data file; 2: AMPL.exe
        Dim opendialog As New OpenFileDialog
        Select Case type
            Case 0
                opendialog.Title = "Open AMPL Model File"
                opendialog.Filter = "Model File (*.mod)|*.mod|All Files (*.*)|*.*"
            Case 1
                opendialog.Title = "Open AMPL Data File"
                opendialog.Filter = "Data File (*.dat)|*.dat|All Files (*.*)|*.*"
            Case 2
                opendialog.Title = "Where is AMPL.exe?"
                opendialog.Filter = "AMPL.exe (*.exe)|*.exe"
        End Select
        opendialog.FilterIndex = 0
        opendialog.ShowDialog()
        getFilePath = opendialog.FileName
        opendialog.Dispose()
    End Function
    ''' <summary>
    ''' Appends AMPLPath as a quoted line to the settings file, clearing the hidden attribute before
    ''' writing and setting it again afterwards; each call adds a line, and ReadSettingsFile keeps
    ''' the last one.
    ''' </summary>
    Public Sub CreateSettingsFile()
        Dim stfile As Short = FreeFile()        'create settings file
        Dim stpath As String = MyPath & "\" & SettingsFileName
        If (Dir(stpath) <> "") Then SetAttr(stpath, 0)                    'change to normal file attribute
        FileOpen(stfile, stpath, OpenMode.Append)
        WriteLine(stfile, AMPLPath)
        FileClose(stfile)
        SetAttr(stpath, FileAttribute.Hidden)       'change to hidden file attribute
    End Sub
    ''' <summary>
    ''' Reads every value in the settings file into AMPLPath in turn, so the last one written wins;
    ''' a missing file leaves AMPLPath empty, which makes GetStarted ask for it.
    ''' </summary>
    Public Sub ReadSettingsFile()
        Dim stpath As String = MyPath & "\" & SettingsFileName, stfile As Short = FreeFile()
        If (Dir(stpath) = "") Then AMPLPath = "" : Exit Sub
        FileOpen(stfile, stpath, OpenMode.Input)
        'line 1 is the path to AMPL
        While Not EOF(stfile)
            Input(stfile, AMPLPath)
        End While
        FileClose(stfile)
    End Sub
End Class
