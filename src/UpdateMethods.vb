' Supplies the calculations ProjectData uses to produce each version part, as shared functions
' that take a current part or a date and return the new value. Most of them either return their
' input or read the clock. FromSubversion instead queries a repository through SharpSvn and
' receives the answer through a shared field that its event handler sets.
Option Strict On
Option Explicit On
Option Infer Off

Class UpdateMethods

#Region "Member Variables"
    ''' <summary>
    ''' Holds the revision from the most recent event; -1 means none has been recorded yet.
    ''' </summary>
    Private Shared _SVNVersionNumber As Integer = -1
#End Region

#Region "Subversion functions"
    Public Shared Function FromSubversion(ByVal current As Integer, ByVal urlOfFileInSVN As String) As Integer
        Dim log As New SharpSvn.SvnFileVersionsArgs()
        Dim ret As Integer = current

        If String.IsNullOrEmpty(urlOfFileInSVN) Then
            Return ret
        End If

        Dim uri As New SharpSvn.SvnUriTarget(urlOfFileInSVN)

        Dim start As Date = Date.Now

        ' The field is reset on each call so an earlier call's value is not reused. Every event
        ' overwrites it, so the last reported revision wins.
        _SVNVersionNumber = -1
        Using _SVNClient As New SharpSvn.SvnClient()
            Try
                _SVNClient.FileVersions(uri, _
                               log, _
                               AddressOf VersionEventHandler)
            Catch ex As Exception
                ' Any failure from FileVersions is rethrown as an ApplicationException that names
                ' the target in its message.
                Throw New ApplicationException(String.Format("Specified file ({0}) is not a subversion file", urlOfFileInSVN), ex)
            End Try
        End Using

        ' Polls every 100 ms while no revision has been recorded, bounded by the elapsed-time
        ' check. If no revision arrives, the result is -1.
        While (_SVNVersionNumber = -1) And (Date.Now.Subtract(start).Seconds < 10)
            Threading.Thread.Sleep(100)
        End While

        ret = _SVNVersionNumber

        Return ret

    End Function


    Private Shared Sub VersionEventHandler(ByVal sender As Object, ByVal e As SharpSvn.SvnFileVersionEventArgs)
        _SVNVersionNumber = CInt(e.Revision)
    End Sub
#End Region

#Region "Calculation Methods"

    Public Shared Function Ignore(ByVal current As Integer) As Integer
        Return current
    End Function

    Public Shared Function Increment(ByVal current As Integer, ByVal resetEachDay As Boolean, ByVal lastDate As Date) As Integer
        If resetEachDay Then
            ' Only the date parts are compared, so a last date earlier today still counts as
            ' today.
            If lastDate.Date < Date.Now.Date Then
                Return 0
            End If
        End If
        Return current + 1
    End Function

    Public Shared Function IncrementEachDay(ByVal current As Integer, ByVal lastDate As Date) As Integer
        If lastDate.Date = Date.Now.Date Then
            Return current
        Else
            Return current + 1
        End If
    End Function

    Public Shared Function Random() As Integer
        Dim rnd As New Random()
        ' Next returns a non-negative value below Int32.MaxValue, and a new generator is created
        ' on each call.
        Return rnd.Next
    End Function

    Public Shared Function DayValueFrom(ByVal fromDate As Date) As Integer
        Dim _Duration As TimeSpan = Date.Now.Subtract(fromDate)
        ' The result is rounded to the nearest whole day, so 10.6 days gives 11.
        Dim _Days As Integer = CInt(Math.Round(_Duration.TotalDays))
        Return _Days
    End Function

    Public Shared Function SecondValueFrom(ByVal fromDate As Date) As Integer
        Dim _Duration As TimeSpan = Date.Now.Subtract(fromDate)
        Dim _Seconds As Integer = CInt(Math.Round(_Duration.TotalSeconds))
        Return _Seconds
    End Function

    Public Shared Function ConcatDateFrom(ByVal useDate As Date) As Integer
        ' Builds a yyyymmdd number: month 3 and day 5 are padded to 03 and 05 and placed after the
        ' four-digit year.
        Return Integer.Parse(String.Format("{0}{1}{2}", _
                                            useDate.Year.ToString("0000"), _
                                            useDate.Month.ToString("00"), _
                                            useDate.Day.ToString("00")))
    End Function

    Public Shared Function Fixed(ByVal value As Integer) As Integer
        Return value
    End Function

    Public Shared Function Year() As Integer
        Return Date.Now.Year
    End Function

    Public Shared Function Month() As Integer
        Return Date.Now.Month
    End Function

    Public Shared Function Day() As Integer
        Return Date.Now.Day
    End Function

#End Region

End Class
