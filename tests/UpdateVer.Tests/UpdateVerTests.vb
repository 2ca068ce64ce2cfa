Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Runs the built UpdateVer.exe under mono, as a build would, on a project folder that each test
''' makes.
''' </summary>
Public Class UpdateVerTests
    Implements IDisposable

    ''' <summary>
    ''' First throws when the test assembly carries no AssemblyMetadata attribute with key
    ''' UpdateVerExe, so every test in the class fails before it runs.
    ''' </summary>
    Private Shared ReadOnly Exe As String = GetType(UpdateVerTests).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().
        First(Function(a) a.Key = "UpdateVerExe").Value
    ''' <summary>
    ''' Read once, when the class is first used, in the yyyy-MM-dd form that the expected
    ''' VersionUpdate date lines hold.
    ''' </summary>
    Private Shared ReadOnly Today As String = Date.Now.ToString("yyyy-MM-dd")

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty temporary folder,
    ''' and Dispose deletes it with all its contents.
    ''' </summary>
    Private ReadOnly _Folder As String = Directory.CreateTempSubdirectory("updatever").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    Private Shared Function Exec(fileName As String, ParamArray args As String()) As (Code As Integer, Output As String)
        Return Exec(New ProcessStartInfo(fileName, args))
    End Function

    ''' <summary>
    ''' Standard error is read asynchronously while standard output is read to its end, so the child
    ''' cannot block on a full error pipe. Output is stdout followed by stderr, so Contains checks
    ''' search both. MONO_IOMAP is set for every child, svn and svnadmin included.
    ''' </summary>
    Private Shared Function Exec(start As ProcessStartInfo) As (Code As Integer, Output As String)
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.Environment("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd() & errors.Result
            p.WaitForExit()
            Return (p.ExitCode, output)
        End Using
    End Function

    ''' <summary>
    ''' Puts the exe path before the arguments, giving the command line mono &lt;Exe&gt; args.
    ''' </summary>
    Private Shared Function Run(ParamArray args As String()) As (Code As Integer, Output As String)
        Return Exec("mono", {Exe}.Concat(args).ToArray())
    End Function

    ''' <summary>
    ''' Passes the project file name, this test's folder and the schema name as the -p=, -f= and -s=
    ''' options.
    ''' </summary>
    Private Function Update(projectFile As String, schema As String) As (Code As Integer, Output As String)
        Return Run("-p=" & projectFile, "-f=" & _Folder, "-s=" & schema)
    End Function

    ''' <summary>Writes the project file, holding the schema when one is given, and returns the AssemblyInfo path.</summary>
    Private Function MakeProject(projectFile As String, Optional schema As XElement = Nothing, Optional infoLines As String() = Nothing) As String
        ' An XElement embedded as a String becomes escaped text inside Compile, not child
        ' elements. With no schema, the Project element is empty.
        Dim project = <Project><%= If(schema Is Nothing, Nothing,
                                     <ProjectExtensions><Compile name="UpdateVersion"><%= schema.ToString() %></Compile></ProjectExtensions>) %></Project>
        File.WriteAllText(Path.Combine(_Folder, projectFile), project.ToString())
        Directory.CreateDirectory(Path.Combine(_Folder, "My Project"))
        ' The extension is compared in lower case, so App.CsProj gets AssemblyInfo.cs and every
        ' other name gets AssemblyInfo.vb.
        Dim info = Path.Combine(_Folder, "My Project", If(projectFile.ToLower.EndsWith(".csproj"), "AssemblyInfo.cs", "AssemblyInfo.vb"))
        File.WriteAllLines(info, If(infoLines, VbInfo("1.2.3.4", "5.6.7.8")))
        Return info
    End Function

    Private Shared Function VbInfo(assemblyVersion As String, fileVersion As String) As String()
        Return {"Imports System.Reflection", "<Assembly: AssemblyTitle(""App"")>",
                $"<Assembly: AssemblyVersion(""{assemblyVersion}"")>", $"<Assembly: AssemblyFileVersion(""{fileVersion}"")>"}
    End Function

    ''' <summary>The assembly and the file version that AssemblyInfo holds, in that order.</summary>
    Private Shared Function Versions(info As String) As Version()
        ' Group 1 is empty for AssemblyVersion and "File" for AssemblyFileVersion, so the assembly
        ' version sorts first. Only digits and dots match, so a line such as 2.0.* is skipped.
        Return (From line In File.ReadAllLines(info)
                Let m = Regex.Match(line, "Assembly(File)?Version\(""([\d.]+)""\)")
                Where m.Success
                Order By m.Groups(1).Value
                Select New Version(m.Groups(2).Value)).ToArray()
    End Function

    Private Shared Function Schema(name As String, ParamArray versions As XElement()) As XElement
        Return <schema name=<%= name %>><%= versions %></schema>
    End Function

    Private Shared Function Part(name As String, method As String, Optional parameter As String = "") As XElement
        ' The parameter attribute is always written, empty when no parameter is given.
        Return <part name=<%= name %> method=<%= method %> parameter=<%= parameter %>/>
    End Function

    Private Shared Function Section(name As String, ParamArray parts As XElement()) As XElement
        Return <version name=<%= name %>><%= parts %></version>
    End Function

    <Fact>
    Public Sub DefaultSchemaFromVersionSchemasIncrementsBothBuildParts()
        Dim info = MakeProject("App.vbproj")

        Dim result = Update("App.vbproj", "Default")

        Assert.Equal(0, result.Code)
        ' The Default schema raises the third part of both versions (3 to 4 and 7 to 8) and
        ' appends a date line in VB comment form.
        Assert.Equal(VbInfo("1.2.4.4", "5.6.8.8").Append($"' VersionUpdate(""{Today}"")>"), File.ReadAllLines(info))

        result = Update("App.vbproj", "Nightly")

        Assert.Equal(0, result.Code)
        ' An unknown schema still exits with 0, prints the message and leaves both versions as
        ' they were.
        Assert.Contains("Schema name not found in VersionSchemas.xml", result.Output)
        Assert.Equal({New Version("1.2.4.4"), New Version("5.6.8.8")}, Versions(info))

        ' A folder relative to the current directory, with a trailing separator.
        result = Exec(New ProcessStartInfo("mono", {Exe, "-p=App.vbproj", "-f=" & Path.GetFileName(_Folder) & "/", "-s=Default"}) With {.WorkingDirectory = Path.GetDirectoryName(_Folder)})

        ' A relative folder with a trailing slash reaches the same files, so the third part rises
        ' again, from 4 to 5 and from 8 to 9.
        Assert.Equal(0, result.Code)
        Assert.Equal({New Version("1.2.5.4"), New Version("5.6.9.8")}, Versions(info))
    End Sub

    <Fact>
    Public Sub CSharpProjectOfAnyCaseUpdatesAssemblyInfoCs()
        Dim info = MakeProject("App.CsProj", infoLines:={"using System.Reflection;", "[assembly: AssemblyVersion(""1.0.0.0"")]", "[assembly: AssemblyFileVersion(""2.0.*"")]"})

        ' The schema name is given in lower case ("default") and still matches.
        Assert.Equal(0, Update("App.CsProj", "default").Code)

        Assert.Equal({"using System.Reflection;", "[assembly: AssemblyVersion(""1.0.1.0"")]", "[assembly: AssemblyFileVersion(""2.0.1.0"")]",
                      $"// VersionUpdate(""{Today}"")]"}, File.ReadAllLines(info))
    End Sub

    <Fact>
    Public Sub ProjectSchemaWinsOnlyWhenItsNameMatches()
        Dim info = MakeProject("App.vbproj", Schema("Nightly", Section("assembly/file", Part("revision", "fixed", "9"))))

        ' NIGHTLY matches the project's Nightly schema. The message repeats the name as it was
        ' given.
        Dim result = Update("App.vbproj", "NIGHTLY")

        Assert.Contains("Using schema (NIGHTLY) defined in the project file.", result.Output)
        Assert.Equal({New Version("1.2.3.9"), New Version("5.6.7.9")}, Versions(info))

        ' Default ignores the project schema, yet the revision stays 9 from the previous run while
        ' the third part rises.
        result = Update("App.vbproj", "Default")

        Assert.Contains("Ignoring project schema", result.Output)
        Assert.Equal({New Version("1.2.4.9"), New Version("5.6.8.9")}, Versions(info))
    End Sub

    <Fact>
    Public Sub PartRulesOfSeparateSections()
        ' The assembly section becomes 7.year.month.day. The file section becomes days since
        ' 1900-01-01, days since 2020-01-01, seconds since today's midnight, and revision 8 raised
        ' to 9.
        Dim info = MakeProject("App.vbproj", Schema("Rules",
            Section("assembly", Part("major", "fixed", "7"), Part("minor", "year"), Part("build", "month"), Part("revision", "day")),
            Section("file", Part("major", "dayvalue"), Part("minor", "dayvaluefrom", "2020-01-01"),
                    Part("build", "secondvaluefrom", Today), Part("revision", "increment"))))
        ' before and after bracket the run, so each time-based part must lie between the values
        ' computed at those two moments.
        Dim before = Date.Now

        Assert.Equal(0, Update("App.vbproj", "Rules").Code)

        Dim after = Date.Now
        Dim result = Versions(info)
        Assert.Equal(New Version(7, after.Year, after.Month, after.Day), result(0))
        Assert.InRange(result(1).Major, CInt(Math.Round((before - New Date(1900, 1, 1)).TotalDays)), CInt(Math.Round((after - New Date(1900, 1, 1)).TotalDays)))
        Assert.InRange(result(1).Minor, CInt(Math.Round((before - New Date(2020, 1, 1)).TotalDays)), CInt(Math.Round((after - New Date(2020, 1, 1)).TotalDays)))
        ' Floor and Ceiling widen the bounds, so a run at 10.4 s after midnight passes whether it
        ' truncates or rounds.
        Assert.InRange(result(1).Build, CInt(Math.Floor((before - Date.Today).TotalSeconds)), CInt(Math.Ceiling((after - Date.Today).TotalSeconds)))
        Assert.Equal(9, result(1).Revision)
    End Sub

    <Fact>
    Public Sub AssemblyFileSectionOverridesEarlierSectionsAndEndsTheSchema()
        Dim info = MakeProject("App.vbproj", Schema("Both",
            Section("file", Part("major", "fixed", "1"), Part("minor", "fixed", "1")),
            Section("assembly/file", Part("minor", "fixed", "2")),
            Section("assembly", Part("major", "fixed", "3"))))

        Assert.Equal(0, Update("App.vbproj", "Both").Code)

        Assert.Equal({New Version("1.2.3.4"), New Version("1.2.7.8")}, Versions(info))
    End Sub

    <Fact>
    Public Sub DayRulesReadTheDateLineOfTheLastRun()
        Dim info = MakeProject("App.vbproj", Schema("Daily", Section("assembly/file", Part("build", "incrementeachday"), Part("revision", "incrementreseteachday"))))

        ' Without a date line both parts stay.
        Update("App.vbproj", "Daily")
        ' The first run finds no date line and changes neither part.
        Assert.Equal({New Version("1.2.3.4"), New Version("5.6.7.8")}, Versions(info))

        ' Back-dating the date line makes the next run see a new day: the third part rises by one
        ' and the revision resets to 0.
        File.WriteAllLines(info, File.ReadAllLines(info).Select(Function(line) line.Replace(Today, "2000-01-01")))
        Update("App.vbproj", "Daily")
        Assert.Equal({New Version("1.2.4.0"), New Version("5.6.8.0")}, Versions(info))

        ' On the same day the third part stays and the revision rises by one.
        Update("App.vbproj", "Daily")
        Assert.Equal({New Version("1.2.4.1"), New Version("5.6.8.1")}, Versions(info))
    End Sub

    <Fact>
    Public Sub ExitCodes()
        ' Exit codes as observed: 1 with no -f folder, 3 with an unrecognised -x option, 2 for a
        ' project file that does not exist.
        Assert.Equal(1, Run("-p=App.vbproj", "-s=Default").Code)
        Assert.Equal(3, Run("-p=App.vbproj", "-s=Default", "-x=" & _Folder).Code)
        Assert.Equal(2, Update("Missing.vbproj", "Default").Code)

        Dim info = MakeProject("App.vbproj", Schema("Bad", Section("assembly", Part("major", "fixed", "x"))))
        Dim original = File.ReadAllText(info)
        ' A fixed value that is not a number exits with 4 and leaves AssemblyInfo byte-for-byte
        ' unchanged.
        Assert.Equal(4, Update("App.vbproj", "Bad").Code)
        Assert.Equal(original, File.ReadAllText(info))

        ' With the My Project folder gone, the run still exits with 0 and creates nothing, so the
        ' folder holds only the project file.
        Directory.Delete(Path.GetDirectoryName(info), True)
        Assert.Equal(0, Update("App.vbproj", "Default").Code)
        Assert.Equal({Path.Combine(_Folder, "App.vbproj")}, Directory.GetFileSystemEntries(_Folder))
    End Sub

    <Fact>
    Public Sub FromSubversionReadsEachFilesLastChangedRevision()
        Dim repo = Path.Combine(_Folder, "repo")
        Dim work = Path.Combine(_Folder, "work")
        Assert.Equal(0, Exec("svnadmin", "create", repo).Code)
        Assert.Equal(0, Exec("svn", "checkout", "-q", "file://" & repo, work).Code)
        File.WriteAllText(Path.Combine(work, "a.txt"), "a")
        File.WriteAllText(Path.Combine(work, "b.txt"), "b")
        Exec("svn", "add", "-q", Path.Combine(work, "a.txt"), Path.Combine(work, "b.txt"))
        ' The first pass, with an empty name, commits the two added files as revision 1. Revision
        ' 2 changes a.txt, and revisions 3 and 4 change b.txt, so a.txt last changed in 2 and
        ' b.txt in 4.
        For Each changed In {"", "a.txt", "b.txt", "b.txt"}
            If changed <> "" Then File.AppendAllText(Path.Combine(work, changed), "+")
            Assert.Equal(0, Exec("svn", "commit", "-q", "-m", "change", work).Code)
        Next
        Dim info = MakeProject("App.vbproj", Schema("Svn",
            Section("assembly", Part("revision", "fromsubversion", $"file://{repo}/a.txt")),
            Section("file", Part("major", "fromsubversion"), Part("revision", "fromsubversion", $"file://{repo}/b.txt"))))

        Assert.Equal(0, Update("App.vbproj", "Svn").Code)
        ' The assembly revision becomes 2 and the file revision 4. The file major, given no URL,
        ' stays 5.
        Assert.Equal({New Version("1.2.3.2"), New Version("5.6.7.4")}, Versions(info))

        ' Rewrites the project and resets AssemblyInfo to its default lines before the run that
        ' must fail.
        MakeProject("App.vbproj", Schema("Svn", Section("assembly", Part("revision", "fromsubversion", $"file://{repo}/none.txt"))))
        Dim original = File.ReadAllText(info)
        ' svn log fails for a path the repository lacks, and the run exits with 4 without touching
        ' AssemblyInfo.
        Assert.Equal(4, Update("App.vbproj", "Svn").Code)
        Assert.Equal(original, File.ReadAllText(info))
    End Sub
End Class
