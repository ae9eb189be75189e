Imports System.IO
Imports Xunit

''' <summary>examples/ExcelHost run as the README runs it: a home of its own holding the installed product folder of dist/.</summary>
Public Class ExcelHostTests
    ''' <summary>/answer passes over a disabled button it names (the extract question's "Add to existing") for the next answer, and the extract runs.</summary>
    <Fact>
    Public Sub AnswerPressesOnlyEnabledButtons()
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test binary's folder one parent at a time until a folder holding
        ' "examples" is found; trimming the trailing slash makes GetDirectoryName drop a whole
        ' level instead of only the slash.
        While Not Directory.Exists(Path.Combine(repo, "examples")) : repo = Path.GetDirectoryName(repo.TrimEnd("/"c)) : End While
        ' The child process later gets this folder as HOME, so everything it reads or writes stays
        ' under it.
        Dim home As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "excelhost")
        Dim wd As String = Path.Combine(home, ".local/share/PostTrans for Sage Line 200")
        Directory.CreateDirectory(wd)
        For Each f In Directory.GetFiles(Path.Combine(repo, "dist/PostTrans for Sage Line 200"), "*", SearchOption.AllDirectories)
            ' Adds each file's path relative to the dist product folder onto wd, which rebuilds
            ' the same tree; overwriting lets repeated runs replace earlier copies.
            Dim target As String = wd & f.Substring(Path.Combine(repo, "dist/PostTrans for Sage Line 200").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target, True)
        Next
        ' Each entry is "registry key|value name"; both values are pointed at wd.
        For Each key In {"posttran200/settings|WorkingDirectory", "sage/mms|ClientInstallLocation"}
            Dim dir As String = Path.Combine(home, ".mono/registry/CurrentUser/software", key.Split("|"c)(0))
            Directory.CreateDirectory(dir)
            ' Writes the per-key values.xml that Mono's file-based registry reads under HOME.
            File.WriteAllText(Path.Combine(dir, "values.xml"), "<values>" & vbLf & "<value name=""" & key.Split("|"c)(1) & """ type=""string"">" & wd & "</value>" & vbLf & "</values>" & vbLf)
        Next
        Dim saved As String = Path.Combine(home, "cc.xml")
        ' Every argument is wrapped in double quotes so paths containing spaces stay single
        ' arguments.
        Dim start As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(repo, "examples/ExcelHost/bin/Debug/ExcelHost.exe"), Path.Combine(wd, "Examples", "Sage200 Nominal.xls"), "/addin:" & Path.Combine(wd, "PostTrans200.dll"), "/answer:OK,Add to existing,Overite All", "/sheet:Cost Centres", "/click:Extract", "/save:" & saved}.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("HOME") = home
        start.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(home, ".local/share")
        Dim p = Process.Start(start)
        ' Waits at most 60 seconds and kills a hung run so the test still ends.
        Dim exited As Boolean = p.WaitForExit(60000)
        If Not exited Then p.Kill()
        Dim output As String = p.StandardOutput.ReadToEnd()
        ' The captured output becomes the failure message.
        Assert.True(exited, output)
        Assert.Contains("Answered Overite All to: Extract Data", output)
        Dim sheet As String = File.ReadAllText(saved)
        ' The cost centres of the stand-in company the run read (its file in the run's home).
        Dim company As String = File.ReadAllText(Path.Combine(home, ".local/share/Sage200StandIn/Company1.xml"))
        ' Pulls the Code field out of every cost-centre record in the company file.
        Dim codes = Text.RegularExpressions.Regex.Matches(company, "SystemManager\.CostCentre"" id=""\d+""><F n=""Code"" k=""String"">([^<]+)<").Cast(Of Text.RegularExpressions.Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.NotEmpty(codes)
        ' Matching ">code<" requires each code to be a whole cell's text in the saved sheet.
        Assert.All(codes, Sub(code) Assert.Contains(">" & code & "<", sheet))
    End Sub
End Class
