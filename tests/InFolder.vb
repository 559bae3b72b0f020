Option Strict Off
Option Explicit On

' AmplReader keeps its state in modGlobal and takes its paths from the working folder.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs each test in a new working folder, with xdotool to answer the dialogs. xdotool sends the
''' keys to the dialog's window, which loses Shift, so the files typed are copied in lower case.
''' </summary>
Public MustInherit Class InFolder
    Implements IDisposable

    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Protected ReadOnly Ampl As String = Path.Combine(Folder, "ampl.exe")
    Protected ReadOnly Sample As String = Path.Combine(Folder, "sample.mod")
    Protected ReadOnly SampleData As String = Path.Combine(Folder, "sample.dat")
    Protected ReadOnly Reader As New AmplReader
    Private ReadOnly Before As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
        File.Copy(Path.Combine(Root, "stubs", "AMPL.exe"), Ampl)
        File.Copy(Path.Combine(Root, "examples", "sample.mod"), Sample)
        File.Copy(Path.Combine(Root, "examples", "sample.dat"), SampleData)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Before
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Runs job while xdotool answers the dialogs in turn: the title replies(0) with the path
    ''' replies(1), and so on; a path "" presses Escape. Only bash acts, so ending it when job
    ''' returns ends the answers; a search is repeated, as a window that closes while xdotool
    ''' reads it ends xdotool.
    ''' </summary>
    Protected Shared Function Answering(ByVal job As Func(Of Integer), ParamArray replies() As String) As Integer
        Dim script As String = "exec >/dev/null 2>&1; "
        For i As Integer = 0 To replies.Length - 1 Step 2
            script &= "for n in {1..50}; do w=$(xdotool search --onlyvisible --sync --limit 1 --name '" & replies(i) &
                "') && break; sleep 0.2; done; sleep 0.5; xdotool " &
                If(replies(i + 1) = "", "key --window $w Escape; ", "type --window $w --delay 20 '" & replies(i + 1) & "'; xdotool key --window $w Return; ")
        Next
        Dim answers As Process = Process.Start(New ProcessStartInfo("bash", "-c """ & script & """") With {.UseShellExecute = False})
        Answering = job()
        If Not answers.HasExited Then answers.Kill()
    End Function

    ''' <summary>
    ''' Init and StartAMPL with settings.cfg naming the stand-in AMPL.exe, which asks nothing;
    ''' then OpenAMPLModel on the model and data chosen in the dialogs ("" cancels).
    ''' </summary>
    Protected Function Load(ByVal model As String, Optional ByVal data As String = "") As Integer
        File.WriteAllText("settings.cfg", """" & Ampl & """" & vbCrLf)
        Reader.Init()
        Assert.Equal(Of Integer)(errValue.e_Success, Answering(AddressOf Reader.StartAMPL, "Where is AMPL", ""))
        If model = "" Then Return Answering(AddressOf Reader.OpenAMPLModel, "Open AMPL Model File", "")
        Return Answering(AddressOf Reader.OpenAMPLModel, "Open AMPL Model File", model, "Open AMPL Data File", data)
    End Function

End Class
