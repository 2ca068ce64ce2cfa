' Stand-in for SharpSvn, the Subversion client library, which ships only Windows native binaries.
' It holds only the members that UpdateMethods.FromSubversion calls and hands the work on to the
' svn command-line client (Debian's package subversion).

''' <summary>A repository URL to act on. It must be an absolute URI, so an empty or null URL throws.</summary>
Public Class SvnUriTarget
    Public ReadOnly Property Url As String

    Public Sub New(ByVal url As String)
        Me.Url = New Uri(url).AbsoluteUri
    End Sub
End Class

Public Class SvnFileVersionsArgs
End Class

Public Class SvnFileVersionEventArgs
    Inherits EventArgs

    Public ReadOnly Property Revision As Long

    Public Sub New(ByVal revision As Long)
        Me.Revision = revision
    End Sub
End Class

Public Class SvnClient
    Implements IDisposable

    ''' <summary>
    ''' Raises the handler once for each revision that changed the file at the target's URL, oldest
    ''' first. Throws when svn fails, e.g. for a URL that the repository lacks.
    ''' </summary>
    Public Sub FileVersions(ByVal target As SvnUriTarget, ByVal args As SvnFileVersionsArgs, _
                            ByVal versionHandler As EventHandler(Of SvnFileVersionEventArgs))
        Dim startInfo As New ProcessStartInfo("svn", String.Format("log --xml --quiet --non-interactive ""{0}""", target.Url))
        startInfo.UseShellExecute = False
        startInfo.RedirectStandardOutput = True
        startInfo.RedirectStandardError = True

        Dim output, errors As String
        Using svn As Process = Process.Start(startInfo)
            Dim errorRead = svn.StandardError.ReadToEndAsync()
            output = svn.StandardOutput.ReadToEnd()
            errors = errorRead.Result
            svn.WaitForExit()
            If svn.ExitCode <> 0 Then
                Throw New InvalidOperationException(String.Format("svn log failed for {0}: {1}", target.Url, errors.Trim()))
            End If
        End Using

        Dim revisions = From entry In XDocument.Parse(output).Root.Elements("logentry")
                        Let revision = CLng(entry.Attribute("revision").Value)
                        Order By revision
                        Select revision
        For Each revision As Long In revisions
            versionHandler(Me, New SvnFileVersionEventArgs(revision))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
