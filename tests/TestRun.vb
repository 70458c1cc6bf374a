<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's start (Program.WallMake, the code Sub Main runs) on a temporary copy of a
''' host file, with the shipped settings changed by "Name=Value" entries, and answers the dialogs
''' it shows.
''' </summary>
Public Class TestRun
    Implements IDisposable

    ''' <summary>The header the host writes before the selection.</summary>
    Public Const Header As String = "hq" & vbLf & "hs 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100 100" & vbLf &
        "hcw 2 2.5 3 4 5 6 7 8 9 10" & vbLf & "hch 2 2.5 3 4 5 6 7 8 9 10" & vbLf & "lg0" & vbLf & "ly0" & vbLf & "lc1" & vbLf & "cn3" & vbLf & "#" & vbLf
    ''' <summary>The four centre lines of a 6000 x 4000 plan.</summary>
    Public Const Rectangle As String = " 0 0 6000 0" & vbLf & " 6000 0 6000 4000" & vbLf & " 6000 4000 0 4000" & vbLf & " 0 4000 0 0" & vbLf

    ''' <summary>Every job is off first, so that each test turns on the ones it checks.</summary>
    Private Shared ReadOnly JobsOff As String() = {"ReplaceSquareFlag=False", "YukouFlag=False", "ReplaceSitsuNameFlag=False",
        "KaikoFlag=False", "MadoFlag=False", "HashiraFlag=False", "SunpoFlag=False"}

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    ''' <summary>What every modal window shown is closed with, and the captions seen.</summary>
    Public Answer As DialogResult = DialogResult.OK
    Public ReadOnly Captions As New List(Of String)
    Private WithEvents Tick As New Timer With {.Interval = 100}

    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WallMakeColumn.txt"), Path.Combine(Dir, "WallMakeColumn.txt"))
        Tick.Start()
    End Sub

    ''' <summary>Writes Content as jwc_temp.txt, runs the start and returns the file it leaves.</summary>
    Public Function Run(Content As String, ParamArray Changes() As String) As String()
        Dim Setting = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WallMakeSetting.txt")).ToList
        For Each c In JobsOff.Concat(Changes)
            Setting.RemoveAll(Function(s) s.StartsWith(c.Split("="c)(0) & "="))
            Setting.Add(c)
        Next
        File.WriteAllLines(Path.Combine(Dir, "WallMakeSetting.txt"), Setting)
        File.WriteAllText(Path.Combine(Dir, "jwc_temp.txt"), Content)
        ' Each run starts from the state of a new process.
        For Each f In GetType(Hairetsu).GetFields()
            If f.Name <> "MyCal" Then f.SetValue(Nothing, If(f.FieldType.IsValueType, Activator.CreateInstance(f.FieldType), Nothing))
        Next
        Program.WallMake(Path.Combine(Dir, "jwc_temp.txt"), Path.Combine(Dir, "WallMakeSetting.txt"))
        ' Takes the quit that WallMake1D's Application.Exit posts, which would end the next dialog.
        Application.DoEvents()
        Return File.ReadAllLines(Path.Combine(Dir, "jwc_temp.txt"))
    End Function

    Private Sub Tick_Tick(sender As Object, e As EventArgs) Handles Tick.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse()
            If f.Modal Then
                Captions.Add(f.Text)
                f.DialogResult = Answer
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Dispose()
        Directory.Delete(Dir, True)
    End Sub
End Class
