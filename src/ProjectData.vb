' Computes new assembly and file version numbers for one project by applying a per-part update
' rule to each of the four parts of the current versions. The rules come from a named schema.
' ModifyVersion drives the flow: it calls LoadSchema, which reads that schema either from a block
' embedded in the project file or from VersionSchemas.xml beside the application. Through
' LoadSchemaData, LoadSchema overwrites the method-name and parameter fields. ModifyVersion then
' passes each current part, the last update date and that part's parameter to ProcessMethod, which
' dispatches to UpdateMethods, and stores the results in the Modified versions. The Current
' versions are only read.
Option Strict On
Option Explicit On
Option Infer Off

Class ProjectData
    Private _Name As String = Nothing
    Private _Path As String = Nothing
    Private _ProjectFileName As String = Nothing
    Private _AssemblyInfoPath As String = Nothing
    Private _AssemblyVersionCurrent As Version
    Private _AssemblyVersionModified As New Version(0, 0, 0, 0)
    Private _FileVersionCurrent As Version
    Private _FileVersionModified As New Version(0, 0, 0, 0)

    ''' <summary>
    ''' Per-part method names for the assembly version. "ignore" returns the current part unchanged,
    ''' so any part the schema never mentions keeps its value.
    ''' </summary>
    Private _AssemblyMajorMethodName As String = "ignore"
    Private _AssemblyMinorMethodName As String = "ignore"
    Private _AssemblyBuildMethodName As String = "ignore"
    Private _AssemblyRevisionMethodName As String = "ignore"

    ''' <summary>
    ''' Per-part parameters for the assembly version. When left Nothing, ProcessMethod treats them
    ''' as absent, exactly like an empty attribute.
    ''' </summary>
    Private _AssemblyMajorParameter As String = Nothing
    Private _AssemblyMinorParameter As String = Nothing
    Private _AssemblyBuildParameter As String = Nothing
    Private _AssemblyRevisionParameter As String = Nothing

    ''' <summary>
    ''' File-version counterparts of the assembly method names, with the same defaults. They are
    ''' filled only from schema sections named file or assembly/file.
    ''' </summary>
    Private _FileMajorMethodName As String = "ignore"
    Private _FileMinorMethodName As String = "ignore"
    Private _FileBuildMethodName As String = "ignore"
    Private _FileRevisionMethodName As String = "ignore"

    ''' <summary>
    ''' File-version parameters. They are handled the same way as the assembly parameters and are
    ''' set independently of them.
    ''' </summary>
    Private _FileMajorParameter As String = Nothing
    Private _FileMinorParameter As String = Nothing
    Private _FileBuildParameter As String = Nothing
    Private _FileRevisionParameter As String = Nothing

    ''' <param name="name">This entry should match the name of the project file as seen in any project file selection dialog</param>
    ''' <param name="currentAssemblyVersion">Current assembly version before updating version number</param>
    ''' <param name="currentFileVersion">Current file version before updating version number</param>
    Public Sub New( _
                   ByVal name As String, _
                   ByVal projectfileName As String, _
                   ByVal path As String, _
                   ByVal assemblyInfoPath As String, _
                   ByVal currentAssemblyVersion As Version, _
                   ByVal currentFileVersion As Version)

        ' The constructor only stores its arguments. No file is read until ModifyVersion loads the
        ' project file named by projectfileName.
        _Name = name
        _Path = path
        _ProjectFileName = projectfileName
        _AssemblyInfoPath = assemblyInfoPath
        _AssemblyVersionCurrent = currentAssemblyVersion
        _FileVersionCurrent = currentFileVersion

    End Sub

#Region "Properties"
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    Public ReadOnly Property ProjectFileName() As String
        Get
            Return _ProjectFileName
        End Get
    End Property

    Public ReadOnly Property AssemblyInfoPath() As String
        Get
            Return _AssemblyInfoPath
        End Get
    End Property

    Public ReadOnly Property AssemblyVersionCurrent() As Version
        Get
            Return _AssemblyVersionCurrent
        End Get
    End Property

    Public ReadOnly Property AssemblyVersionModified() As Version
        Get
            Return _AssemblyVersionModified
        End Get
    End Property

    Public ReadOnly Property FileVersionCurrent() As Version
        Get
            Return _FileVersionCurrent
        End Get
    End Property

    Public ReadOnly Property FileVersionModified() As Version
        Get
            Return _FileVersionModified
        End Get
    End Property

#End Region

    ''' <summary>
    ''' lastUpdateDate may be empty, in which case the per-day increment rules keep the current part
    ''' unchanged. Each call reloads the schema, but fields not named in it keep the values left by
    ''' earlier calls.
    ''' </summary>
    Public Sub ModifyVersion(ByVal schemaName As String, ByVal lastUpdateDate As Date?)
        Console.WriteLine(String.Format(vbTab & "AssemblyInfo path: {0}", _AssemblyInfoPath))
        Console.WriteLine(vbTab & String.Format("Start Assembly Version: {0}", _AssemblyVersionCurrent.ToString(4)))
        Console.WriteLine(vbTab & String.Format("Start File Version: {0}", _FileVersionCurrent.ToString(4)))
        ' This must come before the ProcessMethod calls, because it sets the method names and
        ' parameters they switch on and the log lines below print.
        LoadSchema(schemaName)
        Console.WriteLine(vbTab & String.Format("Assembly methods: {0}.{1}.{2}.{3}", _AssemblyMajorMethodName, _AssemblyMinorMethodName, _AssemblyBuildMethodName, _AssemblyRevisionMethodName))
        Console.WriteLine(vbTab & String.Format("File methods: {0}.{1}.{2}.{3}", _FileMajorMethodName, _FileMinorMethodName, _FileBuildMethodName, _FileRevisionMethodName))

        ' The Object array is always built in the order current value, last update date,
        ' parameter, which is the order ProcessMethod unpacks by index.
        Dim _UpdatedAssemblyMajorNum As Integer = ProcessMethod( _
                                                _AssemblyMajorMethodName, _
                                                New Object() {_AssemblyVersionCurrent.Major, lastUpdateDate, _AssemblyMajorParameter})
        Dim _UpdatedAssemblyMinorNum As Integer = ProcessMethod( _
                                                _AssemblyMinorMethodName, _
                                                New Object() {_AssemblyVersionCurrent.Minor, lastUpdateDate, _AssemblyMinorParameter})
        Dim _UpdatedAssemblyBuildNum As Integer = ProcessMethod( _
                                                _AssemblyBuildMethodName, _
                                                New Object() {_AssemblyVersionCurrent.Build, lastUpdateDate, _AssemblyBuildParameter})
        Dim _UpdatedAssemblyRevisionNum As Integer = ProcessMethod( _
                                                _AssemblyRevisionMethodName, _
                                                New Object() {_AssemblyVersionCurrent.Revision, lastUpdateDate, _AssemblyRevisionParameter})

        ' Version rejects negative components with ArgumentOutOfRangeException, so any method
        ' returning a negative part makes this constructor throw.
        _AssemblyVersionModified = New Version( _
                                                _UpdatedAssemblyMajorNum, _
                                                _UpdatedAssemblyMinorNum, _
                                                _UpdatedAssemblyBuildNum, _
                                                _UpdatedAssemblyRevisionNum _
                                                )

        ' The file version is computed independently from its own methods and parameters, so it
        ' can end up different from the assembly version.
        Dim _UpdatedFileMajorNum As Integer = ProcessMethod( _
                                                _FileMajorMethodName, _
                                                New Object() {_FileVersionCurrent.Major, lastUpdateDate, _FileMajorParameter})
        Dim _UpdatedFileMinorNum As Integer = ProcessMethod( _
                                                _FileMinorMethodName, _
                                                New Object() {_FileVersionCurrent.Minor, lastUpdateDate, _FileMinorParameter})
        Dim _UpdatedFileBuildNum As Integer = ProcessMethod( _
                                                _FileBuildMethodName, _
                                                New Object() {_FileVersionCurrent.Build, lastUpdateDate, _FileBuildParameter})
        Dim _UpdatedFileRevisionNum As Integer = ProcessMethod( _
                                                _FileRevisionMethodName, _
                                                New Object() {_FileVersionCurrent.Revision, lastUpdateDate, _FileRevisionParameter})

        _FileVersionModified = New Version( _
                                            _UpdatedFileMajorNum, _
                                            _UpdatedFileMinorNum, _
                                            _UpdatedFileBuildNum, _
                                            _UpdatedFileRevisionNum)
        Console.WriteLine(vbTab & String.Format("End Assembly Version: {0}", _AssemblyVersionModified.ToString(4)))
        Console.WriteLine(vbTab & String.Format("End File Version: {0}", _FileVersionModified.ToString(4)))
    End Sub


    ''' <summary>
    ''' Maps a schema method name to an UpdateMethods call and returns the new part value. A name
    ''' that matches no case leaves ret at 0, so an unrecognised method zeroes that part instead of
    ''' failing.
    ''' </summary>
    Private Function ProcessMethod(ByVal name As String, ByVal paramValues As Object()) As Integer
        Dim ret As Integer = 0

        ' parameter values must match the method paramaters
        Dim current As Integer = CInt(paramValues(0))
        ' A missing date arrives boxed as Nothing and converts back to an empty Nullable, which
        ' makes hasLastDate False.
        Dim lastDate As Nullable(Of Date) = CType(paramValues(1), Nullable(Of Date))
        Dim hasLastDate As Boolean = lastDate.HasValue
        Dim lastDateValue As Date
        If hasLastDate Then
            lastDateValue = lastDate.Value
        End If
        ' This is the base date for dayvalue and secondvalue, and the fallback for the "from"
        ' variants. As a result, dayvaluefrom with an empty parameter gives the same result as
        ' dayvalue.
        Dim defaultDateValue As Date = New Date(1900, 1, 1)
        Dim parameter As String = CStr(paramValues(2))
        ' An empty parameter attribute is treated the same as a missing one.
        Dim hasParameter As Boolean = Not String.IsNullOrEmpty(parameter)

        Select Case name
            Case "ignore"
                ret = UpdateMethods.Ignore(current)
                Exit Select

            Case "increment"
                ret = UpdateMethods.Increment(current, False, Nothing)
                Exit Select

            ' With a last date, current 5 becomes 6 if that date is today or later, and 0 if it is
            ' earlier. Without a date, the part is kept.
            Case "incrementreseteachday"
                If hasLastDate Then
                    ret = UpdateMethods.Increment(current, True, lastDateValue)
                Else
                    ret = UpdateMethods.Fixed(current)
                End If
                Exit Select

            ' With a last date, current 5 stays 5 when that date is today and becomes 6 on any
            ' other day. Without a date, the part is kept.
            Case "incrementeachday"
                If hasLastDate Then
                    ret = UpdateMethods.IncrementEachDay(current, lastDateValue)
                Else
                    ret = UpdateMethods.Fixed(current)
                End If
                Exit Select

            Case "random"
                ret = UpdateMethods.Random()
                Exit Select

            Case "dayvalue"
                ret = UpdateMethods.DayValueFrom(defaultDateValue)
                Exit Select

            Case "dayvaluefrom"
                ' Date.Parse uses the current culture and throws FormatException when the
                ' parameter is not a date.
                ret = UpdateMethods.DayValueFrom(If(hasParameter, Date.Parse(parameter), defaultDateValue))
                Exit Select

            Case "secondvalue"
                ret = UpdateMethods.SecondValueFrom(defaultDateValue)
                Exit Select

            Case "secondvaluefrom"
                ret = UpdateMethods.SecondValueFrom(If(hasParameter, Date.Parse(parameter), defaultDateValue))
                Exit Select

            Case "fixed"
                ' A parameter of "3" yields 3 and an empty parameter yields 0. Non-numeric text
                ' makes Integer.Parse throw.
                ret = UpdateMethods.Fixed(If(hasParameter, Integer.Parse(parameter), 0))
                Exit Select

            Case "year"
                ret = UpdateMethods.Year()
                Exit Select

            Case "month"
                ret = UpdateMethods.Month()
                Exit Select

            Case "day"
                ret = UpdateMethods.Day()
                Exit Select

            Case "fromsubversion"
                ' An empty parameter becomes Nothing, for which FromSubversion returns the current
                ' part unchanged.
                Dim paramVal As String = If(hasParameter, parameter, Nothing)
                ret = UpdateMethods.FromSubversion(current, paramVal)
                Exit Select

        End Select

        Return ret

    End Function

    ''' <summary>
    ''' Fills the method and parameter fields for schemaName. The schema embedded in the project
    ''' file is used when its name matches schemaName case-insensitively; otherwise the schema is
    ''' taken from VersionSchemas.xml in the application directory. If neither source yields a
    ''' schema, every field keeps its existing value.
    ''' </summary>
    Private Function LoadSchema(ByVal schemaName As String) As Boolean
        Dim ret As Boolean = False

        ' load xml
        Dim _ProjectXML As XDocument = XDocument.Load(_ProjectFileName)
        Dim _SchemaXML As XDocument = Nothing

        ' check for versioing data in xml            
        Dim _VersionElement As XElement = Nothing
        Dim _VersionElementList As IEnumerable(Of XElement)

        ' Matching on LocalName ignores any namespace on the project file's elements. Only the
        ' first ProjectExtensions element found is searched below.
        _VersionElementList = From elem As XElement In _ProjectXML.Root.Elements _
                              Where elem.Name.LocalName.Equals("ProjectExtensions") _
                              Select elem

        If _VersionElementList.Count > 0 Then
            ' look for $.UpdateVersion
            Dim _VersionProperty As IEnumerable(Of XElement) = From prop As XElement In _VersionElementList.First.Elements _
                                                              Where prop.Name.LocalName.Equals("Compile") AndAlso Not IsNothing(prop.Attribute("name")) AndAlso prop.Attribute("name").Value.ToLower.Equals("updateversion") _
                                                             Select prop

            If _VersionProperty.Count > 0 Then
                Dim version As String = _VersionProperty.First.Value
                ' The text content of the updateversion element must itself be an XML fragment;
                ' malformed text makes XElement.Parse throw.
                _VersionElement = XElement.Parse(version)

                ' A missing name attribute counts as a mismatch, so the embedded schema is dropped
                ' and the lookup falls through to VersionSchemas.xml.
                If Not (Not IsNothing(_VersionElement.Attribute("name")) AndAlso _VersionElement.Attribute("name").Value.ToLower.Equals(schemaName.ToLower)) Then
                    Console.WriteLine(vbTab & "Schema name in project file does not match schema name specified")
                    Console.WriteLine(vbTab & "Ignoring project schema")
                    _VersionElement = Nothing
                Else
                    Console.WriteLine(vbTab & String.Format("Using schema ({0}) defined in the project file.", schemaName))
                End If

            End If
        End If

        ' check to see if we have a schem inside the project file, if not use the VersionSchema file
        If IsNothing(_VersionElement) Then
            ' load schema xml
            _SchemaXML = XDocument.Load(IO.Path.Combine(My.Application.Info.DirectoryPath, "VersionSchemas.xml"))

            ' fetch specified schema named node
            Dim _SchemaElementList As IEnumerable(Of XElement)
            ' Every element under schemas needs a name attribute. One without it throws when Count
            ' enumerates this query.
            _SchemaElementList = From elem As XElement In _SchemaXML.Root.Element("schemas").Elements _
                                  Where elem.Attribute("name").Value.ToLower.Equals(schemaName.ToLower) _
                                  Select elem

            ' look for specified schema node
            If _SchemaElementList.Count > 0 Then
                ' If several schemas share the name, the first one in document order is used.
                _VersionElement = _SchemaElementList.First
            Else
                Console.WriteLine(vbTab & "Schema name not found in VersionSchemas.xml")
            End If
        End If

        If Not IsNothing(_VersionElement) Then
            ' walk through the schema file and load 
            For Each schemaInstance As XElement In _VersionElement.Elements
                ' Children of the schema element are sections named assembly, file or
                ' assembly/file. Any other name is skipped.
                Dim name As String = schemaInstance.Attribute("name").Value.ToLower
                Select Case name
                    ' An assembly/file section applies one set of rules to both versions and ends
                    ' the walk, so later sections are not read. Separate assembly and file
                    ' sections may both appear, and each fills only its own fields.
                    Case "assembly/file"
                        LoadSchemaData(schemaInstance, False)
                        LoadSchemaData(schemaInstance, True)
                        Exit For

                    Case "assembly"
                        LoadSchemaData(schemaInstance, False)
                        Exit Select

                    Case "file"
                        LoadSchemaData(schemaInstance, True)
                        Exit Select

                End Select
            Next
        End If

        Return ret

    End Function

    ''' <summary>
    ''' fileType True writes the File fields and False writes the Assembly fields. Each child names
    ''' a part (major, minor, build or revision, case-insensitive) and must carry method and
    ''' parameter attributes, since their Value is read directly. Unknown part names are skipped,
    ''' and a repeated part overwrites the earlier entry.
    ''' </summary>
    Private Sub LoadSchemaData(ByVal elem As XElement, ByVal fileType As Boolean)

        For Each schema As XElement In elem.Elements
            Dim name As String = schema.Attribute("name").Value.ToLower
            Select Case name
                Case "major"
                    If fileType Then
                        _FileMajorMethodName = schema.Attribute("method").Value
                        _FileMajorParameter = schema.Attribute("parameter").Value
                    Else
                        _AssemblyMajorMethodName = schema.Attribute("method").Value
                        _AssemblyMajorParameter = schema.Attribute("parameter").Value
                    End If
                    Exit Select

                Case "minor"
                    If fileType Then
                        _FileMinorMethodName = schema.Attribute("method").Value
                        _FileMinorParameter = schema.Attribute("parameter").Value
                    Else
                        _AssemblyMinorMethodName = schema.Attribute("method").Value
                        _AssemblyMinorParameter = schema.Attribute("parameter").Value
                    End If
                    Exit Select

                Case "build"
                    If fileType Then
                        _FileBuildMethodName = schema.Attribute("method").Value
                        _FileBuildParameter = schema.Attribute("parameter").Value
                    Else
                        _AssemblyBuildMethodName = schema.Attribute("method").Value
                        _AssemblyBuildParameter = schema.Attribute("parameter").Value
                    End If
                    Exit Select

                Case "revision"
                    If fileType Then
                        _FileRevisionMethodName = schema.Attribute("method").Value
                        _FileRevisionParameter = schema.Attribute("parameter").Value
                    Else
                        _AssemblyRevisionMethodName = schema.Attribute("method").Value
                        _AssemblyRevisionParameter = schema.Attribute("parameter").Value
                    End If
                    Exit Select

            End Select
        Next

    End Sub

End Class
