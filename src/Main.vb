''' <summary>
''' Command-line tool that reads a project's assembly version, file version and last-update date
''' from its AssemblyInfo file under "My Project", has ProjectData compute new versions from a
''' schema argument, and writes them back. Main parses and checks the arguments, confirms the
''' project file opens, picks VB or C# syntax from the project extension, then calls GetVersion for
''' the assembly and file versions and SetVersion for each in the same order. GetVersion and
''' SetVersion share the same lowercase line prefixes, so a line is recognised only when its trimmed
''' start matches them, including the single space after the colon. Exit codes: 1 too few arguments,
''' 3 a missing option, 2 unreadable project file, 4 any failure while reading or writing versions.
''' </summary>
Module Main
    Enum ProjectTypes
        VBProject
        CSProject
    End Enum

    Sub Main(ByVal args As String())
        ' Only the count is checked here; three arguments that are not all -p, -f and -s still
        ' pass and end with code 3 below.
        If args.Length < 3 Then
            Environment.Exit(1)
        End If

        Dim projectFolder As String = Nothing
        Dim projectFile As String = Nothing
        Dim projectSchema As String = Nothing
        Dim projectType As ProjectTypes = ProjectTypes.VBProject

        Console.WriteLine(String.Format("Version Updater V{0}", My.Application.Info.Version.ToString(4)))

        ' Options match case-insensitively by prefix and keep the text after "=" with every double
        ' quote removed; a repeated option keeps its last value and unknown arguments are ignored.
        For Each arg As String In args
            If arg.ToLower.StartsWith("-p=") Then
                projectFile = arg.Substring(3).Replace("""", String.Empty)
                Console.WriteLine(String.Format("Project: {0}", projectFile))
            ElseIf arg.ToLower.StartsWith("-f=") Then
                projectFolder = arg.Substring(3).Replace("""", String.Empty)
                Console.WriteLine(String.Format("Folder: {0}", projectFolder))
            ElseIf arg.ToLower.StartsWith("-s=") Then
                projectSchema = arg.Substring(3).Replace("""", String.Empty)
                Console.WriteLine(String.Format("Schema: {0}", projectSchema))
            End If
        Next

        If String.IsNullOrEmpty(projectFile) Or String.IsNullOrEmpty(projectFolder) Or _
            String.IsNullOrEmpty(projectSchema) Then

            Console.WriteLine("Missing command line arguments")
            Environment.Exit(3)
        End If

        ' The project path is resolved against the folder, so -p can be a bare name: -f=C:\src\App
        ' -p=App.vbproj gives C:\src\App\App.vbproj; a rooted -p replaces the folder in
        ' Path.Combine.
        projectFile = IO.Path.GetFullPath(IO.Path.Combine(projectFolder, projectFile))

        ' Any extension other than .csproj is treated as a VB project.
        If New IO.FileInfo(projectFile).Extension.ToLower.Equals(".csproj") Then
            projectType = ProjectTypes.CSProject
        End If

        ' The project path is already absolute, so changing the current directory here does not
        ' move it; a relative folder is itself resolved against the previous current directory.
        My.Computer.FileSystem.CurrentDirectory = projectFolder
        Dim pFile As IO.StreamReader = Nothing

        Try
            ' The reader only proves the file exists and can be opened; Environment.Exit does not
            ' return, so pFile is never Nothing at the Close below.
            pFile = New IO.StreamReader(projectFile)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Environment.Exit(2)
        End Try
        pFile.Close()

        Dim projectName As String = IO.Path.GetFileNameWithoutExtension(projectFile)
        Dim assyInfo As String = Nothing

        If IO.Path.IsPathRooted(projectFolder) Then
            If projectType = ProjectTypes.CSProject Then
                assyInfo = IO.Path.Combine(projectFolder, "My Project\AssemblyInfo.cs")
            Else
                assyInfo = IO.Path.Combine(projectFolder, "My Project\AssemblyInfo.vb")
            End If
        Else
            ' For a relative folder, AssemblyInfo is looked up under the current directory, which
            ' is the project folder by now.
            Dim topFolder As String = My.Computer.FileSystem.CurrentDirectory
            If projectType = ProjectTypes.CSProject Then
                assyInfo = IO.Path.Combine(topFolder, "My Project\AssemblyInfo.cs")
            Else
                assyInfo = IO.Path.Combine(topFolder, "My Project\AssemblyInfo.vb")
            End If
        End If

        ' When no AssemblyInfo file exists nothing is read or written and Main returns without
        ' setting an exit code.
        If IO.File.Exists(assyInfo) Then
            Try
                ' Starts as Nothing; both GetVersion calls read the same date line, so the second
                ' leaves the same value, and it stays Nothing if the file has no date line.
                Dim dateValue As Date?
                Dim aAssemblyVersion As Version = GetVersion(assyInfo, dateValue, projectType, False)
                Dim aFileVersion As Version = GetVersion(assyInfo, dateValue, projectType, True)

                Dim p As New ProjectData(projectName, projectFile, projectFolder, assyInfo, _
                                         aAssemblyVersion, aFileVersion)

                Console.WriteLine(String.Format("Modifying version for project {0}", p.Name))
                p.ModifyVersion(projectSchema, dateValue)
                ' The first call appends a date line if none exists, so the second call finds and
                ' replaces it rather than appending another.
                SetVersion(assyInfo, p, projectType, False)
                SetVersion(assyInfo, p, projectType, True)

            Catch ex As Exception
                Console.WriteLine(ex.Message + vbCrLf + ex.StackTrace)
                Environment.Exit(4)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole file in memory: matching version lines are replaced by freshly formatted
    ''' ones (indentation and trailing text are dropped), date lines get today's date, other lines
    ''' are copied, and a date line is appended when none was found.
    ''' </summary>
    Private Sub SetVersion(ByVal assyInfo As String, ByVal p As ProjectData, ByVal projectType As ProjectTypes, _
                           ByVal fileVersion As Boolean)

        Dim contents As New Text.StringBuilder
        ' FileShare.None blocks other access while reading; stream and reader are closed below
        ' before the StreamWriter reopens the same path, which would otherwise fail on the open
        ' handle.
        Dim fStrm As New IO.FileStream(assyInfo, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Dim assyreader As New IO.StreamReader(fStrm)
        Dim hasDateLine As Boolean = False
        Dim versionTag As String = Nothing
        Dim versionString As String = Nothing
        Dim dateTag As String = Nothing
        Dim dateString As String = Nothing

        If projectType = ProjectTypes.VBProject Then
            If fileVersion Then
                versionTag = "<assembly: assemblyfileversion("
                versionString = "<Assembly: AssemblyFileVersion(""{0}"")>"
            Else
                versionTag = "<assembly: assemblyversion("
                versionString = "<Assembly: AssemblyVersion(""{0}"")>"
            End If
            dateTag = "' versionupdate("
            dateString = "' VersionUpdate(""{0}"")>"
        Else
            If fileVersion Then
                versionTag = "[assembly: assemblyfileversion("
                versionString = "[assembly: AssemblyFileVersion(""{0}"")]"
            Else
                versionTag = "[assembly: assemblyversion("
                versionString = "[assembly: AssemblyVersion(""{0}"")]"
            End If
            dateTag = "// versionupdate("
            dateString = "// VersionUpdate(""{0}"")]"
        End If

        Do Until assyreader.EndOfStream
            Dim assyLine As String = assyreader.ReadLine

            ' Trimming and lowercasing let indented or differently cased lines match; every
            ' matching line is replaced, not just the first.
            If assyLine.Trim.ToLower.StartsWith(versionTag) Then
                If fileVersion Then
                    contents.AppendLine(String.Format(versionString, p.FileVersionModified.ToString(4)))
                Else
                    contents.AppendLine(String.Format(versionString, p.AssemblyVersionModified.ToString(4)))
                End If
            ElseIf assyLine.Trim.ToLower.StartsWith(dateTag) Then
                hasDateLine = True
                ' yyyy-MM-dd is the text GetVersion later turns back into a date with Date.Parse.
                contents.AppendLine(String.Format(dateString, Date.Now.ToString("yyyy-MM-dd")))
            Else
                contents.AppendLine(assyLine)
            End If
        Loop

        If hasDateLine = False Then
            contents.AppendLine(String.Format(dateString, Date.Now.ToString("yyyy-MM-dd")))
        End If

        assyreader.Close()
        assyreader.Dispose()
        fStrm.Close()
        fStrm.Dispose()

        ' StreamWriter on a path overwrites the file with the rebuilt contents.
        Dim assyWriter As IO.StreamWriter = New IO.StreamWriter(assyInfo)
        assyWriter.Write(contents.ToString)
        assyWriter.Close()
        assyWriter.Dispose()
    End Sub

    ''' <summary>
    ''' Scans every line, so the last matching version line and the last date line win; with no
    ''' version line it returns a new Version(), which has only two components.
    ''' </summary>
    Private Function GetVersion(ByVal assyInfo As String, ByRef lastUpdateDate As Date?, ByVal projectType As ProjectTypes, _
                                ByVal fileVersion As Boolean) As Version

        Dim repVer As New Version

        Dim assyreader As New IO.StreamReader(assyInfo)
        Dim versionTag As String = Nothing
        Dim dateTag As String = Nothing
        Dim tagEnd As String = Nothing

        If projectType = ProjectTypes.VBProject Then
            If fileVersion = True Then
                versionTag = "<assembly: assemblyfileversion("
            Else
                versionTag = "<assembly: assemblyversion("
            End If
            dateTag = "' versionupdate("
            tagEnd = ">"
        Else
            If fileVersion = True Then
                versionTag = "[assembly: assemblyfileversion("
            Else
                versionTag = "[assembly: assemblyversion("
            End If
            dateTag = "// versionupdate("
            tagEnd = "]"
        End If

        Do Until assyreader.EndOfStream
            Dim assyLine As String = assyreader.ReadLine

            If assyLine.Trim.ToLower.StartsWith(versionTag) Then
                ' The +1 skips the opening quote: for <Assembly: AssemblyVersion("1.2.*")> this
                ' leaves 1.2.*")>, and the replacements below turn it into 1.2.0.
                Dim verString As String = assyLine.Trim.Substring(versionTag.Length + 1)

                verString = verString.Replace(")", String.Empty).Replace(tagEnd, String.Empty).Replace("""", String.Empty).Replace("*", "0")
                Dim maybeVer As Version = Nothing
                Dim major, minor, build, revision As Integer
                major = 0
                minor = 0
                build = 0
                revision = 0

                ' Version throws on a single component or non-numeric text, which Main reports
                ' with exit code 4.
                maybeVer = New Version(verString)
                If maybeVer.Major >= 0 Then major = maybeVer.Major
                If maybeVer.Minor >= 0 Then minor = maybeVer.Minor
                If maybeVer.Build >= 0 Then build = maybeVer.Build
                If maybeVer.Revision >= 0 Then revision = maybeVer.Revision

                repVer = New Version(major, minor, build, revision)

            ElseIf assyLine.Trim.ToLower.StartsWith(dateTag) Then
                Dim dateString As String = assyLine.Trim.Substring(dateTag.Length + 1)
                dateString = dateString.Replace(")", String.Empty).Replace(tagEnd, String.Empty).Replace("""", String.Empty)
                ' Date.Parse uses the current culture and throws on unreadable text; without a
                ' date line lastUpdateDate is left unchanged.
                lastUpdateDate = Date.Parse(dateString)
            End If
        Loop

        assyreader.Close()
        assyreader.Dispose()

        Return repVer
    End Function

End Module
